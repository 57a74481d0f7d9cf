' Queues report generation and deletes reports in the WMREPORT table for the current entity and
' user, and rewrites the criteria rows kept for a report. The two public methods share one flow:
' open an ADODB connection on Dsn_Fi, read the selection keys, let goAsyncMode resolve them, then
' run SQL inside a single transaction and commit. Selection works in two modes: "ALL" sends one
' statement over a decoded id list, and any other value sends statements in batches over the ids
' that goAsyncMode left in an array. Every numeric list or value placed into SQL text first goes
' through m_checkSqlNumbers, and text values have their single quotes doubled.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.Runtime.InteropServices.Marshal
Imports COMMONPAY
Imports System.Data.Common


Partial Public Class ImplWMRPT
    Inherits BASE

    ''' <summary>
    ''' Adds one JOBASYNC row per selected WMREPORT row, using INSERT ... SELECT so the database
    ''' builds each row's description and request text from that report's own columns. On any
    ''' failure the connection context is released and a COM error with code 28008 is raised.
    ''' </summary>
    Public Sub ImplRegisterRpt(ByRef p_oValues As REQUESTDATA)
        Dim l_listStrSQL As New StringBuilder("", 1024)
        Dim l_cmdHttpRequest As New StringBuilder("", 512)
        Dim l_strNbRef As String = ""
        Dim l_strNbRefRmv As String = ""
        Dim l_strIdAll As String = ""
        Dim l_strListId As String = ""
        Dim l_lrstProcess As New StringBuilder("", 2048)
        Dim l_arrListId As String() = Nothing
        ' The connection and command are created here so the Catch block can pass them to
        ' FreeDbContext even when Open fails partway.
        Dim l_db As Connection = New ConnectionClass()
        Dim l_cmdDBCmd As Command = New CommandClass()
        Dim l_lngPosEqual As Integer
        Dim l_lngIterator As Integer
        ' Stays 0 until BeginTrans succeeds, so the cleanup in the Catch block can tell whether a
        ' transaction was started.
        Dim l_lngTrans As Integer = 0

        Try

            ' A client-side cursor is set before Open because ADODB reads CursorLocation when the
            ' connection opens.
            InitCommand(l_cmdDBCmd, True)
            l_db.CursorLocation = CursorLocationEnum.adUseClient
            l_db.Open(Dsn_Fi, "", "")
            InitConnection(l_db)
            l_cmdDBCmd.ActiveConnection = l_db

            ' Each key is optional; a missing key leaves its variable as the empty string declared
            ' above.
            If p_oValues.Item("NB_REF") IsNot Nothing Then l_strNbRef = p_oValues.Item("NB_REF").ToString()
            If p_oValues.Item("NB_REF_RMV") IsNot Nothing Then l_strNbRefRmv = p_oValues.Item("NB_REF_RMV").ToString()
            If p_oValues.Item("NB_REF_ALL") IsNot Nothing Then l_strIdAll = p_oValues.Item("NB_REF_ALL").ToString()
            ' NB_REF_RQ arrives Base64 encoded and is decoded to plain text before it is used as
            ' an id list.
            If p_oValues.Item("NB_REF_RQ") IsNot Nothing Then l_strListId = MyBase.Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())

            ' When NB_REF_ALL is not "ALL", the loop further down indexes l_arrListId, so this
            ' call must have filled that array; in "ALL" mode the code later reads l_lrstProcess
            ' as the list of ids to leave out.
            goAsyncMode(l_strIdAll, l_strListId, l_strNbRefRmv, l_strNbRef, l_lrstProcess, l_arrListId, l_cmdDBCmd, "WMREPORT", "WMREPORT.RPTID", "", False)

            ' Everything after this point runs in one transaction, so either every INSERT batch is
            ' committed or none is.
            l_lngTrans = l_db.BeginTrans()

            ' Builds the SQL expression for the HTTPREQUEST column. It is spliced into the SELECT,
            ' so RPTID and RPTTYPE come from each WMREPORT row while the request values are fixed
            ' text literals.
            If Dsn_FiType = 2 Then

                ' This branch nests three two-argument concat calls: the leading text with RPTID,
                ' then the middle text, then RPTTYPE. The opening quote starts a SQL string
                ' literal that is closed inside the next Append.
                l_cmdHttpRequest.Append("concat(concat(concat(':/" & Function_Name & "FRS?cmd=GENRPT")
                l_cmdHttpRequest.Append("&RPTID=',WMREPORT.RPTID),'")
                ' TRANSPORT_PROTOCOL and SERVER_NAME are read without a null check, so both keys
                ' must be present or the call fails into the Catch block. SERVER_PORT and the
                ' user-name key may be missing, and then they are left empty.
                l_cmdHttpRequest.Append("&TRANSPORT_PROTOCOL=" & p_oValues.Item("TRANSPORT_PROTOCOL").ToString().Replace("'", "''"))
                l_cmdHttpRequest.Append("&SERVER_PORT=")
                If p_oValues.Item("SERVER_PORT") IsNot Nothing Then l_cmdHttpRequest.Append(p_oValues.Item("SERVER_PORT").ToString().Replace("'", "''"))
                l_cmdHttpRequest.Append("&" & User_Name & "=")
                If p_oValues.Item(User_Name) IsNot Nothing Then l_cmdHttpRequest.Append(p_oValues.Item(User_Name).ToString().Replace("'", "''"))
                l_cmdHttpRequest.Append("&SERVER_NAME=" & p_oValues.Item("SERVER_NAME").ToString().Replace("'", "''"))
                ' Closes the last literal and appends RPTTYPE. For RPTID 42 and RPTTYPE 1 the
                ' value ends "...&RPTID=42&TRANSPORT_PROTOCOL=...&RPTTYPE=1".
                l_cmdHttpRequest.Append("&RPTTYPE='),WMREPORT.RPTTYPE)")

            Else 'only SQLSERVER  

                ' This branch uses + string concatenation, and numeric columns must be CAST to
                ' VARCHAR before they can be joined to text.
                l_cmdHttpRequest.Append("':/" & Function_Name & "FRS?cmd=GENRPT")
                l_cmdHttpRequest.Append("&RPTID=' + CAST(WMREPORT.RPTID AS VARCHAR) + '")
                l_cmdHttpRequest.Append("&TRANSPORT_PROTOCOL=" & p_oValues.Item("TRANSPORT_PROTOCOL").ToString().Replace("'", "''"))
                l_cmdHttpRequest.Append("&SERVER_PORT=")
                If p_oValues.Item("SERVER_PORT") IsNot Nothing Then l_cmdHttpRequest.Append(p_oValues.Item("SERVER_PORT").ToString().Replace("'", "''"))
                l_cmdHttpRequest.Append("&" & User_Name & "=")
                If p_oValues.Item(User_Name) IsNot Nothing Then l_cmdHttpRequest.Append(p_oValues.Item(User_Name).ToString().Replace("'", "''"))
                l_cmdHttpRequest.Append("&SERVER_NAME=" & p_oValues.Item("SERVER_NAME").ToString().Replace("'", "''"))
                ' No closing quote is needed here because the expression ends with the CAST
                ' column.
                l_cmdHttpRequest.Append("&RPTTYPE=' + CAST(WMREPORT.RPTTYPE AS VARCHAR)")
            End If

            ' String.Compare is case-sensitive and culture-aware here, so only the exact value
            ' "ALL" chooses the single-statement mode.
            If String.Compare(l_strIdAll, "ALL") = 0 Then
                ' With an empty decoded list nothing is inserted, but the transaction is still
                ' committed.
                If Not String.IsNullOrEmpty(l_strListId) Then

                    ' The column order must match the SELECT list built below: description CASE,
                    ' four name literals, language, request expression, then STATUS, PROTOCOL,
                    ' PRIORITY and VISIBLE.
                    l_listStrSQL.Append("INSERT INTO JOBASYNC (DESCRIPTION,VPNAME,VUNAME,VXNAME,FNNAME,NUMLANG,HTTPREQUEST,STATUS,PROTOCOL,PRIORITY,VISIBLE) SELECT ")

                    If Dsn_FiType = 2 Then
                        ' The description is RPTASK followed by the label for the row's type and
                        ' then " - " and RPTNAME. Any RPTTYPE other than 0, 1 or 2 gets an empty
                        ' description.
                        l_listStrSQL.Append("CASE WHEN WMREPORT.RPTTYPE = 0 THEN concat('" & _
                                            p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                            p_oValues.Item("RPTTYPE0").ToString().Replace("'", "''") & _
                                            " - ',WMREPORT.RPTNAME) WHEN WMREPORT.RPTTYPE = 1 THEN concat('" & _
                                            p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                            p_oValues.Item("RPTTYPE1").ToString().Replace("'", "''") & _
                                            " - ',WMREPORT.RPTNAME) WHEN WMREPORT.RPTTYPE = 2 THEN concat('" & _
                                            p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                            p_oValues.Item("RPTTYPE2").ToString().Replace("'", "''") & _
                                            " - ',WMREPORT.RPTNAME) ELSE ''")
                    Else
                        l_listStrSQL.Append("CASE WHEN WMREPORT.RPTTYPE = 0 THEN '" & _
                                            p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                            p_oValues.Item("RPTTYPE0").ToString().Replace("'", "''") & _
                                            " - ' + WMREPORT.RPTNAME WHEN WMREPORT.RPTTYPE = 1 THEN '" & _
                                            p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                            p_oValues.Item("RPTTYPE1").ToString().Replace("'", "''") & _
                                            " - ' + WMREPORT.RPTNAME WHEN WMREPORT.RPTTYPE = 2 THEN '" & _
                                            p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                            p_oValues.Item("RPTTYPE2").ToString().Replace("'", "''") & _
                                            " - ' + WMREPORT.RPTNAME ELSE ''")
                    End If

                    ' END closes the CASE. The trailing "0,1,1,1" feed STATUS, PROTOCOL, PRIORITY
                    ' and VISIBLE in that order. CUShort throws OverflowException if the language
                    ' value is outside 0 to 65535.
                    l_listStrSQL.Append("END,'" & _
                                        Entity_Name & _
                                        "','" & User_Name & "','" & _
                                        Service_Name & "','" & _
                                        Function_Name & "'," & _
                                        CUShort(GetUsrLang(User_Name, l_cmdDBCmd)).ToString() & "," & _
                                        l_cmdHttpRequest.ToString() + ", 0,1,1,1")
                    ' Restricting on RPTVPNAME and RPTVUNAME means only reports owned by the
                    ' current entity and user are queued, whatever ids the request lists.
                    l_listStrSQL.Append(" FROM WMREPORT ")
                    l_listStrSQL.Append(" WHERE WMREPORT.RPTID in (")
                    ' Throws ArgumentException unless the text is a comma-separated list of
                    ' integers, which sends control to the Catch block.
                    l_listStrSQL.Append(m_checkSqlNumbers(l_strListId))
                    l_listStrSQL.Append(") AND WMREPORT.RPTVPNAME = '" & Entity_Name)
                    l_listStrSQL.Append("' AND WMREPORT.RPTVUNAME = '" & User_Name)
                    l_listStrSQL.Append("'")
                    ' In VB a nonzero Integer converts to True, so this adds the exclusion clause
                    ' only when goAsyncMode left ids in the builder.
                    If l_lrstProcess.Length Then
                        l_listStrSQL.Append(" and WMREPORT.RPTID not in (")
                        l_listStrSQL.Append(l_lrstProcess.ToString())
                        l_listStrSQL.Append(")")
                    End If
                    l_cmdDBCmd.CommandText = l_listStrSQL.ToString()
                    l_cmdDBCmd.Execute()
                End If
            Else
                ' Starts at index 1, so element 0 of the array is never read as an id.
                For l_lngIterator = 1 To l_arrListId.GetLength(0) - 1
                    ' Each entry is read as "key=value" and only the text after the first '=' is
                    ' kept. For "x=42" IndexOf gives 1 and Substring(2, 2) yields "42". With no
                    ' '=' IndexOf gives -1 and the whole entry is used.
                    l_lngPosEqual = l_arrListId(l_lngIterator).IndexOf("="c)
                    If l_lrstProcess.Length = 0 Then
                        ' Only the first id in a batch is appended without a leading comma.
                        l_lrstProcess.Append(l_arrListId(l_lngIterator).Substring(l_lngPosEqual + 1, l_arrListId(l_lngIterator).Length - 1 - l_lngPosEqual))
                    Else
                        l_lrstProcess.Append("," & l_arrListId(l_lngIterator).Substring(l_lngPosEqual + 1, l_arrListId(l_lngIterator).Length - 1 - l_lngPosEqual))
                    End If
                    ' A batch is sent when the id list passes 2500 characters or the last array
                    ' element has been added. Or evaluates both sides, and the last element always
                    ' triggers the final batch.
                    If l_lrstProcess.Length > 2500 Or l_lngIterator = l_arrListId.GetLength(0) - 1 Then

                        ' Builds the same INSERT ... SELECT as in the "ALL" mode, with the current
                        ' batch as the IN list.
                        l_listStrSQL.Append("INSERT INTO JOBASYNC (DESCRIPTION,VPNAME,VUNAME,VXNAME,FNNAME,NUMLANG,HTTPREQUEST,STATUS,PROTOCOL,PRIORITY,VISIBLE) SELECT ")

                        If Dsn_FiType = 2 Then
                            l_listStrSQL.Append("CASE WHEN WMREPORT.RPTTYPE = 0 THEN concat('" & _
                                                p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                                p_oValues.Item("RPTTYPE0").ToString().Replace("'", "''") & _
                                                " - ',WMREPORT.RPTNAME) WHEN WMREPORT.RPTTYPE = 1 THEN concat('" & _
                                                p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                                p_oValues.Item("RPTTYPE1").ToString().Replace("'", "''") & _
                                                " - ',WMREPORT.RPTNAME) WHEN WMREPORT.RPTTYPE = 2 THEN concat('" & _
                                                p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                                p_oValues.Item("RPTTYPE2").ToString().Replace("'", "''") & _
                                                " - ',WMREPORT.RPTNAME) ELSE ''")
                        Else
                            l_listStrSQL.Append("CASE WHEN WMREPORT.RPTTYPE = 0 THEN '" & _
                                                p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                                p_oValues.Item("RPTTYPE0").ToString().Replace("'", "''") & _
                                                " - ' + WMREPORT.RPTNAME WHEN WMREPORT.RPTTYPE = 1 THEN '" & _
                                                p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                                p_oValues.Item("RPTTYPE1").ToString().Replace("'", "''") & _
                                                " - ' + WMREPORT.RPTNAME WHEN WMREPORT.RPTTYPE = 2 THEN '" & _
                                                p_oValues.Item("RPTASK").ToString().Replace("'", "''") & _
                                                p_oValues.Item("RPTTYPE2").ToString().Replace("'", "''") & _
                                                " - ' + WMREPORT.RPTNAME ELSE ''")
                        End If

                        l_listStrSQL.Append("END,'" & _
                                            Entity_Name & _
                                            "','" & User_Name & "','" & _
                                            Service_Name & "','" & _
                                            Function_Name & "'," & _
                                            CUShort(GetUsrLang(User_Name, l_cmdDBCmd)).ToString() & "," & _
                                            l_cmdHttpRequest.ToString() + ", 0,1,1,1")
                        l_listStrSQL.Append(" FROM WMREPORT ")
                        l_listStrSQL.Append(" WHERE WMREPORT.RPTID in (")
                        l_listStrSQL.Append(m_checkSqlNumbers(l_lrstProcess.ToString()))
                        l_listStrSQL.Append(") AND WMREPORT.RPTVPNAME = '" & Entity_Name)
                        l_listStrSQL.Append("' AND WMREPORT.RPTVUNAME = '" & User_Name)
                        l_listStrSQL.Append("'")
                        ' The SQL builder is cleared right after its text is copied to the
                        ' command, so the next batch starts from an empty statement.
                        l_cmdDBCmd.CommandText = l_listStrSQL.ToString()
                        l_listStrSQL.Remove(0, l_listStrSQL.Length)
                        l_cmdDBCmd.Execute()
                        ' Clearing the id builder after a successful Execute starts the next batch
                        ' from an empty list.
                        l_lrstProcess.Remove(0, l_lrstProcess.Length)
                    End If
                Next l_lngIterator
            End If

            ' Reached only when every statement has succeeded; any exception skips the commit and
            ' goes to the Catch block.
            l_db.CommitTrans()

            l_cmdDBCmd = Nothing
            l_db.Close()
            l_db = Nothing

            Exit Sub

        Catch es As Exception

            Dim l_rst As Recordset = Nothing

            ' An empty recordset variable is passed because FreeDbContext takes one, and this
            ' method opens none.
            FreeDbContext(l_rst, l_cmdDBCmd, l_db, l_lngTrans)

            ' WriteStackTrace is shared state: only the first error raised while it is False
            ' carries the stack trace, wrapped in an HTML comment, and it is set to True on the
            ' way, so later errors carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28008]" & es.Message & "<!--" & es.StackTrace & "-->")
            Else
                RaiseComException("[28008]" & es.Message)
            End If

        Finally
            ' Clears the locals on both success and failure. The array is emptied before it is
            ' dropped.
            l_strNbRef = Nothing
            l_strNbRefRmv = Nothing
            l_strIdAll = Nothing
            l_strListId = Nothing
            If l_arrListId IsNot Nothing Then
                Array.Clear(l_arrListId, 0, l_arrListId.Length)
                l_arrListId = Nothing
            End If
            l_listStrSQL = Nothing
            l_lrstProcess = Nothing
            l_cmdHttpRequest = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Deletes selected WMREPORT rows of the current entity and user, using the same two selection
    ''' modes and batching as ImplRegisterRpt. The result starts as True and is set to False only
    ''' after the commit and close succeed; failures raise a COM error with code 28007.
    ''' </summary>
    Public Function ImplDelRpt(ByRef p_oValues As REQUESTDATA) As Boolean
        Dim l_listStrSQL As New StringBuilder("", 1024)
        Dim l_strNbRef As String = ""
        Dim l_strNbRefRmv As String = ""
        Dim l_strIdAll As String = ""
        Dim l_strListId As String = ""
        Dim l_lrstProcess As New StringBuilder("", 2048)
        Dim l_arrListId As String() = Nothing
        Dim l_db As Connection = New ConnectionClass()
        Dim l_cmdDBCmd As Command = New CommandClass()
        Dim l_lngPosEqual As Integer
        Dim l_lngIterator As Integer
        Dim l_lngTrans As Integer = 0

        ' Set before the Try block so that every exit path that skips the success assignment
        ' leaves True.
        ImplDelRpt = True

        Try

            InitCommand(l_cmdDBCmd, True)
            l_db.CursorLocation = CursorLocationEnum.adUseClient
            l_db.Open(Dsn_Fi, "", "")
            InitConnection(l_db)
            l_cmdDBCmd.ActiveConnection = l_db

            If p_oValues.Item("NB_REF") IsNot Nothing Then l_strNbRef = p_oValues.Item("NB_REF").ToString()
            If p_oValues.Item("NB_REF_RMV") IsNot Nothing Then l_strNbRefRmv = p_oValues.Item("NB_REF_RMV").ToString()
            If p_oValues.Item("NB_REF_ALL") IsNot Nothing Then l_strIdAll = p_oValues.Item("NB_REF_ALL").ToString()
            If p_oValues.Item("NB_REF_RQ") IsNot Nothing Then l_strListId = MyBase.Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())

            goAsyncMode(l_strIdAll, l_strListId, l_strNbRefRmv, l_strNbRef, l_lrstProcess, l_arrListId, l_cmdDBCmd, "WMREPORT", "WMREPORT.RPTID", "", False)

            l_lngTrans = l_db.BeginTrans()

            ' Exact, case-sensitive match on "ALL", as in ImplRegisterRpt.
            If String.Compare(l_strIdAll, "ALL") = 0 Then

                If Not String.IsNullOrEmpty(l_strListId) Then
                    ' A single DELETE covers the whole decoded list, limited to rows owned by the
                    ' current entity and user.
                    l_listStrSQL.Append("DELETE FROM WMREPORT ")
                    l_listStrSQL.Append(" WHERE WMREPORT.RPTID in (")
                    l_listStrSQL.Append(m_checkSqlNumbers(l_strListId))
                    l_listStrSQL.Append(") AND WMREPORT.RPTVPNAME = '" & Entity_Name)
                    l_listStrSQL.Append("' AND WMREPORT.RPTVUNAME = '" & User_Name)
                    l_listStrSQL.Append("'")
                    ' Ids that goAsyncMode left in the builder are kept out of the delete.
                    If l_lrstProcess.Length Then
                        l_listStrSQL.Append(" and WMREPORT.RPTID not in (")
                        l_listStrSQL.Append(l_lrstProcess.ToString())
                        l_listStrSQL.Append(")")
                    End If
                    l_cmdDBCmd.CommandText = l_listStrSQL.ToString()
                    l_cmdDBCmd.Execute()
                End If
            Else
                ' Index 0 is skipped here too; each later entry adds the text after its first '='
                ' to the current batch.
                For l_lngIterator = 1 To l_arrListId.GetLength(0) - 1
                    l_lngPosEqual = l_arrListId(l_lngIterator).IndexOf("="c)
                    If l_lrstProcess.Length = 0 Then
                        l_lrstProcess.Append(l_arrListId(l_lngIterator).Substring(l_lngPosEqual + 1, l_arrListId(l_lngIterator).Length - 1 - l_lngPosEqual))
                    Else
                        l_lrstProcess.Append("," & l_arrListId(l_lngIterator).Substring(l_lngPosEqual + 1, l_arrListId(l_lngIterator).Length - 1 - l_lngPosEqual))
                    End If
                    ' Same flush rule as the insert loop: more than 2500 characters, or the last
                    ' element reached.
                    If l_lrstProcess.Length > 2500 Or l_lngIterator = l_arrListId.GetLength(0) - 1 Then
                        l_listStrSQL.Append("DELETE FROM WMREPORT ")
                        l_listStrSQL.Append(" WHERE WMREPORT.RPTID in (")
                        l_listStrSQL.Append(m_checkSqlNumbers(l_lrstProcess.ToString()))
                        l_listStrSQL.Append(") AND WMREPORT.RPTVPNAME = '" & Entity_Name)
                        l_listStrSQL.Append("' AND WMREPORT.RPTVUNAME = '" & User_Name)
                        l_listStrSQL.Append("'")
                        l_cmdDBCmd.CommandText = l_listStrSQL.ToString()
                        ' The statement text is cleared before Execute, so the next batch is built
                        ' from an empty builder.
                        l_listStrSQL.Remove(0, l_listStrSQL.Length)
                        l_cmdDBCmd.Execute()
                        l_lrstProcess.Remove(0, l_lrstProcess.Length)
                    End If
                Next l_lngIterator
            End If

            l_db.CommitTrans()

            l_cmdDBCmd = Nothing
            l_db.Close()
            l_db = Nothing

            ' Reached only after the commit and close, so False here marks a completed deletion.
            ImplDelRpt = False

            Exit Function
        Catch es As Exception
            Dim l_rst As Recordset = Nothing

            ' Releases the command, connection and any open transaction level recorded in
            ' l_lngTrans.
            FreeDbContext(l_rst, l_cmdDBCmd, l_db, l_lngTrans)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28007]" & es.Message & "<!--" & es.StackTrace & "-->")
            Else
                RaiseComException("[28007]" & es.Message)
            End If
        Finally
            l_listStrSQL = Nothing
            l_lrstProcess = Nothing
            l_strNbRef = Nothing
            l_strNbRefRmv = Nothing
            l_strIdAll = Nothing
            l_strListId = Nothing
            If l_arrListId IsNot Nothing Then
                Array.Clear(l_arrListId, 0, l_arrListId.Length)
                l_arrListId = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Replaces the criteria stored for one report. It deletes every WMREPORTDATA row for the id,
    ''' then inserts one row for each present, non-empty field. It uses the caller's command, so it
    ''' runs inside whatever connection and transaction the caller has opened, and it does no
    ''' cleanup of its own on error.
    ''' </summary>
    Private Sub m_insertCritRptAct(ByRef p_objValues As REQUESTDATA, ByRef p_oCmd As Command, ByVal p_lngIdRpt As Long)

        Dim l_strSql As New StringBuilder("", 1024)

        Try


            ' Deleting first makes this a full replacement: a field missing from the request
            ' leaves no row behind. p_lngIdRpt is a Long, so appending it adds digits only.
            l_strSql.Append("DELETE FROM WMREPORTDATA WHERE RPTID = ")
            l_strSql.Append(p_lngIdRpt)
            p_oCmd.CommandText = l_strSql.ToString()
            p_oCmd.Execute()
            l_strSql.Remove(0, l_strSql.Length)

            ' Each field needs both checks: the key must exist and its text must be non-empty,
            ' otherwise no row is written.
            If p_objValues.Item("listselected") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("listselected").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('listselected',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",'")
                    ' Text criteria are stored in TVARCHAR with single quotes doubled so they stay
                    ' inside the SQL literal.
                    l_strSql.Append(p_objValues.Item("listselected").ToString().Replace("'", "''"))
                    l_strSql.Append("')")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            If p_objValues.Item("RPTSTATUS") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTSTATUS").ToString()) Then
                    ' Numeric criteria are stored in TSHORT and written without quotes.
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTSTATUS',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",")
                    ' Non-numeric input throws here before any SQL is run for this field, but rows
                    ' inserted earlier in this call stay for the caller's transaction to keep or
                    ' undo.
                    l_strSql.Append(m_checkSqlNumbers(p_objValues.Item("RPTSTATUS").ToString()))
                    l_strSql.Append(")")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            If p_objValues.Item("RPTGRPBY1") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY1").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY1',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",")
                    l_strSql.Append(m_checkSqlNumbers(p_objValues.Item("RPTGRPBY1").ToString()))
                    l_strSql.Append(")")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            If p_objValues.Item("RPTDATAFILTER1") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTDATAFILTER1").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('RPTDATAFILTER1',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",'")
                    l_strSql.Append(p_objValues.Item("RPTDATAFILTER1").ToString().Replace("'", "''"))
                    l_strSql.Append("')")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            If p_objValues.Item("RPTGRPBY1ORDER") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY1ORDER").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY1ORDER',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",")
                    l_strSql.Append(m_checkSqlNumbers(p_objValues.Item("RPTGRPBY1ORDER").ToString()))
                    l_strSql.Append(")")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            If p_objValues.Item("RPTGRPBY2") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY2").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY2',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",")
                    l_strSql.Append(m_checkSqlNumbers(p_objValues.Item("RPTGRPBY2").ToString()))
                    l_strSql.Append(")")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            If p_objValues.Item("RPTDATAFILTER2") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTDATAFILTER2").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('RPTDATAFILTER2',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",'")
                    l_strSql.Append(p_objValues.Item("RPTDATAFILTER2").ToString().Replace("'", "''"))
                    l_strSql.Append("')")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            If p_objValues.Item("RPTGRPBY2ORDER") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY2ORDER").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY2ORDER',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",")
                    l_strSql.Append(m_checkSqlNumbers(p_objValues.Item("RPTGRPBY2ORDER").ToString()))
                    l_strSql.Append(")")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            ' RPTFMTTYPE is the last field written; fields are inserted in a fixed order, one
            ' Execute each.
            If p_objValues.Item("RPTFMTTYPE") IsNot Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTFMTTYPE").ToString()) Then
                    l_strSql.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTFMTTYPE',")
                    l_strSql.Append(p_lngIdRpt)
                    l_strSql.Append(",")
                    l_strSql.Append(m_checkSqlNumbers(p_objValues.Item("RPTFMTTYPE").ToString()))
                    l_strSql.Append(")")
                    p_oCmd.CommandText = l_strSql.ToString()
                    p_oCmd.Execute()
                    l_strSql.Remove(0, l_strSql.Length)
                End If
            End If

            ' Exit Sub on success means the Catch block runs only when a statement or check threw.
            Exit Sub
        Catch es As Exception

            ' Uses the same WriteStackTrace rule as the public methods, with error code 28004.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28004]" & es.Message & "<!--" & es.StackTrace & "-->")
            Else
                RaiseComException("[28004]" & es.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Sub

    ' Accepts only a number or a comma separated list of numbers before it is put into SQL text
    Private Function m_checkSqlNumbers(ByVal p_strValue As String) As String
        ' Null or empty text passes unchanged. Otherwise the whole string must be integers with
        ' optional minus signs, separated by commas, with optional spaces: " 12, -3,4 " passes,
        ' while "1;2" or "5 OR 1=1" throws ArgumentException.
        If Not String.IsNullOrEmpty(p_strValue) AndAlso Not Regex.IsMatch(p_strValue, "^\s*-?\d+(\s*,\s*-?\d+)*\s*$") Then
            Throw New ArgumentException("Invalid numeric value")
        End If
        ' The value is returned as given, spaces included, once it has passed the check.
        Return p_strValue
    End Function

End Class
