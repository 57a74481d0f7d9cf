Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
''' <summary>
''' Forwards security calls to ImplWMSECURITY after CtrlParam checks on selected arguments; the
''' eleven write-only properties receive the settings WEBMONITOR.SECURITY copies, including Dsn and
''' InstallPath, which no other helper gets.
''' </summary>
<Guid("40233A55-8CA2-4bc8-9721-FB971D7FC0CF"), ClassInterface(ClassInterfaceType.None), ProgId("WEBMONITOR.WMSECURITY")> Public Class WMSECURITY
    Inherits ImplWMSECURITY
    Implements _WMSECURITY
    ''' <summary>
    ''' VuName may be empty or 1 to 8 word or whitespace characters, so "AB 12" fits and a
    ''' nine-character name does not; the optional paging reference strings and visit page default
    ''' to "" and are not checked.
    ''' </summary>
    Public Function LstContractAccess(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strVisitPage As String = "") As String Implements _WMSECURITY.LstContractAccess

        ' Param Controll
        CtrlParam(If(p_strVuName Is Nothing, "", p_strVuName), "^[\w\s]{1,8}$|^$", "")
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        ' The page size must be one or more digits; empty is not accepted, unlike the current
        ' page.
        CtrlParam(p_strPageSize, "^[\d]+$", "")

        ' A Nothing VuName is only mapped to "" for the check and reaches the Impl method
        ' unchanged.
        LstContractAccess = ImplLstContractAccess(p_strVuName, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll, p_strVisitPage)
    End Function

    Public Sub SetContractAccess(ByVal p_strVuname As String, ByRef p_objValues As Object) Implements _WMSECURITY.SetContractAccess
        ' Unlike the list call, the name here must be non-empty, 1 to 8 word or whitespace
        ' characters.
        CtrlParam(p_strVuname, "^[\w\s]{1,8}$", "")
        ' The REQUESTDATA cast runs only after the name check; a wrong argument type raises
        ' InvalidCastException there.
        ImplSetContractAccess(p_strVuname, CType(p_objValues, REQUESTDATA))
    End Sub

    ''' <summary>
    ''' The parameter order differs from WMMOBBANK: paging comes first and the where text third.
    ''' </summary>
    Public Function LstContractEbicsT(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strSqlWhere As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String) As String Implements _WMSECURITY.LstContractEbicsT

        ' Param Controll
        CtrlParam(If(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        CtrlParam(p_strPageSize, "^[\d]+$", "")
        ' The field id is digits or empty; the order by must be exactly "desc", "asc" or empty,
        ' lowercase as written, so "DESC" does not match the pattern itself.
        CtrlParam(p_strFieldId, "^[\d]+$|^$", "")
        CtrlParam(p_strOrderBy, "^desc$|^asc$|^$", "")
        LstContractEbicsT = ImplLstContractEbicsT(p_strCurrentPage, p_strPageSize, p_strSqlWhere, p_strFieldId, p_strOrderBy)
    End Function

    Public Sub GenEbicsInitLetter(ByVal p_strVpname As String, ByVal p_strAlias As String, ByVal p_strRptFile As String) Implements _WMSECURITY.GenEbicsInitLetter
        ' Only the Vpname is checked; the alias and report file path go to ImplGenEbicsInitLetter
        ' as given.
        CtrlParam(p_strVpname, "^[\w\s]{1,8}$", "")
        Call ImplGenEbicsInitLetter(p_strVpname, p_strAlias, p_strRptFile)
    End Sub

    Public Function LstSelectMenu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeMenu As String, ByVal p_strOpenerFormName As String) As String Implements _WMSECURITY.LstSelectMenu
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        CtrlParam(p_strPageSize, "^[\d]+$", "")
        ' The menu type and opener form name need one or more word characters, so an empty string
        ' or a name with a dot or space does not fit.
        CtrlParam(p_strTypeMenu, "^[\w]+$", "")
        CtrlParam(p_strOpenerFormName, "^[\w]+$", "")
        LstSelectMenu = ImplLstSelectMenu(p_strCurrentPage, p_strPageSize, p_strTypeMenu, p_strOpenerFormName)
    End Function

    ''' <summary>
    ''' InitCert, ResetCert and GenNewCert share this single check on the Vpname; the alias is never
    ''' checked in any of them.
    ''' </summary>
    Public Sub InitCert(ByVal p_strVpname As String, ByVal p_strAlias As String) Implements _WMSECURITY.InitCert
        CtrlParam(p_strVpname, "^[\w\s]{1,8}$", "")
        ImplInitCert(p_strVpname, p_strAlias)
    End Sub

    Public Sub ResetCert(ByVal p_strVpname As String, ByVal p_strAlias As String) Implements _WMSECURITY.ResetCert
        CtrlParam(p_strVpname, "^[\w\s]{1,8}$", "")
        ImplResetCert(p_strVpname, p_strAlias)
    End Sub

    Public Sub GenNewCert(ByVal p_strVpname As String, ByVal p_strAlias As String) Implements _WMSECURITY.GenNewCert
        CtrlParam(p_strVpname, "^[\w\s]{1,8}$", "")
        ImplGenNewCert(p_strVpname, p_strAlias)
    End Sub

    ''' <summary>
    ''' Same checks and defaults as LstContractAccess, forwarding to ImplLstContractAccessAFrd.
    ''' </summary>
    Public Function LstContractAccessAfrd(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strVisitPage As String = "") As String Implements _WMSECURITY.LstContractAccessAfrd

        ' Param Controll
        CtrlParam(If(p_strVuName Is Nothing, "", p_strVuName), "^[\w\s]{1,8}$|^$", "")
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        CtrlParam(p_strPageSize, "^[\d]+$", "")

        LstContractAccessAfrd = ImplLstContractAccessAFrd(p_strVuName, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll, p_strVisitPage)
    End Function

    ''' <summary>
    ''' Same non-empty name check and REQUESTDATA cast as SetContractAccess; an argument of another
    ''' type raises InvalidCastException.
    ''' </summary>
    Public Sub SetContractAccessAfrd(ByVal p_strVuname As String, ByRef p_objValues As Object) Implements _WMSECURITY.SetContractAccessAfrd
        CtrlParam(p_strVuname, "^[\w\s]{1,8}$", "")
        ImplSetContractAccessAFrd(p_strVuname, CType(p_objValues, REQUESTDATA))
    End Sub


    Public WriteOnly Property EntityName() As String Implements _WMSECURITY.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property
    Public WriteOnly Property UserName() As String Implements _WMSECURITY.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property
    Public WriteOnly Property DsnFi() As String Implements _WMSECURITY.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property
    Public WriteOnly Property DbTO() As Integer Implements _WMSECURITY.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions() As String Implements _WMSECURITY.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    ''' <summary>
    ''' Dsn lands in Dsn_App, separate from Dsn_Fi set by DsnFi, so the two values stay distinct.
    ''' </summary>
    Public WriteOnly Property Dsn() As String Implements _WMSECURITY.Dsn
        Set(ByVal Value As String)
            Dsn_App = Value
        End Set
    End Property

    Public WriteOnly Property InstallPath() As String Implements _WMSECURITY.InstallPath
        Set(ByVal Value As String)
            ' The install path is stored without any pattern check.
            Install_Path = Value
        End Set
    End Property

    Public WriteOnly Property DuplicataName() As String Implements _WMSECURITY.DuplicataName
        Set(ByVal Value As String)
            Duplicata_Name = Value
        End Set
    End Property

    Public WriteOnly Property ComputerName() As String Implements _WMSECURITY.ComputerName
        Set(ByVal Value As String)
            Computer_Name = Value
        End Set
    End Property


    Public WriteOnly Property DsnFiType() As Int16 Implements _WMSECURITY.DsnFiType
        Set(ByVal Value As Int16)
            Dsn_FiType = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Num_Lang, the same member name WMFILTER uses.
    ''' </summary>
    Public WriteOnly Property Language() As String Implements _WMSECURITY.Language
        Set(ByVal Value As String)
            Num_Lang = Value
        End Set
    End Property

End Class
