' Lets a user list transfer sessions as XML and lets an administrator retry receiving or sending
' recorded transfers through a COM File object; a rights check also counts matching files. Every
' value put into SQL text is either checked as a number by m_SqlNumber or has its quotes doubled.
' m_GetField fills a column-name-to-field-id map and a select list; ImplLstSession uses both to
' build its query and label its XML columns. All methods read inherited state (Dsn_Fi, User_Name,
' Server_Name, Administrating_Privilege). The shared WriteStackTrace flag decides whether an error
' message carries a stack trace.
Imports System.Resources

Imports ADODB


Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Partial Public Class ImplWMHST
    Inherits BASE
    ''' <summary>
    ''' Returns the calling thread's locale id from the Win32 API. It is used only to choose between
    ''' month-first and day-first date text in ImplLstSession.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetThreadLocale", CharSet:=CharSet.Auto)>
    Private Shared Function GetThreadLocale() As Integer
    End Function

    ''' <summary>
    ''' Guards every number that is joined into SQL text: the value comes back unchanged if it is an
    ''' optional minus sign, then digits, then optionally a dot and more digits. Otherwise it
    ''' throws, and the caller's Catch turns that into its coded error.
    ''' </summary>
    Private Shared Function m_SqlNumber(ByVal p_strValue As String) As String
        ' Nothing and the empty string both fail here. "12.5" and "-3" pass, while "12.", "1e3"
        ' and " 12" are rejected.
        If p_strValue Is Nothing OrElse Not Regex.IsMatch(p_strValue, "^-?[0-9]+(\.[0-9]+)?$") Then
            Throw New ArgumentException("Invalid numeric value.")
        End If
        Return p_strValue
    End Function

    ''' <summary>
    ''' Raises an error unless the current user has at least one right entry matching the file found
    ''' by id. The command is the caller's and must already have an active connection, because no
    ''' connection is opened here.
    ''' </summary>
    Private Sub m_TestSecurity(ByRef p_oCmd As Command, ByVal p_strHstPay As String, ByVal p_strHstSign As String, ByVal p_strHstCom As String)
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_oRecordset As Recordset = Nothing
        Try
            l_strSQL.Append("SELECT count(*) AS CNT FROM WMFILE,WMRIGHTENTITY WHERE")
            ' Only one key is used, in order of precedence: payment id (CORRID), then signature id
            ' (REFTFI), then file id (IDFIC). Later arguments are ignored once an earlier one is
            ' non-empty.
            If Not String.IsNullOrEmpty(p_strHstPay) Then
                l_strSQL.Append(" WMFILE.CORRID = ")
                l_strSQL.Append(m_SqlNumber(p_strHstPay))
            ElseIf Not String.IsNullOrEmpty(p_strHstSign) Then
                l_strSQL.Append(" WMFILE.REFTFI = ")
                l_strSQL.Append(m_SqlNumber(p_strHstSign))
            ElseIf Not String.IsNullOrEmpty(p_strHstCom) Then
                l_strSQL.Append(" WMFILE.IDFIC = ")
                l_strSQL.Append(m_SqlNumber(p_strHstCom))
            End If
            l_strSQL.Append(" AND WMRIGHTENTITY.VPNAME = WMFILE.VPNAME ")
            l_strSQL.Append(" AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME")
            ' Maps NULL and '' to the same marker on both sides, so a right with no client name
            ' matches a file with no client name whether each is stored as NULL or empty.
            l_strSQL.Append(" AND CASE WHEN WMRIGHTENTITY.VCNAME IS NULL OR WMRIGHTENTITY.VCNAME = '' THEN '_TRUE_' ELSE WMRIGHTENTITY.VCNAME END = CASE WHEN WMFILE.VCNAME IS NULL OR WMFILE.VCNAME = '' THEN '_TRUE_' ELSE WMFILE.VCNAME END ")
            l_strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC")
            l_strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE")
            l_strSQL.Append(" AND WMRIGHTENTITY.WMREID in ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            ' The user name is the only text value here; doubling its single quotes keeps it
            ' inside the SQL literal.
            l_strSQL.Append(Replace(User_Name, "'", "''"))
            l_strSQL.Append("' ) ")
            p_oCmd.CommandText = l_strSQL.ToString()
            l_strSQL.Remove(0, l_strSQL.Length)
            l_oRecordset = p_oCmd.Execute
            ' CNT is zero when no right entry of this user matches the file's entity, service,
            ' client, protocol and contract mode.
            If (CLng(l_oRecordset.Fields("CNT").Value) = 0) Then
                RaiseComException("YOU DO NOT HAVE ENOUGH RIGHT")
            End If
            l_oRecordset.Close()
        Catch l_excError As Exception
            ' Passes only the recordset to FreeDbContext; the command and its connection belong to
            ' the caller.
            FreeDbContext(l_oRecordset, Nothing, Nothing, 0)
            ' WriteStackTrace is shared state. Only the first error after it is cleared carries
            ' the stack trace, wrapped in an HTML comment; later errors send the coded message
            ' alone.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[26005]" & l_excError.Message & "<!--" & l_excError.StackTrace & "-->")
            Else
                RaiseComException("[26005]" & l_excError.Message)
            End If
        Finally
            l_strSQL = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills three outputs for one data type: the map from column name to field id, the item list
    ''' in display order for the XML header, and the SQL select list. The map is filled with
    ''' Hashtable.Add, which throws on a key that is already present, so each call needs a fresh
    ''' map.
    ''' </summary>
    Private Sub m_GetField(ByRef p_objField As Hashtable, ByVal p_strDataType As String, ByVal p_strIdModel As String, ByRef p_strXml As StringBuilder, ByRef p_strField As StringBuilder, Optional ByRef p_oCmd As Command = Nothing)
        If (String.Compare(p_strDataType, "FILE") = 0) Then
            ' The built-in FILE layout is used when no model is given, when the model is "0", or
            ' when no command is available to read a model. Any other model id goes to FormatField
            ' instead.
            If p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse p_oCmd Is Nothing Then
                p_strXml.Append("<item i=""2008""/>")
                p_strXml.Append("<item i=""2000""/>")
                p_strXml.Append("<item i=""2001""/>")
                p_strXml.Append("<item i=""2012""/>")
                p_strXml.Append("<item i=""2010""/>")
                p_strXml.Append("<item i=""2002""/>")
                p_strXml.Append("<item i=""2003""/>")
                p_strXml.Append("<item i=""2004""/>")
                p_strXml.Append("<item i=""2005""/>")
                p_strXml.Append("<item i=""2011""/>")
                p_strXml.Append("<item i=""2014""/>")
                p_strXml.Append("<item i=""2013""/>")
                p_strXml.Append("<item i=""2015""/>")
                ' Map keys are the WMFILE column names that the select list below returns, so a
                ' recordset field name can be looked up to find its field id.
                p_objField.Add("CORRID", "2008")
                p_objField.Add("REFTFI", "2000")
                p_objField.Add("IDFIC", "2001")
                p_objField.Add("STATUS_DATE", "2012")
                p_objField.Add("STATUS", "2010")
                p_objField.Add("VPNAME", "2002")
                p_objField.Add("TYPEPTC", "2003")
                p_objField.Add("VXNAME", "2004")
                p_objField.Add("VCNAME", "2005")
                p_objField.Add("REFEXT", "2011")
                p_objField.Add("AMOUNT", "2014")
                p_objField.Add("NBR_TRANS", "2013")
                p_strField.Append("WMFILE.CORRID,WMFILE.REFTFI,WMFILE.IDFIC,WMFILE.STATUS_DATE,WMFILE.STATUS,WMFILE.VPNAME,WMFILE.TYPEPTC,WMFILE.VXNAME,WMFILE.VCNAME,WMFILE.REFEXT,WMFILE.AMOUNT,WMFILE.NBR_TRANS")
            Else
                ' Here FormatField, which has the open command, builds the map, select list and
                ' items from the stored model.
                FormatField(p_oCmd, p_strIdModel, p_objField, p_strField, p_strXml)
            End If
        ElseIf (String.Compare(p_strDataType, "SESSION") = 0) Then
            ' The SESSION and HSTTRANSFERT layouts exist only without a model; any model id leaves
            ' all three outputs untouched, as does any unknown data type.
            If p_strIdModel Is Nothing Then
                p_strXml.Append("<item i=""3008""/>")
                p_strXml.Append("<item i=""3001""/>")
                p_strXml.Append("<item i=""3009""/>")
                p_strXml.Append("<item i=""3005""/>")
                p_strXml.Append("<item i=""3004""/>")
                p_strXml.Append("<item i=""3003""/>")
                p_strXml.Append("<item i=""3007""/>")
                p_strXml.Append("<item i=""3000""/>")
                p_strXml.Append("<item i=""3002""/>")
                p_strXml.Append("<item i=""3006""/>")
                p_objField.Add("HSTID", "3000")
                p_objField.Add("DATETIME", "3001")
                p_objField.Add("TYPE", "3002")
                p_objField.Add("TYPE_PTC", "3003")
                p_objField.Add("VCNAME", "3004")
                p_objField.Add("VFNAME", "3005")
                p_objField.Add("ASKDATE", "3006")
                p_objField.Add("NOMDOM", "3007")
                p_objField.Add("ERR", "3008")
                p_objField.Add("VPNAME", "3009")
                ' ERR joins the two HST_TRF message columns, with a blank in place of each NULL.
                ' For example, PTCLIBRC NULL and SECLIBRC "X" give " X". ASKDATE comes from the
                ' outer-joined COMRELANCE table.
                p_strField.Append(" {fn concat(CASE WHEN HST_TRF.PTCLIBRC IS NULL THEN ' ' ELSE HST_TRF.PTCLIBRC END,CASE WHEN HST_TRF.SECLIBRC IS NULL THEN ' ' ELSE HST_TRF.SECLIBRC END)} AS ERR, HST_TRF.DATETIME, HST_TRF.VPNAME, HST_TRF.VFNAME, HST_TRF.VCNAME, HST_TRF.TYPE_PTC, HST_TRF.NOMDOM,HST_TRF.HSTID, HST_TRF.TYPE, COMRELANCE.ASKDATE")
            End If
        ElseIf (String.Compare(p_strDataType, "HSTTRANSFERT") = 0) Then
            ' This layout adds only items and map entries; nothing is appended to the select list.
            If p_strIdModel Is Nothing Then
                p_strXml.Append("<item i=""4000""/>")
                p_strXml.Append("<item i=""4001""/>")
                p_strXml.Append("<item i=""4008""/>")
                p_strXml.Append("<item i=""4002""/>")
                p_strXml.Append("<item i=""4003""/>")
                p_strXml.Append("<item i=""4004""/>")
                p_strXml.Append("<item i=""4005""/>")
                p_strXml.Append("<item i=""4006""/>")
                p_strXml.Append("<item i=""4007""/>")
                p_objField.Add("TYPE", "4000")
                p_objField.Add("DATETIME", "4001")
                p_objField.Add("NOMFICTRACE", "4008")
                p_objField.Add("VPNAME", "4002")
                p_objField.Add("TYPE_PTC", "4003")
                p_objField.Add("VFNAME", "4004")
                p_objField.Add("VCNAME", "4005")
                p_objField.Add("ACCES", "4006")
                p_objField.Add("NUMREQEX", "4007")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Asks the COM File object to receive again for each listed history id, and records each
    ''' accepted request in COMRELANCE. It returns 0 when the loop runs, or 1 when the list is empty
    ''' or has no µ separator. A missing privilege or any failure is raised as a COM error coded
    ''' 26001.
    ''' </summary>
    Public Function ImplRetryRecv(ByVal p_strNbRef As String) As Integer
        Dim l_strSQL As New StringBuilder("", 512)
        Dim l_oConn As New Connection
        Dim l_oCmd As New Command
        Dim l_oRecordset As Recordset = Nothing
        Dim l_tabNbRef As String()
        Dim l_lngI As Integer
        Dim l_strHstid As String
        ' One File object serves every id in the list. Its properties are set anew for each row
        ' found.
        Dim l_oFileLinkRet As New SERVERCOMLib.File
        ImplRetryRecv = 0
        Try
            If Administrating_Privilege Then
                ' This check comes before the connection is opened, so a bad list costs no
                ' database work. Exit Function still runs the Finally block.
                If String.IsNullOrEmpty(p_strNbRef) OrElse Not p_strNbRef.Contains("µ") Then
                    ImplRetryRecv = 1
                    Exit Function
                End If
                ' The client-side cursor lets Execute return a recordset whose EOF can be tested
                ' and which can be closed each turn.
                InitCommand(l_oCmd, True)
                l_oConn.CursorLocation = CursorLocationEnum.adUseClient
                l_oConn.Open(Dsn_Fi, "", "", -1)
                InitConnection(l_oConn)
                l_oCmd.ActiveConnection = l_oConn
                l_tabNbRef = p_strNbRef.Split("µ"c)
                ' Element 0, the text before the first µ, is always skipped. For
                ' "xµHSTID=42µHSTID=43" the loop handles "HSTID=42" and "HSTID=43".
                For l_lngI = 1 To l_tabNbRef.Length - 1
                    ' Takes everything after the first "=", giving "42" for "HSTID=42". With no
                    ' "=", IndexOf is -1 and the whole element is kept; m_SqlNumber then rejects
                    ' any non-numeric result.
                    l_strHstid = l_tabNbRef(l_lngI).Substring(l_tabNbRef(l_lngI).IndexOf("=") + 1, l_tabNbRef(l_lngI).Length - l_tabNbRef(l_lngI).IndexOf("=") - 1)
                    l_strSQL.Append("SELECT NOMDOM,VPNAME,VFNAME,TYPE_PTC,VCNAME,NUMREQEX FROM HST_TRF WHERE HSTID=")
                    l_strSQL.Append(m_SqlNumber(l_strHstid))
                    l_oCmd.CommandText = l_strSQL.ToString()
                    l_strSQL.Remove(0, l_strSQL.Length)
                    l_oRecordset = l_oCmd.Execute
                    ' An id with no HST_TRF row is skipped without error, and the File object
                    ' keeps the values from the previous id.
                    If Not l_oRecordset.EOF Then
                        ' A NULL column becomes an empty string, or 0 for Protocol, so the COM
                        ' properties never receive DBNull.
                        If l_oRecordset.Fields("NOMDOM").Value Is DBNull.Value Then
                            l_oFileLinkRet.ComputerName = ""
                        Else
                            l_oFileLinkRet.ComputerName = l_oRecordset.Fields("NOMDOM").Value
                        End If
                        l_oFileLinkRet.ServerName = Server_Name
                        If l_oRecordset.Fields("VPNAME").Value Is DBNull.Value Then
                            l_oFileLinkRet.EntityName = ""
                        Else
                            l_oFileLinkRet.EntityName = l_oRecordset.Fields("VPNAME").Value
                        End If
                        If l_oRecordset.Fields("VFNAME").Value Is DBNull.Value Then
                            l_oFileLinkRet.ServiceName = ""
                        Else
                            l_oFileLinkRet.ServiceName = l_oRecordset.Fields("VFNAME").Value
                        End If
                        If l_oRecordset.Fields("TYPE_PTC").Value Is DBNull.Value Then
                            l_oFileLinkRet.Protocol = 0
                        Else
                            l_oFileLinkRet.Protocol = l_oRecordset.Fields("TYPE_PTC").Value
                        End If
                        If l_oRecordset.Fields("VCNAME").Value Is DBNull.Value Then
                            l_oFileLinkRet.ClientName = ""
                        Else
                            l_oFileLinkRet.ClientName = l_oRecordset.Fields("VCNAME").Value
                        End If
                        If Not l_oRecordset.Fields("NUMREQEX").Value Is DBNull.Value Then
                            l_oFileLinkRet.Reference = l_oRecordset.Fields("NUMREQEX").Value
                        Else
                            l_oFileLinkRet.Reference = ""
                        End If
                        ' A row is written to COMRELANCE only when Recv reports success. That row
                        ' is what ImplLstSession later shows as a retry marker for this history
                        ' id.
                        If CBool(l_oFileLinkRet.Recv()) Then
                            l_strSQL.Append("INSERT INTO COMRELANCE (HSTID,ASKDATE,CHILDNUMREQINT) VALUES (")
                            l_strSQL.Append(m_SqlNumber(l_strHstid))
                            l_strSQL.Append(",{fn now()},'")
                            ' RequestID is read from the File object after Recv, so it belongs to
                            ' the request just made; its quotes are doubled for the SQL literal.
                            l_strSQL.Append(Replace(l_oFileLinkRet.RequestID, "'", "''"))
                            l_strSQL.Append("')")
                            l_oCmd.CommandText = l_strSQL.ToString()
                            l_strSQL.Remove(0, l_strSQL.Length)
                            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        End If
                    End If
                    ' Closing and releasing the recordset each turn lets the next Execute on the
                    ' same command start clean.
                    l_oRecordset.Close()
                    l_oRecordset = Nothing
                Next
                ' This cleanup runs only on success; the Catch path hands the recordset, command
                ' and connection to FreeDbContext instead.
                l_oCmd = Nothing
                l_oConn.Close()
                l_oConn = Nothing
            Else
                ' Without the administrator privilege, nothing is read or retried.
                RaiseComException("YOU DO NOT HAVE ENOUGH PRIVILEGES.")
            End If
        Catch l_excError As Exception
            FreeDbContext(l_oRecordset, l_oCmd, l_oConn, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[26001]" & l_excError.Message & "<!--" & l_excError.StackTrace & "-->")
            Else
                RaiseComException("[26001]" & l_excError.Message)
            End If
        Finally
            l_strHstid = Nothing
            l_oFileLinkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ImplRetryRecv, but it calls ReSend and also passes the stored VFS file id.
    ''' Errors are coded 26021.
    ''' </summary>
    Public Function ImplRetrySend(ByVal p_strNbRef As String) As Integer
        Dim l_strSQL As New StringBuilder("", 512)
        Dim l_oConn As New Connection
        Dim l_oCmd As New Command
        Dim l_oRecordset As Recordset = Nothing
        Dim l_tabNbRef As String()
        Dim l_lngI As Integer
        Dim l_strHstid As String
        ' One File object serves every id; its properties are overwritten for each row found.
        Dim l_oFileLinkRet As New SERVERCOMLib.File
        ImplRetrySend = 0
        Try
            If Administrating_Privilege Then
                If String.IsNullOrEmpty(p_strNbRef) OrElse Not p_strNbRef.Contains("µ") Then
                    ImplRetrySend = 1
                    Exit Function
                End If
                InitCommand(l_oCmd, True)
                l_oConn.CursorLocation = CursorLocationEnum.adUseClient
                l_oConn.Open(Dsn_Fi, "", "", -1)
                InitConnection(l_oConn)
                l_oCmd.ActiveConnection = l_oConn
                l_tabNbRef = p_strNbRef.Split("µ"c)
                For l_lngI = 1 To l_tabNbRef.Length - 1
                    l_strHstid = l_tabNbRef(l_lngI).Substring(l_tabNbRef(l_lngI).IndexOf("=") + 1, l_tabNbRef(l_lngI).Length - l_tabNbRef(l_lngI).IndexOf("=") - 1)
                    l_strSQL.Append("SELECT NOMDOM,VPNAME,VFNAME,TYPE_PTC,VCNAME,NUMREQEX,IDFICVFS FROM HST_TRF WHERE HSTID=")
                    l_strSQL.Append(m_SqlNumber(l_strHstid))
                    l_oCmd.CommandText = l_strSQL.ToString()
                    l_strSQL.Remove(0, l_strSQL.Length)
                    l_oRecordset = l_oCmd.Execute
                    If Not l_oRecordset.EOF Then
                        If l_oRecordset.Fields("NOMDOM").Value Is DBNull.Value Then
                            l_oFileLinkRet.ComputerName = ""
                        Else
                            l_oFileLinkRet.ComputerName = l_oRecordset.Fields("NOMDOM").Value
                        End If
                        l_oFileLinkRet.ServerName = Server_Name
                        If l_oRecordset.Fields("VPNAME").Value Is DBNull.Value Then
                            l_oFileLinkRet.EntityName = ""
                        Else
                            l_oFileLinkRet.EntityName = l_oRecordset.Fields("VPNAME").Value
                        End If
                        If l_oRecordset.Fields("VFNAME").Value Is DBNull.Value Then
                            l_oFileLinkRet.ServiceName = ""
                        Else
                            l_oFileLinkRet.ServiceName = l_oRecordset.Fields("VFNAME").Value
                        End If
                        If l_oRecordset.Fields("TYPE_PTC").Value Is DBNull.Value Then
                            l_oFileLinkRet.Protocol = 0
                        Else
                            l_oFileLinkRet.Protocol = l_oRecordset.Fields("TYPE_PTC").Value
                        End If
                        If l_oRecordset.Fields("VCNAME").Value Is DBNull.Value Then
                            l_oFileLinkRet.ClientName = ""
                        Else
                            l_oFileLinkRet.ClientName = l_oRecordset.Fields("VCNAME").Value
                        End If
                        If Not l_oRecordset.Fields("NUMREQEX").Value Is DBNull.Value Then
                            l_oFileLinkRet.Reference = l_oRecordset.Fields("NUMREQEX").Value
                        Else
                            l_oFileLinkRet.Reference = ""
                        End If
                        ' A NULL IDFICVFS becomes FileID 0. This is the only property set here
                        ' that ImplRetryRecv does not set.
                        If l_oRecordset.Fields("IDFICVFS").Value Is DBNull.Value Then
                            l_oFileLinkRet.FileID = 0
                        Else
                            l_oFileLinkRet.FileID = l_oRecordset.Fields("IDFICVFS").Value
                        End If
                        If CBool(l_oFileLinkRet.ReSend()) Then
                            l_strSQL.Append("INSERT INTO COMRELANCE (HSTID,ASKDATE,CHILDNUMREQINT) VALUES (")
                            l_strSQL.Append(m_SqlNumber(l_strHstid))
                            l_strSQL.Append(",{fn now()},'")
                            l_strSQL.Append(Replace(l_oFileLinkRet.RequestID, "'", "''"))
                            l_strSQL.Append("')")
                            l_oCmd.CommandText = l_strSQL.ToString()
                            l_strSQL.Remove(0, l_strSQL.Length)
                            l_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        End If
                    End If
                    l_oRecordset.Close()
                    l_oRecordset = Nothing
                Next
                l_oCmd = Nothing
                l_oConn.Close()
                l_oConn = Nothing
            Else
                RaiseComException("YOU DO NOT HAVE ENOUGH PRIVILEGES.")
            End If
        Catch l_excError As Exception
            FreeDbContext(l_oRecordset, l_oCmd, l_oConn, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[26021]" & l_excError.Message & "<!--" & l_excError.StackTrace & "-->")
            Else
                RaiseComException("[26021]" & l_excError.Message)
            End If
        Finally
            l_strHstid = Nothing
            l_oFileLinkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns XML with a lstfield header of field ids and sort settings, followed by one row per
    ''' latest transfer that the user has rights to. p_strContratSens picks both the service
    ''' categories and the ACCES value, and it must be numeric or the query build throws with code
    ''' 26000.
    ''' </summary>
    Public Function ImplLstSession(ByVal p_strContratSens As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String) As String
        Dim l_strSQL As New StringBuilder("", 1024)
        Dim l_objField As New Hashtable(12)
        Dim l_strFrom As New StringBuilder("", 256)
        Dim l_strField As New StringBuilder("", 1024)
        Dim l_oConn As New Connection
        Dim l_oCmd As New Command
        Dim l_oRecordset As Recordset = Nothing
        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_strServices As String = "1,2,3"
        Dim l_lngI As Integer
        Dim l_objEnum As IDictionaryEnumerator = Nothing
        ImplLstSession = ""
        Try
            ' "0" selects categories 4,5,6,7,8,9,11,12; any other value selects 1,2,3.
            If String.Compare(p_strContratSens, "0") = 0 Then
                l_strServices = "4,5,6,7,8,9,11,12"
            End If
            InitCommand(l_oCmd, True)
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi, "", "", -1)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn
            ' With no field id, the header reports 3001 descending. That id is DATETIME in the
            ' SESSION map, matching the default ORDER BY below.
            If String.IsNullOrEmpty(p_strFieldId) Then
                l_strXml.Append("<lstfield filedid=""3001"" orderby=""desc"">")
            Else
                l_strXml.Append("<lstfield ")
                l_strXml.Append("filedid=""")
                ' Caller text is escaped before it goes into the XML attributes; the header echoes
                ' it as given, even when it matches no field.
                l_strXml.Append(System.Security.SecurityElement.Escape(p_strFieldId))
                l_strXml.Append(""" orderby=""")
                l_strXml.Append(System.Security.SecurityElement.Escape(p_strOrderBy))
                l_strXml.Append(""">")
            End If
            ' The SESSION layout fills both the map used to label columns and the select list. The
            ' XML items land inside the open lstfield element.
            m_GetField(l_objField, "SESSION", Nothing, l_strXml, l_strField)
            l_strXml.Append("</lstfield>")
            ' LAST_JOB keeps the highest HSTID per group of entity, client, VBNAME, service and
            ' domain, among services in the chosen categories. Joining it on HSTID keeps only each
            ' group's latest transfer.
            l_strFrom.Append(" ( SELECT max(HST_TRF.HSTID) AS HSTID,HST_TRF.VPNAME,HST_TRF.VCNAME,HST_TRF.VFNAME,HST_TRF.NOMDOM FROM HST_TRF,SRVC WHERE HST_TRF.VFNAME = {fn rtrim(SRVC.VXNAME)} AND SRVC.CAT_SERVICE in (")
            l_strFrom.Append(l_strServices)
            l_strFrom.Append(") GROUP BY HST_TRF.VPNAME,HST_TRF.VCNAME,HST_TRF.VBNAME,HST_TRF.VFNAME,HST_TRF.NOMDOM ) LAST_JOB ")
            l_strSQL.Append(" select ")
            l_strSQL.Append(l_strField.ToString())
            l_strSQL.Append(" from WMRIGHTENTITY,")
            l_strSQL.Append(l_strFrom.ToString())
            l_strSQL.Append(",HST_TRF")
            l_strSQL.Append(" LEFT OUTER JOIN COMRELANCE ON COMRELANCE.HSTID = HST_TRF.HSTID")
            ' The HST_TRF names are cast to CHAR(8) so they compare with the right-entity columns
            ' at the same length.
            l_strSQL.Append(" WHERE WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
            l_strSQL.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
            l_strSQL.Append(" AND WMRIGHTENTITY.VCNAME = CAST(HST_TRF.VCNAME AS CHAR(8))")
            l_strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
            l_strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
            l_strSQL.Append(" AND WMRIGHTENTITY.WMREID in ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            l_strSQL.Append(Replace(User_Name, "'", "''"))
            l_strSQL.Append("' ) ")
            ' Only transfers with MODETRF 0 are listed. ACCES must equal the validated
            ' p_strContratSens.
            l_strSQL.Append(" AND HST_TRF.MODETRF = 0 AND HST_TRF.ACCES =  ")
            l_strSQL.Append(m_SqlNumber(p_strContratSens))
            l_strSQL.Append(" AND LAST_JOB.HSTID = HST_TRF.HSTID ")
            If String.IsNullOrEmpty(p_strFieldId) Then
                l_strSQL.Append(" order by HST_TRF.DATETIME DESC")
            Else
                ' Finds the column whose field id equals the request. The column name put into SQL
                ' comes from the map's keys, never from the caller; if no id matches, there is no
                ' ORDER BY at all.
                l_objEnum = l_objField.GetEnumerator
                Do While l_objEnum.MoveNext
                    If String.Compare(l_objEnum.Value.ToString(), p_strFieldId) = 0 Then
                        l_strSQL.Append(" order by HST_TRF.")
                        l_strSQL.Append(l_objEnum.Key.ToString())
                        l_strSQL.Append(" ")
                        ' Any p_strOrderBy other than "desc" in any case sorts ascending. For
                        ' example, "3005" with "DESC" appends "order by HST_TRF.VFNAME DESC".
                        l_strSQL.Append(If(String.Compare(p_strOrderBy, "desc", True) = 0, "DESC", "ASC"))
                    End If
                Loop
            End If
            ' Because COMRELANCE is outer-joined, a transfer with several retry rows appears once
            ' for each of them.
            l_oCmd.CommandText = l_strSQL.ToString()
            l_oRecordset = l_oCmd.Execute
            l_strXml.Append("<lsthst>")
            ' Each col element carries the field id looked up from the map by the recordset's
            ' column name; the value goes in CDATA.
            Do While Not l_oRecordset.EOF
                l_strXml.Append("<row>")
                For l_lngI = 0 To l_oRecordset.Fields.Count - 1
                    ' A NULL DATETIME gives an empty CDATA. Otherwise the value is turned into
                    ' text, parsed back into a date, and reformatted.
                    If String.Compare(l_oRecordset.Fields(l_lngI).Name, "DATETIME") = 0 Then
                        If l_oRecordset.Fields(l_lngI).Value Is DBNull.Value Then
                            l_strXml.Append("<col i=""")
                            l_strXml.Append(l_objField(l_oRecordset.Fields(l_lngI).Name))
                            l_strXml.Append("""><![CDATA[]]></col>")
                        Else
                            ' Locale id 1033 gets "MM/dd/yyyy HH:mm:ss"; every other locale gets
                            ' "dd/MM/yyyy HH:mm:ss".
                            If GetThreadLocale() = 1033 Then
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_objField(l_oRecordset.Fields(l_lngI).Name))
                                l_strXml.Append("""><![CDATA[")
                                l_strXml.Append(Date.Parse(l_oRecordset.Fields(l_lngI).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                l_strXml.Append("]]></col>")
                            Else
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_objField(l_oRecordset.Fields(l_lngI).Name))
                                l_strXml.Append("""><![CDATA[")
                                l_strXml.Append(Date.Parse(l_oRecordset.Fields(l_lngI).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                l_strXml.Append("]]></col>")
                            End If
                        End If
                    ElseIf String.Compare(l_oRecordset.Fields(l_lngI).Name, "ASKDATE") = 0 Then
                        ' ASKDATE gives a bare relance element instead of a col, whatever its
                        ' value.
                        l_strXml.Append("<relance/>")
                    Else
                        l_strXml.Append("<col i=""")
                        l_strXml.Append(l_objField(l_oRecordset.Fields(l_lngI).Name))
                        l_strXml.Append("""><![CDATA[")
                        ' A DBNull value turns into empty text here.
                        l_strXml.Append(l_oRecordset.Fields(l_lngI).Value.ToString())
                        l_strXml.Append("]]></col>")
                    End If
                Next
                l_strXml.Append("</row>")
                l_oRecordset.MoveNext()
            Loop
            ' The admin marker is placed after the rows, still inside lsthst.
            If Administrating_Privilege Then
                l_strXml.Append("<admin/>")
            End If
            l_strXml.Append("</lsthst>")
            l_oRecordset.Close()
            l_oRecordset = Nothing
            l_oCmd = Nothing
            l_oConn.Close()
            l_oConn = Nothing
            ' The result is set only after the database objects are closed; on error the function
            ' either raises or returns the initial empty string.
            ImplLstSession = l_strXml.ToString()
        Catch l_excError As Exception
            ' As in the other methods, only the first error after the flag is cleared includes the
            ' stack trace. The coded message is raised through RaiseComException.
            FreeDbContext(l_oRecordset, l_oCmd, l_oConn, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[26000]" & l_excError.Message & "<!--" & l_excError.StackTrace & "-->")
            Else
                RaiseComException("[26000]" & l_excError.Message)
            End If
        Finally
            l_strSQL = Nothing
            l_strFrom = Nothing
            l_strXml = Nothing
            l_objEnum = Nothing
            l_objField = Nothing
        End Try
    End Function

End Class
