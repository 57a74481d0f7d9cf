' Declares the late-bound COM contract for saved filters. Callers set user, entity, database and
' privilege values through write-only properties, then call list, view, create, criteria, update
' and delete methods that exchange strings, Int32 results or by-reference variants. Each member
' has a fixed dispatch identifier, which script clients use to bind at run time.
Option Explicit On
Imports System.Runtime.InteropServices
Imports COMMONPAY.XmlUtil
Imports COMMONPAY.ConvUtil
Imports COMMONPAY.DbUtil
Imports COMMONPAY.PagingUtil
Imports COMMONPAY.Err
Imports COMMONPAY.ErrDef
Imports COMMONPAY.EuroUtil
Imports COMMONPAY.DateUtil
Imports COMMONPAY.ScriptUtil
Imports COMMONPAY.CtrlUtil
Imports COMMONPAY.TagUtil
Imports COMMONPAY.DictTag
Imports COMMONPAY.FileUtil
Imports COMMONPAY.Translate

''' <summary>
''' The GUID is the interface's identity as registered with COM. Changing it stops existing clients
''' from finding the interface.
''' </summary>
<Guid("22C31FB6-8F34-4829-ABF3-A38FA9084FC8"), _
 InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _WMFILTER
    'Interface WMFILTER
#Region "Propriétés publiques"
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    ''' <summary>
    ''' This property has DispId 108 although it is declared between 102 and 103. The dispatch
    ''' identifiers define the contract, not the declaration order, so the member can sit here
    ''' without renumbering its neighbours.
    ''' </summary>
    <DispId(108)> WriteOnly Property DsnFiType() As Int16
    <DispId(103)> WriteOnly Property DbTO() As Int32
    <DispId(104)> WriteOnly Property DbSessionInstructions() As String
    <DispId(105)> WriteOnly Property ReadingPrivilege() As Boolean
    <DispId(106)> WriteOnly Property WrittingPrivilege() As Boolean
    <DispId(107)> WriteOnly Property Language() As String
#End Region

#Region "Méthodes publiques"
    <DispId(1)> Function LstFilter(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeList As String) As String
    <DispId(2)> Function ViewFilter(ByVal p_strCmd As String, ByVal p_strIdFilter As String, ByVal p_strType As String) As String
    ''' <summary>
    ''' Because p_oValues is ByRef Object, the implementation can replace the caller's variant as
    ''' well as read it.
    ''' </summary>
    <DispId(3)> Function Create(ByRef p_oValues As Object) As Int32
    <DispId(4)> Function GetCritere(ByRef p_oValues As Object) As String
    <DispId(5)> Sub Update(ByRef p_oValues As Object)
    <DispId(6)> Function Delete(ByVal p_strIdFilter As String) As Int32
#End Region

End Interface
