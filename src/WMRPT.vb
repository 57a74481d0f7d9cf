Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Forwards each report call to ImplWMRPT; only the four Audit methods run a CtrlParam check, and
''' then only on their where text.
''' </summary>
<Guid("AC90DC67-81EE-4632-A715-BF94E0E0B140"), ClassInterface(ClassInterfaceType.None), ProgId("WEBMONITOR.WMRPT")> Public Class WMRPT
    Inherits ImplWMRPT
    Implements _WMRPT
    ''' <summary>
    ''' The three optional strings default to "" so COM callers may omit them; all five go to
    ''' ImplLstRptTemplate unchecked.
    ''' </summary>
    Public Function LstRptTemplate(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _WMRPT.LstRptTemplate
        LstRptTemplate = ImplLstRptTemplate(p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function

    ''' <summary>
    ''' The command and report id are passed on unchecked.
    ''' </summary>
    Public Function ViewRptTemplate(ByVal p_strCmd As String, ByVal p_strIdRpt As String) As String Implements _WMRPT.ViewRptTemplate
        ViewRptTemplate = ImplViewRptTemplate(p_strCmd, p_strIdRpt)
    End Function

    ''' <summary>
    ''' The field, where and order-by strings reach ImplRptSelect as given, with no CtrlParam
    ''' pattern applied here.
    ''' </summary>
    Public Function RptSelect(ByVal p_strField As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strWhere As String, ByVal p_strOrderBy As String) As String Implements _WMRPT.RptSelect
        RptSelect = ImplRptSelect(p_strField, p_strCurrentPage, p_strPageSize, p_strWhere, p_strOrderBy)
    End Function

    ''' <summary>
    ''' CInt turns ImplCreateRpt's result into the Integer the interface declares; a numeric value
    ''' outside Integer range raises OverflowException, and a fractional one is rounded to the
    ''' nearest even integer, so 2.5 becomes 2.
    ''' </summary>
    Public Function CreateRpt(ByRef p_objValues As Object) As Integer Implements _WMRPT.CreateRpt
        CreateRpt = CInt(ImplCreateRpt(CType(p_objValues, REQUESTDATA)))
    End Function

    ''' <summary>
    ''' Casts the request to REQUESTDATA like CreateRpt; any other type raises InvalidCastException
    ''' before ImplModifRpt runs.
    ''' </summary>
    Public Sub ModifRpt(ByRef p_objValues As Object) Implements _WMRPT.ModifRpt
        Call ImplModifRpt(CType(p_objValues, REQUESTDATA))
    End Sub

    ''' <summary>
    ''' Returns ImplDelRpt's Boolean as is; deletion takes the whole REQUESTDATA rather than a
    ''' single id.
    ''' </summary>
    Public Function DelRpt(ByRef p_oValues As Object) As Boolean Implements _WMRPT.DelRpt
        DelRpt = ImplDelRpt(CType(p_oValues, REQUESTDATA))
    End Function

    ''' <summary>
    ''' Same cast as the other REQUESTDATA methods; no return value reaches the caller.
    ''' </summary>
    Public Sub RegisterRpt(ByRef p_oValues As Object) Implements _WMRPT.RegisterRpt
        Call ImplRegisterRpt(CType(p_oValues, REQUESTDATA))
    End Sub

    ''' <summary>
    ''' Format, type, both alerts and the report name are ByRef and handed on as variables, so if
    ''' ImplGenIntermediateFile also takes them ByRef, its assignments come back to the COM caller;
    ''' the report name defaults to "" when omitted.
    ''' </summary>
    Public Sub GenIntermediateFile(ByVal p_XmlFileName As String, ByVal p_strRptId As String, ByRef p_strFormat As String, ByRef p_strType As String, ByRef p_strAlert1 As String, ByRef p_strAlert2 As String, Optional ByRef p_strRptName As String = "") Implements _WMRPT.GenIntermediateFile
        Call ImplGenIntermediateFile(p_XmlFileName, p_strRptId, p_strFormat, p_strType, p_strAlert1, p_strAlert2, p_strRptName)
    End Sub


    ''' <summary>
    ''' Only the where text is checked, and it must hold no semicolon or be empty; page, page size,
    ''' field id and order by go on unchecked, unlike WMSECURITY.LstContractEbicsT, which checks all
    ''' of them.
    ''' </summary>
    Public Function AuditUsrOnlineBanking(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String Implements _WMRPT.AuditUsrOnlineBanking
        CtrlParam(If(p_strWhere Is Nothing, "", p_strWhere), "^[^;]+$|^$", "") 'Where sql text
        ' As in WMMOBBANK, the original where argument, possibly Nothing, is what
        ' ImplAuditUsrOnlineBanking receives.
        AuditUsrOnlineBanking = ImplAuditUsrOnlineBanking(p_strWhere, p_strCurrentPage, p_strPageSize, p_strFieldId, p_strOrderBy, p_iFilterId, p_iModelId)
    End Function

    ''' <summary>
    ''' AuditUsrPayTrs, AuditUsrPayRm and AuditUsrSign follow AuditUsrOnlineBanking step for step,
    ''' including the integer filter and model ids passed straight through.
    ''' </summary>
    Public Function AuditUsrPayTrs(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String Implements _WMRPT.AuditUsrPayTrs
        CtrlParam(If(p_strWhere Is Nothing, "", p_strWhere), "^[^;]+$|^$", "") 'Where sql text
        AuditUsrPayTrs = ImplAuditUsrPayTrs(p_strWhere, p_strCurrentPage, p_strPageSize, p_strFieldId, p_strOrderBy, p_iFilterId, p_iModelId)
    End Function

    Public Function AuditUsrPayRm(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String Implements _WMRPT.AuditUsrPayRm
        CtrlParam(If(p_strWhere Is Nothing, "", p_strWhere), "^[^;]+$|^$", "") 'Where sql text
        AuditUsrPayRm = ImplAuditUsrPayRm(p_strWhere, p_strCurrentPage, p_strPageSize, p_strFieldId, p_strOrderBy, p_iFilterId, p_iModelId)
    End Function

    Public Function AuditUsrSign(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String Implements _WMRPT.AuditUsrSign
        CtrlParam(If(p_strWhere Is Nothing, "", p_strWhere), "^[^;]+$|^$", "") 'Where sql text
        AuditUsrSign = ImplAuditUsrSign(p_strWhere, p_strCurrentPage, p_strPageSize, p_strFieldId, p_strOrderBy, p_iFilterId, p_iModelId)
    End Function

    ''' <summary>
    ''' The three KPI selectors are forwarded unchecked.
    ''' </summary>
    Public Function GetKpiData(ByVal p_strContratMode As String, ByVal p_strContratSens As String, ByVal p_strStatus As String) As String Implements _WMRPT.GetKpiData
        GetKpiData = ImplGetKpiData(p_strContratMode, p_strContratSens, p_strStatus)
    End Function

    ''' <summary>
    ''' The link name is forwarded unchecked to ImplGetLinkData.
    ''' </summary>
    Public Function GetLinkData(ByVal p_strLinkName As String) As String Implements _WMRPT.GetLinkData
        GetLinkData = ImplGetLinkData(p_strLinkName)
    End Function

    ''' <summary>
    ''' The module and status are forwarded unchecked to ImplGetKpiDataByMod.
    ''' </summary>
    Public Function GetKpiDataByMod(ByVal p_strModule As String, ByVal p_strStatus As String) As String Implements _WMRPT.GetKpiDataByMod
        GetKpiDataByMod = ImplGetKpiDataByMod(p_strModule, p_strStatus)
    End Function

    ''' <summary>
    ''' The eleven write-only properties below mirror the eleven settings WEBMONITOR.REPORT copies,
    ''' and each one stores into a base-class member of ImplWMRPT.
    ''' </summary>
    Public WriteOnly Property UserName() As String Implements _WMRPT.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property
    Public WriteOnly Property DsnFi() As String Implements _WMRPT.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property
    Public WriteOnly Property DsnFiType() As Int16 Implements _WMRPT.DsnFiType
        Set(ByVal Value As Int16)
            Dsn_FiType = Value
        End Set
    End Property
    Public WriteOnly Property DbTO() As Integer Implements _WMRPT.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions() As String Implements _WMRPT.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    ''' <summary>
    ''' WEBMONITOR sets this on no other helper.
    ''' </summary>
    Public WriteOnly Property ValidatingPrivilege() As Boolean Implements _WMRPT.ValidatingPrivilege
        Set(ByVal Value As Boolean)
            Validating_Privilege = Value
        End Set
    End Property
    Public WriteOnly Property ReadingPrivilege() As Boolean Implements _WMRPT.ReadingPrivilege
        Set(ByVal Value As Boolean)
            Reading_Privilege = Value
        End Set
    End Property
    Public WriteOnly Property WrittingPrivilege() As Boolean Implements _WMRPT.WrittingPrivilege
        Set(ByVal Value As Boolean)
            Writting_Privilege = Value
        End Set
    End Property

    Public WriteOnly Property EntityName() As String Implements _WMRPT.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property

    Public WriteOnly Property ServiceName() As String Implements _WMRPT.ServiceName
        Set(ByVal Value As String)
            Service_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' FunctionName is likewise set by WEBMONITOR on this helper alone.
    ''' </summary>
    Public WriteOnly Property FunctionName() As String Implements _WMRPT.FunctionName
        Set(ByVal Value As String)
            Function_Name = Value
        End Set
    End Property

End Class
