' Holds the per-instance context of a data-access component: the entity, user, DSN and server
' names, privilege flags, language, install path and database timeout, mostly as plain get/set
' properties. The database helpers use that state. InitConnection replays the stored session
' statements on an open ADO connection, InitCommand applies the timeout to a command, and
' FreeDbContext closes and releases the recordset, command and connection, with an optional
' rollback. CtrlParam checks an input string against a regular expression and reports a failure
' through RaiseComException. Db_To and DbSession_Instructions must be set before the helpers run,
' or the helpers use the defaults.
Option Strict Off
Option Explicit On

Imports System.Xml.XPath
Imports ADODB
Imports System.Threading
Imports System.Text.RegularExpressions
Imports COMMONPAY

''' <summary>
''' Adds the shared context and database helpers on top of TOOLS; all state below is per instance
''' except g_Semaphore.
''' </summary>
Public Class BASE
    Inherits TOOLS

    ''' <summary>
    ''' Wraps the message in an ApplicationException and throws it, so a call to it never returns
    ''' normally; CtrlParam relies on this to stop on a failed check.
    ''' </summary>
    Public Sub RaiseComException(ByVal p_strErrDesc As String)

        Throw New ApplicationException(p_strErrDesc)

    End Sub

#Region "Attributes"

    Private m_strVpName As String = Nothing
    Private m_strVuName As String = Nothing
    Private m_strDSNApp As String = Nothing
    Private m_strDSNFi As String = Nothing
    Private m_iDsnFiType As Int16
    Private m_strFullVuName As String = Nothing
    Private m_strFullVpName As String = Nothing
    Private m_strServiceName As String = Nothing
    Private m_strServerName As String = Nothing

    Private m_blnAdministratingPrivilege As Boolean = False
    Private m_blnValidatingPrivilege As Boolean = False
    Private m_blnReadingPrivilege As Boolean = False
    Private m_blnWrittingPrivilege As Boolean = False

    Private m_objDocXmlImpConfigFile As XPathDocument = Nothing
    Private m_objNavXmlImpConfigFile As XPathNavigator = Nothing

    Private m_blnWriteStackTrace As Boolean = False
    Private m_strFuncName As String = Nothing
    ''' <summary>
    ''' Database timeout in seconds, default 30; the constructor and the Db_To setter derive TIMEOUT
    ''' from it in milliseconds.
    ''' </summary>
    Private m_iDbTo As Integer = 30
    ''' <summary>
    ''' Newline-separated statements that InitConnection runs on each connection; null or empty
    ''' means nothing is run.
    ''' </summary>
    Private m_strDbSessionInstructions As String = Nothing
    Private m_blnGenRpt As Boolean = False

    Private m_strInstallPath As String = Nothing
    Private m_strComputerName As String = Nothing
    Private m_strDuplicataName As String = Nothing
    Private m_strLanguage As String = Nothing

#End Region

#Region "Properties"

    ''' <summary>
    ''' Same timeout as m_iDbTo but in milliseconds, so the default 30 gives 30000. Only the
    ''' constructor and the Db_To setter keep the two in step, so writing this field directly leaves
    ''' m_iDbTo and the command timeout unchanged.
    ''' </summary>
    Public TIMEOUT As Integer

    Public Property Function_Name() As String
        Get
            Return m_strFuncName
        End Get
        Set(ByVal value As String)
            m_strFuncName = value
        End Set
    End Property

    Public Property Entity_Name() As String
        Get
            Return m_strVpName
        End Get
        Set(ByVal value As String)
            m_strVpName = value
        End Set
    End Property

    Public Property User_Name() As String
        Get
            Return m_strVuName
        End Get
        Set(ByVal value As String)
            m_strVuName = value
        End Set
    End Property

    Public Property Server_Name() As String
        Get
            Return m_strServerName
        End Get
        Set(ByVal value As String)
            m_strServerName = value
        End Set
    End Property

    Public Property Dsn_Fi() As String
        Get
            Return m_strDSNFi
        End Get
        Set(ByVal Value As String)
            m_strDSNFi = Value
        End Set
    End Property

    Public Property Dsn_App() As String
        Get
            Return m_strDSNApp
        End Get
        Set(ByVal Value As String)
            m_strDSNApp = Value
        End Set
    End Property

    Public Property Dsn_FiType() As Int16
        Get
            Return m_iDsnFiType
        End Get
        Set(ByVal Value As Int16)
            m_iDsnFiType = Value
        End Set
    End Property

    Public Property FullUser_Name() As String
        Get
            Return m_strFullVuName
        End Get
        Set(ByVal Value As String)
            m_strFullVuName = Value
        End Set
    End Property


    Public Property FullEntity_Name() As String
        Get
            Return m_strFullVpName
        End Get
        Set(ByVal Value As String)
            m_strFullVpName = Value
        End Set
    End Property

    Public Property Service_Name() As String
        Get
            Return m_strServiceName
        End Get
        Set(ByVal Value As String)
            m_strServiceName = Value
        End Set
    End Property

    Public Property Validating_Privilege() As Boolean
        Get
            Return m_blnValidatingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnValidatingPrivilege = Value
        End Set
    End Property

    Public Property Reading_Privilege() As Boolean
        Get
            Return m_blnReadingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnReadingPrivilege = Value
        End Set
    End Property

    Public Property Writting_Privilege() As Boolean
        Get
            Return m_blnWrittingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnWrittingPrivilege = Value
        End Set
    End Property

    Public Property Administrating_Privilege() As Boolean
        Get
            Return m_blnAdministratingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            m_blnAdministratingPrivilege = Value
        End Set
    End Property

    Public Property Install_Path() As String
        Get
            Return m_strInstallPath
        End Get
        Set(ByVal value As String)
            m_strInstallPath = value
        End Set
    End Property

    Public Property Duplicata_Name() As String
        Get
            Return m_strDuplicataName
        End Get
        Set(ByVal value As String)
            m_strDuplicataName = value
        End Set
    End Property

    Public Property Computer_Name() As String
        Get
            Return m_strComputerName
        End Get
        Set(ByVal value As String)
            m_strComputerName = value
        End Set
    End Property

    Public Property Num_Lang() As String
        Get
            Return m_strLanguage
        End Get
        Set(ByVal value As String)
            m_strLanguage = value
        End Set
    End Property

    Public ReadOnly Property NavXmlImpConfigFile() As XPathNavigator
        Get
            Return m_objNavXmlImpConfigFile
        End Get
    End Property

    Public Property WriteStackTrace() As Boolean
        Get
            Return m_blnWriteStackTrace
        End Get
        Set(ByVal Value As Boolean)
            m_blnWriteStackTrace = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the value in seconds and recomputes TIMEOUT: setting 45 gives TIMEOUT 45000, and
    ''' commands set up later by InitCommand get a 45 second timeout.
    ''' </summary>
    Public WriteOnly Property Db_To() As Integer
        Set(ByVal Value As Integer)
            m_iDbTo = Value
            TIMEOUT = m_iDbTo * 1000
        End Set
    End Property

    ''' <summary>
    ''' The text is read only when InitConnection runs, so it must be set before that call to take
    ''' effect.
    ''' </summary>
    Public WriteOnly Property DbSession_Instructions() As String
        Set(ByVal p_strInstructions As String)
            m_strDbSessionInstructions = p_strInstructions
        End Set
    End Property

    Public Property Gen_Rpt() As Boolean
        Get
            Return m_blnGenRpt
        End Get
        Set(ByVal value As Boolean)
            m_blnGenRpt = value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' TIMEOUT starts from the default 30 seconds, giving 30000 until Db_To is set.
    ''' </summary>
    Public Sub New()
        TIMEOUT = m_iDbTo * 1000
        ' All instances share one semaphore with a single slot. Only the first construction
        ' sets it, even when two run at once, and later instances reuse it.
        If g_Semaphore Is Nothing Then Interlocked.CompareExchange(g_Semaphore, New Semaphore(1, 1), Nothing)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs each non-blank line of the session instructions as its own statement on the given
    ''' connection, in order. Splitting on LF and then trimming also removes a trailing CR, so
    ''' "A\r\n\r\nB" runs "A", then "B", and skips the empty middle line. The connection must
    ''' already be open. If a statement throws, the exception propagates and the remaining lines are
    ''' not run.
    ''' </summary>
    Public Sub InitConnection(ByRef p_oConn As Connection)
        Dim l_strInstructions() As String
        Dim l_iCount As Integer

        If Not String.IsNullOrEmpty(m_strDbSessionInstructions) Then
            l_strInstructions = m_strDbSessionInstructions.Split(ControlChars.Lf)
            For l_iCount = 0 To l_strInstructions.Length - 1
                If Not String.IsNullOrEmpty(l_strInstructions(l_iCount).Trim) Then
                    p_oConn.Execute(l_strInstructions(l_iCount).Trim)
                End If
            Next l_iCount
        End If
    End Sub

    ''' <summary>
    ''' ADO counts CommandTimeout in seconds, so this uses m_iDbTo and not the millisecond TIMEOUT.
    ''' </summary>
    Public Sub InitCommand(ByRef p_oCmd As Command, Optional ByVal p_blnPrepared As Boolean = True)
        p_oCmd.CommandTimeout = m_iDbTo
        p_oCmd.Prepared = p_blnPrepared
    End Sub

    ''' <summary>
    ''' Releases a query's objects in dependency order: recordset, then command, then connection.
    ''' The arguments are ByRef, so the caller's variables end up Nothing, and any of them may
    ''' already be Nothing on entry. A nonzero p_iTrans asks for a rollback before the connection
    ''' closes; with 0 the connection is closed without one.
    ''' </summary>
    Public Sub FreeDbContext(ByRef p_oRs As Recordset, ByRef p_oCmd As Command, ByRef p_oConn As Connection, Optional ByVal p_iTrans As Integer = 0)

        If Not p_oRs Is Nothing Then
            If p_oRs.State = ADODB.ObjectStateEnum.adStateOpen Then
                p_oRs.Close()
            End If
            p_oRs = Nothing
        End If
        ' An ADO command has no Close, so only the reference is cleared.
        If Not p_oCmd Is Nothing Then
            p_oCmd = Nothing
        End If
        If Not p_oConn Is Nothing Then
            If p_oConn.State = ADODB.ObjectStateEnum.adStateOpen Then
                ' The rollback is attempted only while the connection is still open; a connection
                ' that is already closed is just released.
                If p_iTrans <> 0 Then
                    p_oConn.RollbackTrans()
                End If
                p_oConn.Close()
            End If
            p_oConn = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Controle l'ensemble des paramètres entrants
    ''' </summary>
    ''' <param name="p_strValue">Valeur du paramètre à controler</param>
    ''' <param name="p_strRegExp">Expression régulière à respecter</param>
    ''' <param name="p_strError">Message d'erreur à retourner si le controle ne passe pas</param>
    Public Sub CtrlParam(ByVal p_strValue As String, ByVal p_strRegExp As String, Optional p_strError As String = "")

        ' A new case-insensitive Regex is built on each call. The pattern is not anchored here, so
        ' a match anywhere in the value passes unless the pattern uses ^ and $: the pattern \d+
        ' accepts "ab12". A null value makes Regex.Match throw ArgumentNullException instead of
        ' raising the parameter error.
        Dim objRegExp As Regex
        Dim objMatch As Match

        ' Définition de l'expression regulière
        objRegExp = New Regex(p_strRegExp, RegexOptions.IgnoreCase)
        ' Récupération du result
        objMatch = objRegExp.Match(p_strValue)
        ' Traitement s'il a un soucis
        If Not objMatch.Success Then
            ' Construction de l'erreur et lancement de l'exception
            RaiseComException(If(String.IsNullOrEmpty(p_strError), "Invalid Parameter", p_strError))
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Shared by every BASE instance and every derived class. It stays Nothing until the first BASE
    ''' is constructed, so code that reads it before then gets Nothing.
    ''' </summary>
    Public Shared g_Semaphore As Semaphore = Nothing

End Class
