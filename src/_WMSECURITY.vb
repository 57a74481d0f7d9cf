' Declares the IDispatch contract for contract access lists and their updates, the
' LstContractEbicsT listing, GenEbicsInitLetter, menu selection, and the InitCert, ResetCert and
' GenNewCert actions. The actions are keyed by a p_strVpname and alias pair. Write-only properties
' supply entity, user, database, path, naming, computer and language values.
Imports System.Runtime.InteropServices
Imports COMMONPAY.DbUtil
Imports COMMONPAY.PagingUtil
Imports COMMONPAY.CtrlUtil
Imports COMMONPAY.ConvUtil
Imports COMMONPAY.ListUtil
Imports COMMONPAY.Err
Imports COMMONPAY.ErrDef
Imports COMMONPAY.TagUtil
Imports COMMONPAY.FileUtil
<Guid("B84FD3AB-971F-4e40-A332-D09F3D341837"), _
 InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _WMSECURITY
    ''' <summary>
    ''' The four trailing strings are Optional with empty defaults, so callers may pass only the
    ''' first three arguments.
    ''' </summary>
    <DispId(1)> Function LstContractAccess(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strVisitPage As String = "") As String
    ''' <summary>
    ''' This is a Sub taking the values variant ByRef. The implementation may change the caller's
    ''' variant, but it returns no result.
    ''' </summary>
    <DispId(2)> Sub SetContractAccess(ByVal p_strVuname As String, ByRef p_objValues As Object)
    <DispId(3)> Function LstContractEbicsT(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strSqlWhere As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String) As String
    <DispId(4)> Sub GenEbicsInitLetter(ByVal p_strVpname As String, ByVal p_strAlias As String, ByVal p_strRptFile As String)
    <DispId(5)> Function LstSelectMenu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeMenu As String, ByVal p_strOpenerFormName As String) As String
    ''' <summary>
    ''' InitCert, ResetCert and GenNewCert take the same two strings and return nothing. Failures
    ''' can only reach the caller as COM errors.
    ''' </summary>
    <DispId(6)> Sub InitCert(ByVal p_strVpname As String, ByVal p_strAlias As String)
    <DispId(7)> Sub ResetCert(ByVal p_strVpname As String, ByVal p_strAlias As String)
    <DispId(8)> Sub GenNewCert(ByVal p_strVpname As String, ByVal p_strAlias As String)
    ''' <summary>
    ''' This method and SetContractAccessAfrd repeat the signatures of LstContractAccess and
    ''' SetContractAccess exactly, but under DispIds 9 and 10. Clients pick a variant by name or by
    ''' identifier.
    ''' </summary>
    <DispId(9)> Function LstContractAccessAfrd(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strVisitPage As String = "") As String
    <DispId(10)> Sub SetContractAccessAfrd(ByVal p_strVuname As String, ByRef p_objValues As Object)

#Region "Propriétés publiques"
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property DbTO() As Int32
    <DispId(104)> WriteOnly Property DbSessionInstructions() As String
    <DispId(105)> WriteOnly Property InstallPath() As String
    <DispId(106)> WriteOnly Property Dsn() As String
    <DispId(107)> WriteOnly Property DuplicataName() As String
    <DispId(108)> WriteOnly Property ComputerName() As String
    ''' <summary>
    ''' DsnFiType is 109 here, 108 in _WMFILTER and 103 in _WMHST. Each interface numbers its own
    ''' members, so a client must use the identifiers of the interface it holds.
    ''' </summary>
    <DispId(109)> WriteOnly Property DsnFiType() As Int16
    <DispId(110)> WriteOnly Property Language() As String
#End Region

End Interface
