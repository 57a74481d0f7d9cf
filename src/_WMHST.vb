' Declares the IDispatch contract for transaction history: paged listings, per-session, batch,
' remittance and transaction views, send and receive retries, and a date conversion. Paged methods
' take the current page and page size as strings and return a string. RetryRecv and RetrySend
' return Int32, and ExistPayBatch returns Boolean. The write-only properties carry entity, user,
' database, service and privilege settings into the implementing object, and none of them can be
' read back through this interface.
Imports System.Runtime.InteropServices
Imports COMMONPAY.CtrlUtil
Imports COMMONPAY.DbUtil
Imports COMMONPAY.PagingUtil
Imports COMMONPAY.XmlUtil
Imports COMMONPAY.Err
Imports COMMONPAY.ErrDef
Imports COMMONPAY.CryptWrapper
Imports COMMONPAY.DateUtil
Imports COMMONPAY.ScriptUtil
Imports COMMONPAY.File
Imports COMMONPAY.ListUtil
Imports COMMONPAY.ConvUtil
Imports COMMONPAY.TagUtil
Imports COMMONPAY.ControlWrapper
Imports COMMONPAY.FileUtil
Imports COMMONPAY.TracingWrapper
Imports COMMONPAY.SQLgren
Imports COMMONPAY.ConstView
Imports COMMONPAY.NumUtil
Imports COMMONPAY.ConstMessage
Imports WEBMONITOR.ConstWeb
Imports WEBMONITOR.ConstWebReturn

''' <summary>
''' Exposing only IDispatch means clients call members by DispId through late binding. No vtable
''' layout is published, so members can be reordered in source without breaking callers, provided
''' each DispId keeps its number.
''' </summary>
<Guid("71798CE0-572F-48b7-83C6-5C6BDC261851"), _
 InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _WMHST
#Region "Hsitorique Transaction"
    <DispId(1)> Function LstSession(ByVal p_strContratSens As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String) As String
    <DispId(2)> Function RetryRecv(ByVal p_strNbRef As String) As Int32
    ''' <summary>
    ''' All nine arguments are required, since none is Optional. A late-bound caller has to supply
    ''' each one, including the two Integer identifiers after the sort arguments.
    ''' </summary>
    <DispId(3)> Function LstFile(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strContratSens As String, ByVal p_strContratMode As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String
    <DispId(4)> Function HstCom(ByVal p_strHstId As String) As String
    <DispId(5)> Function HstSign(ByVal p_strHstId As String) As String
    <DispId(6)> Function PayLstHstRm(ByVal p_strHstId As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(7)> Function PayHstRmStatusList(ByVal p_strHstId As String, ByVal p_strIdRemise As String) As String
    <DispId(8)> Function PayLstHstTrs(ByVal p_strHstId As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(9)> Function PayResumeHstBatch(ByVal p_strIdBatch As String, ByVal p_strHstId As String) As String
    <DispId(10)> Function PayResumeHstRm(ByVal p_strIdRemise As String, ByVal p_strHstId As String) As String
    <DispId(11)> Function PayHstTrsStatusList(ByVal p_strIdTrs As String, ByVal p_strHstId As String) As String
    <DispId(12)> Function PayBatchHstList(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strHstId As String, ByVal p_strWhere As String) As String
    <DispId(13)> Function PayBatchHstViewList(ByVal p_strIdBatch As String, ByVal p_strHstId As String) As String
    ''' <summary>
    ''' HstTransfert takes the same where, page, page size, sort field, sort order and filter id as
    ''' LstFile, but has no model id. Callers cannot reuse LstFile's argument list unchanged.
    ''' </summary>
    <DispId(14)> Function HstTransfert(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer) As String
    <DispId(15)> Function PayEditHstSeries(ByVal p_strIdSerie As String, ByVal p_strIdBatch As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strHstId As String) As String
    ''' <summary>
    ''' Takes the date as a String and returns an Int32. Any interpretation of the text is left to
    ''' the implementing class, and callers get a number rather than a Date.
    ''' </summary>
    <DispId(16)> Function ConvertDateToJulian(ByVal p_oDate As String) As Int32
    <DispId(17)> Function HstSignByUsr(ByVal p_strDateTime As String) As String
    <DispId(18)> Function HstMobileStatus(ByVal p_strHstSignId As String, ByVal p_strHstComId As String) As String
    ''' <summary>
    ''' RetrySend has the same shape as RetryRecv, a string in and an Int32 out, under its own
    ''' DispId 19. The two identifiers must stay distinct so that a call reaches the intended retry.
    ''' </summary>
    <DispId(19)> Function RetrySend(ByVal p_strNbRef As String) As Int32
    <DispId(20)> Function ExistPayBatch(ByVal p_strIdFic As String) As Boolean
    <DispId(21)> Function SendTrace(ByVal p_strHstId As String) As String
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Property identifiers start at 100 and method identifiers here end at 21. Both ranges can
    ''' therefore grow without overlapping until methods reach 99.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property DsnFiType() As Int16
    <DispId(104)> WriteOnly Property DbTO() As Int32
    <DispId(105)> WriteOnly Property DbSessionInstructions() As String
    <DispId(106)> WriteOnly Property ServiceName() As String
    ''' <summary>
    ''' The implementation receives this flag, but being write-only it cannot be queried back by a
    ''' client.
    ''' </summary>
    <DispId(107)> WriteOnly Property AdministratingPrivilege() As Boolean
#End Region

End Interface
