' Declares the late-bound COM contract for report templates and audit reporting. It covers
' listing, viewing and selecting rows, creating, modifying, deleting and registering reports,
' producing an intermediate file from an XML file name, four audit listings, and indicator and
' link lookups. Read methods take paging values as strings and return strings, while write methods
' take a by-reference variant. Write-only properties pass user, database, privilege, entity,
' service and function names.
Imports System.Runtime.InteropServices
Imports COMMONPAY.XmlUtil
Imports COMMONPAY.ConvUtil
Imports COMMONPAY.DbUtil
Imports COMMONPAY.PagingUtil
Imports COMMONPAY.Err
Imports COMMONPAY.ErrDef
Imports COMMONPAY.DateUtil
Imports COMMONPAY.EuroUtil
Imports COMMONPAY.ScriptUtil
Imports COMMONPAY.ListUtil
Imports COMMONPAY.TagUtil
Imports COMMONPAY.CtrlUtil
Imports COMMONPAY.FileUtil
Imports COMMONPAY.SQLgren

<Guid("6D8A45C8-5B9C-4583-AA7E-4AE32D4E84CC"), _
InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _WMRPT
    ''' <summary>
    ''' The last three parameters are Optional with an empty-string default. A late-bound caller may
    ''' stop after the page size, and the implementation then gets the default for each omitted
    ''' value.
    ''' </summary>
    <DispId(1)> Function LstRptTemplate(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
    <DispId(2)> Function ViewRptTemplate(ByVal p_strCmd As String, ByVal p_strIdRpt As String) As String
    <DispId(3)> Function RptSelect(ByVal p_strField As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strWhere As String, ByVal p_strOrderBy As String) As String
    <DispId(4)> Function CreateRpt(ByRef p_objValues As Object) As Int32
    <DispId(5)> Sub ModifRpt(ByRef p_objValues As Object)
    ''' <summary>
    ''' DelRpt returns a Boolean, whereas CreateRpt returns an Int32. Both take their variant ByRef.
    ''' </summary>
    <DispId(6)> Function DelRpt(ByRef p_oValues As Object) As Boolean
    <DispId(7)> Sub RegisterRpt(ByRef p_oValues As Object)
    ''' <summary>
    ''' Four of the strings are ByRef, so the implementation can write results back into the
    ''' caller's variables, while the file name and report id are ByVal. If the Optional
    ''' p_strRptName is omitted, the default "" is used and any value written to it is not seen by
    ''' the caller.
    ''' </summary>
    <DispId(8)> Sub GenIntermediateFile(ByVal p_XmlFileName As String, ByVal p_strRptId As String, ByRef p_strFormat As String, ByRef p_strType As String, ByRef p_strAlert1 As String, ByRef p_strAlert2 As String, Optional ByRef p_strRptName As String = "")
    ''' <summary>
    ''' AuditUsrOnlineBanking, AuditUsrPayTrs, AuditUsrPayRm and AuditUsrSign declare identical
    ''' seven-parameter lists. A client can call any of them with one argument set.
    ''' </summary>
    <DispId(9)> Function AuditUsrOnlineBanking(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String
    <DispId(10)> Function AuditUsrPayTrs(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String
    <DispId(11)> Function AuditUsrPayRm(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String
    <DispId(12)> Function AuditUsrSign(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String
    <DispId(13)> Function GetKpiData(ByVal p_strContratMode As String, ByVal p_strContratSens As String, ByVal p_strStatus As String) As String
    <DispId(14)> Function GetLinkData(ByVal p_strLinkName As String) As String
    ''' <summary>
    ''' Takes a module and status instead of the contract mode, direction and status that GetKpiData
    ''' uses.
    ''' </summary>
    <DispId(15)> Function GetKpiDataByMod(ByVal p_strModule As String, ByVal p_strStatus As String) As String

#Region "Propriétés publiques"
    ''' <summary>
    ''' Property identifiers here run from 101 to 111 with no 100. A client that reuses DispId 100
    ''' from another interface finds no member on this one.
    ''' </summary>
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property DsnFiType() As Int16
    <DispId(104)> WriteOnly Property DbTO() As Int32
    <DispId(105)> WriteOnly Property DbSessionInstructions() As String
    <DispId(106)> WriteOnly Property ValidatingPrivilege() As Boolean
    <DispId(107)> WriteOnly Property ReadingPrivilege() As Boolean
    <DispId(108)> WriteOnly Property WrittingPrivilege() As Boolean
    <DispId(109)> WriteOnly Property EntityName() As String
    <DispId(110)> WriteOnly Property ServiceName() As String
    <DispId(111)> WriteOnly Property FunctionName() As String
#End Region

End Interface
