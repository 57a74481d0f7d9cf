Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Thin COM face over ImplWMFILTER: each method forwards its arguments unchanged to the matching
''' Impl method, and each write-only property stores into a base-class member; WEBMONITOR.FILTER
''' sets all nine before returning the object.
''' </summary>
<Guid("EF6C68D5-24BE-4720-B78A-C7CE000C6F1E"), ClassInterface(ClassInterfaceType.None), ProgId("WEBMONITOR.WMFILTER")> Public Class WMFILTER
    Inherits ImplWMFILTER
    Implements _WMFILTER

    ''' <summary>
    ''' No CtrlParam checks run here, unlike the list methods of WMMOBBANK and WMSECURITY; the page
    ''' strings reach ImplLstFilter as given.
    ''' </summary>
    Public Function LstFilter(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeList As String) As String Implements _WMFILTER.LstFilter
        LstFilter = ImplLstFilter(p_strCurrentPage, p_strPageSize, p_strTypeList)
    End Function

    Public Function ViewFilter(ByVal p_strCmd As String, ByVal p_strIdFilter As String, ByVal p_strType As String) As String Implements _WMFILTER.ViewFilter
        ViewFilter = ImplViewFilter(p_strCmd, p_strIdFilter, p_strType)
    End Function

    ''' <summary>
    ''' CType raises InvalidCastException for any argument that is not a REQUESTDATA; Nothing passes
    ''' through as Nothing.
    ''' </summary>
    Public Function Create(ByRef p_oValues As Object) As Integer Implements _WMFILTER.Create
        Create = ImplCreate(CType(p_oValues, REQUESTDATA))
    End Function


    ''' <summary>
    ''' The filter id string is passed on unchecked, and the Integer result comes straight from
    ''' ImplDelete.
    ''' </summary>
    Public Function Delete(ByVal p_strIdFilter As String) As Integer Implements _WMFILTER.Delete
        Delete = ImplDelete(p_strIdFilter)
    End Function

    Public WriteOnly Property EntityName() As String Implements _WMFILTER.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property
    Public WriteOnly Property UserName() As String Implements _WMFILTER.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property

    Public WriteOnly Property DsnFi() As String Implements _WMFILTER.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property
    Public WriteOnly Property DbTO() As Integer Implements _WMFILTER.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property


    Public WriteOnly Property DbSessionInstructions() As String Implements _WMFILTER.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    Public WriteOnly Property ReadingPrivilege() As Boolean Implements _WMFILTER.ReadingPrivilege
        Set(ByVal Value As Boolean)
            Reading_Privilege = Value
        End Set
    End Property


    Public WriteOnly Property WrittingPrivilege() As Boolean Implements _WMFILTER.WrittingPrivilege
        Set(ByVal Value As Boolean)
            Writting_Privilege = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the base member Num_Lang.
    ''' </summary>
    Public WriteOnly Property Language() As String Implements _WMFILTER.Language
        Set(ByVal Value As String)
            Num_Lang = Value
        End Set
    End Property
    Public WriteOnly Property DsnFiType() As Int16 Implements _WMFILTER.DsnFiType
        Set(ByVal Value As Int16)
            Dsn_FiType = Value
        End Set
    End Property

    ''' <summary>
    ''' Same REQUESTDATA cast as Create; p_oValues is taken ByRef but never reassigned here, so this
    ''' layer leaves the caller's variable as it was.
    ''' </summary>
    Public Sub Update(ByRef p_oValues As Object) Implements _WMFILTER.Update
        ImplUpdate(CType(p_oValues, REQUESTDATA))
    End Sub


    ''' <summary>
    ''' Returns ImplGetCritere's string result for the same REQUESTDATA cast of the request values.
    ''' </summary>
    Public Function GetCritere(ByRef p_oValues As Object) As String Implements _WMFILTER.GetCritere
        GetCritere = ImplGetCritere(CType(p_oValues, REQUESTDATA))
    End Function
End Class
