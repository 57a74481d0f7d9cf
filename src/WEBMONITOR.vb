Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Holds the session settings a COM client sets as properties and hands out six helper objects
''' built from them; the helpers never read back from this object, they get copies of selected
''' settings at the moment each one is first created.
''' </summary>
<Guid("18C097A6-DC24-4f88-943E-0022AF7C926E"), ClassInterface(ClassInterfaceType.None), ProgId("WEBMONITOR.WEBMONITOR")> Public Class WEBMONITOR
    Implements _WEBMONITOR


    ''' <summary>
    ''' Each helper is created lazily by its factory method and kept for the life of this object;
    ''' nothing resets these fields, so every later call returns the same instance with the settings
    ''' it was given first.
    ''' </summary>
    Private m_objWmFilter As WMFILTER = Nothing
    Private m_objWmHst As WMHST = Nothing
    Private m_objWmSecurity As WMSECURITY = Nothing
    Private m_objWmReport As WMRPT = Nothing
    Private m_objWmMobBank As WMMOBBANK = Nothing
    Private m_objWmBankFees As WMBANKFEES = Nothing

    ''' <summary>
    ''' These are the settings copied into the helpers; a string left unset reaches them as Nothing.
    ''' </summary>
    Private m_strEntityName As String = Nothing
    Private m_strUserName As String = Nothing
    Private m_strFunctionName As String = Nothing
    Private m_strDsnFi As String = Nothing
    ''' <summary>
    ''' Declared Int16, as in every interface that carries DsnFiType, and 0 until set.
    ''' </summary>
    Private m_iDsnFiType As Int16
    Private m_iCPType As Int16

    ''' <summary>
    ''' This group mixes values the helpers need (ServiceName and the privileges) with FullUserName
    ''' and FullEntityName, which no factory method here copies.
    ''' </summary>
    Private m_strFullUserName As String = Nothing
    Private m_strFullEntityName As String = Nothing
    Private m_strServiceName As String = Nothing
    ''' <summary>
    ''' Booleans default to False, so a helper created before a privilege is set receives False and
    ''' keeps it.
    ''' </summary>
    Private m_blnAdministratingPrivilege As Boolean
    Private m_blnValidatingPrivilege As Boolean
    Private m_blnReadingPrivilege As Boolean
    Private m_blnWrittingPrivilege As Boolean

    ''' <summary>
    ''' InstallPath, Dsn, DuplicataName and ComputerName go only to the SECURITY helper.
    ''' </summary>
    Private m_strInstallPath As String = Nothing
    Private m_strDsn As String = Nothing
    Private m_strCPName As String = Nothing
    Private m_iDbTO As Integer
    Private m_strDbSessionInstructions As String = Nothing
    Private m_strDuplicataName As String
    Private m_strComputerName As String
    Private m_strLanguage As String

    ''' <summary>
    ''' Builds the filter helper on the first call from nine settings, including ReadingPrivilege,
    ''' WrittingPrivilege and Language; later calls skip the block and return the stored instance.
    ''' </summary>
    Public Function FILTER() As Object Implements _WEBMONITOR.FILTER
        If m_objWmFilter Is Nothing Then
            m_objWmFilter = New WMFILTER()
            ' Example: setting UserName = "u1", calling FILTER(), then setting UserName = "u2"
            ' leaves the filter helper with "u1", because the copy happens only inside this If
            ' block.
            m_objWmFilter.EntityName = EntityName
            m_objWmFilter.UserName = UserName
            m_objWmFilter.DsnFi = DsnFi
            m_objWmFilter.DsnFiType = DsnFiType
            m_objWmFilter.DbTO = DbTO
            m_objWmFilter.ReadingPrivilege = ReadingPrivilege
            m_objWmFilter.WrittingPrivilege = WrittingPrivilege
            m_objWmFilter.DbSessionInstructions = DbSessionInstructions
            m_objWmFilter.Language = Language
        End If
        ' Returned as Object so that late-bound COM callers dispatch through the helper's own
        ' interface.
        FILTER = m_objWmFilter
    End Function

    ''' <summary>
    ''' The history helper is the only one given AdministratingPrivilege, along with ServiceName; it
    ''' gets no Language.
    ''' </summary>
    Public Function HST() As Object Implements _WEBMONITOR.HST
        If m_objWmHst Is Nothing Then
            m_objWmHst = New WMHST()
            m_objWmHst.EntityName = EntityName
            m_objWmHst.UserName = UserName
            m_objWmHst.DsnFi = DsnFi
            m_objWmHst.DsnFiType = DsnFiType
            m_objWmHst.DbTO = DbTO
            m_objWmHst.DbSessionInstructions = DbSessionInstructions
            m_objWmHst.ServiceName = ServiceName
            m_objWmHst.AdministratingPrivilege = AdministratingPrivilege
        End If
        HST = m_objWmHst
    End Function
    ''' <summary>
    ''' Eleven settings are copied, and this is the only helper given Dsn, InstallPath,
    ''' DuplicataName and ComputerName.
    ''' </summary>
    Public Function SECURITY() As Object Implements _WEBMONITOR.SECURITY
        If m_objWmSecurity Is Nothing Then
            m_objWmSecurity = New WMSECURITY()
            m_objWmSecurity.EntityName = EntityName
            m_objWmSecurity.UserName = UserName
            m_objWmSecurity.DsnFi = DsnFi
            m_objWmSecurity.DsnFiType = DsnFiType
            m_objWmSecurity.DbTO = DbTO
            m_objWmSecurity.Dsn = Dsn
            m_objWmSecurity.InstallPath = InstallPath
            m_objWmSecurity.DbSessionInstructions = DbSessionInstructions
            m_objWmSecurity.DuplicataName = DuplicataName
            m_objWmSecurity.ComputerName = ComputerName
            m_objWmSecurity.Language = Language
        End If
        SECURITY = m_objWmSecurity
    End Function


    ''' <summary>
    ''' The report helper is the only one given ValidatingPrivilege and FunctionName; it shares
    ''' ServiceName with HST and the reading and writing privileges with FILTER.
    ''' </summary>
    Public Function REPORT() As Object Implements _WEBMONITOR.REPORT
        If m_objWmReport Is Nothing Then
            m_objWmReport = New WMRPT()
            m_objWmReport.EntityName = EntityName
            m_objWmReport.UserName = UserName
            m_objWmReport.DsnFi = DsnFi
            m_objWmReport.DsnFiType = DsnFiType
            m_objWmReport.DbTO = DbTO
            m_objWmReport.DbSessionInstructions = DbSessionInstructions
            m_objWmReport.ValidatingPrivilege = ValidatingPrivilege
            m_objWmReport.ReadingPrivilege = ReadingPrivilege
            m_objWmReport.WrittingPrivilege = WrittingPrivilege
            m_objWmReport.ServiceName = ServiceName
            m_objWmReport.FunctionName = FunctionName
        End If
        REPORT = m_objWmReport
    End Function

    ''' <summary>
    ''' WMMOBBANK receives just the four settings its interface accepts, EntityName, UserName, DsnFi
    ''' and DsnFiType; it gets no DbTO, session instructions or privileges.
    ''' </summary>
    Public Function MOBBANK() As Object Implements _WEBMONITOR.MOBBANK
        If m_objWmMobBank Is Nothing Then
            m_objWmMobBank = New WMMOBBANK()
            m_objWmMobBank.EntityName = EntityName
            m_objWmMobBank.UserName = UserName
            m_objWmMobBank.DsnFi = DsnFi
            m_objWmMobBank.DsnFiType = DsnFiType
        End If
        MOBBANK = m_objWmMobBank
    End Function


    ''' <summary>
    ''' Same four settings as MOBBANK, matching the four write-only properties of _WMBANKFEES.
    ''' </summary>
    Public Function BANKFEES() As Object Implements _WEBMONITOR.BANKFEES
        If m_objWmBankFees Is Nothing Then
            m_objWmBankFees = New WMBANKFEES()
            m_objWmBankFees.EntityName = EntityName
            m_objWmBankFees.UserName = UserName
            m_objWmBankFees.DsnFi = DsnFi
            m_objWmBankFees.DsnFiType = DsnFiType
        End If
        BANKFEES = m_objWmBankFees
    End Function

    ''' <summary>
    ''' The plain stored values follow; their setters only update the field, so changing one after a
    ''' helper exists does not reach that helper.
    ''' </summary>
    Public Property EntityName() As String Implements _WEBMONITOR.EntityName
        Get
            EntityName = m_strEntityName
        End Get
        Set(ByVal Value As String)
            m_strEntityName = Value
        End Set
    End Property

    Public Property UserName() As String Implements _WEBMONITOR.UserName
        Get
            UserName = m_strUserName
        End Get
        Set(ByVal Value As String)
            m_strUserName = Value
        End Set
    End Property

    Public Property FunctionName() As String Implements _WEBMONITOR.FunctionName
        Get
            FunctionName = m_strFunctionName
        End Get
        Set(ByVal Value As String)
            m_strFunctionName = Value
        End Set
    End Property

    Public Property DsnFi() As String Implements _WEBMONITOR.DsnFi
        Get
            DsnFi = m_strDsnFi
        End Get
        Set(ByVal Value As String)
            m_strDsnFi = Value
        End Set
    End Property
    ''' <summary>
    ''' Same type as the DsnFiType on each helper, so it is passed on with no conversion.
    ''' </summary>
    Public Property DsnFiType() As Int16 Implements _WEBMONITOR.DsnFiType
        Get
            DsnFiType = m_iDsnFiType
        End Get
        Set(ByVal Value As Int16)
            m_iDsnFiType = Value
        End Set
    End Property

    Public Property FullUserName() As String Implements _WEBMONITOR.FullUserName
        Get
            FullUserName = m_strFullUserName
        End Get
        Set(ByVal Value As String)
            m_strFullUserName = Value
        End Set
    End Property
    Public Property FullEntityName() As String Implements _WEBMONITOR.FullEntityName
        Get
            FullEntityName = m_strFullEntityName
        End Get
        Set(ByVal Value As String)
            m_strFullEntityName = Value
        End Set
    End Property

    Public Property ServiceName() As String Implements _WEBMONITOR.ServiceName
        Get
            ServiceName = m_strServiceName
        End Get
        Set(ByVal Value As String)
            m_strServiceName = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only by HST() when it builds WMHST.
    ''' </summary>
    Public Property AdministratingPrivilege() As Boolean Implements _WEBMONITOR.AdministratingPrivilege
        Get
            AdministratingPrivilege = m_blnAdministratingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnAdministratingPrivilege = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only by REPORT() when it builds WMRPT.
    ''' </summary>
    Public Property ValidatingPrivilege() As Boolean Implements _WEBMONITOR.ValidatingPrivilege
        Get
            ValidatingPrivilege = m_blnValidatingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnValidatingPrivilege = Value
        End Set
    End Property
    Public Property ReadingPrivilege() As Boolean Implements _WEBMONITOR.ReadingPrivilege
        Get
            ReadingPrivilege = m_blnReadingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnReadingPrivilege = Value
        End Set
    End Property

    ''' <summary>
    ''' Writting is spelled as in every interface; renaming it changes the COM member name that
    ''' late-bound clients call by.
    ''' </summary>
    Public Property WrittingPrivilege() As Boolean Implements _WEBMONITOR.WrittingPrivilege
        Get
            WrittingPrivilege = m_blnWrittingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnWrittingPrivilege = Value
        End Set
    End Property

    Public Property InstallPath() As String Implements _WEBMONITOR.InstallPath
        Get
            InstallPath = m_strInstallPath
        End Get
        Set(ByVal Value As String)
            m_strInstallPath = Value
        End Set
    End Property

    Public Property Dsn() As String Implements _WEBMONITOR.Dsn
        Get
            Dsn = m_strDsn
        End Get
        Set(ByVal Value As String)
            m_strDsn = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer here and in the helpers' DbTO properties, so the value is passed through unchanged.
    ''' </summary>
    Public Property DbTO() As Integer Implements _WEBMONITOR.DbTO
        Get
            DbTO = m_iDbTO
        End Get
        Set(ByVal Value As Integer)
            m_iDbTO = Value
        End Set
    End Property

    ''' <summary>
    ''' CPType and CPName are stored and returned only; no factory method here reads them.
    ''' </summary>
    Public Property CPType() As Int16 Implements _WEBMONITOR.CPType
        Get
            CPType = m_iCPType
        End Get
        Set(ByVal Value As Int16)
            m_iCPType = Value
        End Set
    End Property
    Public Property CPName() As String Implements _WEBMONITOR.CPName
        Get
            CPName = m_strCPName
        End Get
        Set(ByVal Value As String)
            m_strCPName = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to the FILTER, HST, SECURITY and REPORT helpers, but not to MOBBANK or
    ''' BANKFEES.
    ''' </summary>
    Public Property DbSessionInstructions() As String Implements _WEBMONITOR.DbSessionInstructions
        Get
            DbSessionInstructions = m_strDbSessionInstructions
        End Get
        Set(ByVal Value As String)
            m_strDbSessionInstructions = Value
        End Set
    End Property

    Public Property DuplicataName() As String Implements _WEBMONITOR.DuplicataName
        Get
            DuplicataName = m_strDuplicataName
        End Get
        Set(ByVal Value As String)
            m_strDuplicataName = Value
        End Set
    End Property

    Public Property ComputerName() As String Implements _WEBMONITOR.ComputerName
        Get
            ComputerName = m_strComputerName
        End Get
        Set(ByVal Value As String)
            m_strComputerName = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by FILTER() and SECURITY() only; WMFILTER and WMSECURITY store it as Num_Lang.
    ''' </summary>
    Public Property Language() As String Implements _WEBMONITOR.Language
        Get
            Language = m_strLanguage
        End Get
        Set(ByVal Value As String)
            m_strLanguage = Value
        End Set
    End Property

End Class
