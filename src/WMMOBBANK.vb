Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
''' <summary>
''' Each public method checks its string arguments with CtrlParam before handing them to the
''' matching ImplWMMOBBANK method; the four properties store the settings that WEBMONITOR.MOBBANK
''' copies in.
''' </summary>
<Guid("86755F5C-B8DA-410C-A522-5691BFA3F6B0"), ClassInterface(ClassInterfaceType.None), ProgId("WEBMONITOR.WMMOBBANK")> Public Class WMMOBBANK
    Inherits ImplWMMOBBANK
    Implements _WMMOBBANK

    ''' <summary>
    ''' The where text must have no semicolon or be empty, the current page must be digits or empty,
    ''' and the page size must be one or more digits; so ("x = 1", "", "20") fits, while a page size
    ''' of "" or a where text containing ";" does not.
    ''' </summary>
    Public Function LstFile(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _WMMOBBANK.LstFile
        ' Param Controll
        CtrlParam(If(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        CtrlParam(p_strPageSize, "^[\d]+$", "")

        ' The Nothing-to-empty swap was only for the check; ImplLstFile receives the original
        ' where argument, which can still be Nothing.
        LstFile = ImplLstFile(p_strSqlWhere, p_strCurrentPage, p_strPageSize)
    End Function

    ''' <summary>
    ''' LstMod, LstModBenef and LstTrn repeat LstFile's checks exactly and differ only in the Impl
    ''' method they call.
    ''' </summary>
    Public Function LstMod(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _WMMOBBANK.LstMod
        ' Param Controll
        CtrlParam(If(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        CtrlParam(p_strPageSize, "^[\d]+$", "")

        LstMod = ImplLstMod(p_strSqlWhere, p_strCurrentPage, p_strPageSize)
    End Function


    Public Function LstModBenef(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _WMMOBBANK.LstModBenef
        ' Param Controll
        CtrlParam(If(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        CtrlParam(p_strPageSize, "^[\d]+$", "")

        LstModBenef = ImplLstModBenef(p_strSqlWhere, p_strCurrentPage, p_strPageSize)
    End Function


    Public Function LstTrn(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _WMMOBBANK.LstTrn
        ' Param Controll
        CtrlParam(If(p_strSqlWhere Is Nothing, "", p_strSqlWhere), "^[^;]+$|^$", "")
        CtrlParam(p_strCurrentPage, "^[\d]+$|^$", "")
        CtrlParam(p_strPageSize, "^[\d]+$", "")

        LstTrn = ImplLstTrn(p_strSqlWhere, p_strCurrentPage, p_strPageSize)
    End Function


    Public Sub ImportFile(ByVal p_strFilePath As String, ByVal p_strVxName As String, ByVal p_strVcName As String, ByVal p_strPtc As String) Implements _WMMOBBANK.ImportFile
        ' The path needs a drive or UNC root, then folders of word characters and spaces, then a
        ' name of at least two characters: C:\in\fees.txt and \\srv\share$\x\a.csv fit, while
        ' C:\my-dir\a.txt does not because of the hyphen.
        CtrlParam(p_strFilePath, "^(?:[a-zA-Z]\:|\\\\[\w\. ]+\\[\w .$]+)\\(?:[\w ]+\\)*\w([\w .])+$", "")
        ' The Vx and Vc names are 1 to 8 word characters; the Ptc value may have 1 to 20.
        CtrlParam(p_strVxName, "^[\w]{1,8}$", "")
        CtrlParam(p_strVcName, "^[\w]{1,8}$", "")
        CtrlParam(p_strPtc, "^[\w]{1,20}$", "")

        ' Reached after all four arguments have gone through CtrlParam.
        ImplImportFile(p_strFilePath, p_strVxName, p_strVcName, p_strPtc)
    End Sub

    Public WriteOnly Property EntityName() As String Implements _WMMOBBANK.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property
    Public WriteOnly Property UserName() As String Implements _WMMOBBANK.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property

    Public WriteOnly Property DsnFi() As String Implements _WMMOBBANK.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property

    Public WriteOnly Property DsnFiType() As Int16 Implements _WMMOBBANK.DsnFiType
        Set(ByVal Value As Int16)
            Dsn_FiType = Value
        End Set
    End Property


End Class
