' Declares the IDispatch contract for four paged lists and a file import. Each list method takes a
' filter string, a page number and a page size, all as strings, and returns a string. The import
' is a Sub taking a file path and three further names. Write-only properties pass entity, user and
' database settings.
Imports System.Runtime.InteropServices
Imports COMMONPAY.ConvUtil
Imports COMMONPAY.XmlUtil
Imports COMMONPAY.CtrlUtil
Imports COMMONPAY.DbUtil
Imports COMMONPAY.ListUtil
Imports COMMONPAY.PagingUtil
Imports COMMONPAY.Err
Imports COMMONPAY.ErrDef
Imports COMMONPAY.TagUtil
Imports COMMONPAY.SQLgren
Imports COMMONPAY.FileUtil

<Guid("2E6E2118-284D-4A08-89B5-6B179D29191A"), _
 InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _WMMOBBANK

#Region "Méthodes publiques"
    <DispId(1)> Function LstFile(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    ''' <summary>
    ''' As a Sub with only ByVal arguments, a failed import can reach the caller only as a COM
    ''' error, not as a value.
    ''' </summary>
    <DispId(2)> Sub ImportFile(ByVal p_strFilePath As String, ByVal p_strVxName As String, ByVal p_strVcName As String, ByVal p_strPtc As String)
    <DispId(3)> Function LstMod(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(4)> Function LstTrn(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(5)> Function LstModBenef(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

#End Region

#Region "Proprietés"
    ''' <summary>
    ''' This interface exposes just four properties, 100 to 103, with no timeout or
    ''' session-instruction members.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property DsnFiType() As Int16
#End Region

End Interface
