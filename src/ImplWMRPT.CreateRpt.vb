' Saves a new report definition, reads a saved report back as XML, and builds lookup queries
' limited to the current user. ImplCreateRpt runs everything on one connection inside one
' transaction. It inserts the WMREPORT row, finds the new RPTID again by the timestamp and random
' number it wrote, and passes that id and the same command to a criteria inserter chosen by report
' type. It then stores an optional logo and commits. m_ViewModRptTemplate works on a command the
' caller already set up and appends the report row and its typed data rows to an XML builder.
' m_GetSql only fills a list query and a count query for a field code and runs neither; both
' reader and writer use the same GetThreadLocale test, so day and month order match in both
' directions.
Imports System.Text
Imports ADODB

Partial Public Class ImplWMRPT
    Inherits BASE

    'Method For Creating a New Report
    Public Function ImplCreateRpt(ByRef p_objValues As REQUESTDATA) As Long

        Dim l_dbConnect As ADODB.Connection = New ADODB.ConnectionClass
        Dim l_dbCmd As ADODB.Command = New ADODB.CommandClass
        ' One builder holds every statement in turn; it is emptied with Remove after each use so
        ' no text carries into the next statement.
        Dim l_strSQL As StringBuilder = New StringBuilder("", 4096)
        Dim m_objRand As New Random
        Dim m_strDateInsert As String
        Dim m_strRdValue As String
        Dim m_lIdReport As Long
        Dim l_iRetCode As Integer = 0
        ' The return value stays 0 unless every step up to the commit finishes; only then is the
        ' new report id assigned.
        ImplCreateRpt = 0

        Try

            ' Open connection with database
            InitCommand(l_dbCmd, True)
            l_dbConnect.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_dbConnect.Open(Dsn_Fi)
            ' Initialisation de l'objet ADODB.Connection
            InitConnection(l_dbConnect)
            ' BeginTrans's return value is kept for FreeDbContext in the error path; it is still 0
            ' if the failure happens before the transaction starts.
            l_iRetCode = l_dbConnect.BeginTrans()
            ' Get command linked to opened connection
            l_dbCmd.ActiveConnection = l_dbConnect

            ' The backslash escapes make the output an ODBC timestamp literal, {ts '…'}, at
            ' whole-second precision. The same string is reused unchanged in the SELECT below, so
            ' both statements compare identical text.
            m_strDateInsert = Date.Now.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' This number goes into RPTRANDOM. Paired with the second-precision RPTRECDATE, it
            ' lets the SELECT below tell this row apart from another report saved in the same
            ' second.
            m_strRdValue = m_objRand.Next(m_objRand.GetHashCode()).ToString
            m_objRand = Nothing

            ' Values are appended in exactly this column order: owner user, owner entity, random,
            ' date, type, name, title, period flag, begin, end, period type, notification flag,
            ' two alert groups. A new column needs its value at the matching position.
            l_strSQL.Append("INSERT INTO WMREPORT (RPTVUNAME, RPTVPNAME, RPTRANDOM, RPTRECDATE, RPTTYPE, RPTNAME, RPTTITLE, RPTPERIODCHK, RPTDATEBEGIN, RPTDATEEND, RPTPERIODTYPE, RPTNOTIFCHK, RPTALERT1, RPTALERT2) VALUES ('")
            l_strSQL.Append(User_Name)
            l_strSQL.Append("','")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("',")
            l_strSQL.Append(m_strRdValue)
            l_strSQL.Append(",")
            l_strSQL.Append(m_strDateInsert)
            l_strSQL.Append(",")
            ' The CLng round trip lets only numeric RPTTYPE text into the SQL; any other text
            ' throws and ends up in the catch with code 28003.
            l_strSQL.Append(CLng(p_objValues.Item("RPTTYPE").ToString).ToString)
            l_strSQL.Append(",'")
            ' Single quotes are doubled, so it's becomes it''s inside the literal.
            l_strSQL.Append(p_objValues.Item("RPTNAME").ToString.Replace("'", "''"))
            ' Both branches close the RPTNAME literal; an absent RPTTITLE puts null in the title
            ' column.
            If Not p_objValues.Item("RPTTITLE") Is Nothing Then
                l_strSQL.Append("','")
                l_strSQL.Append(p_objValues.Item("RPTTITLE").ToString.Replace("'", "''"))
                l_strSQL.Append("',")
            Else
                l_strSQL.Append("',null,")
            End If

            ' A missing RPTPERIODCHK, or any value other than P1 or P2, goes to RaiseComException
            ' with ERROR_UNKNOWN_PERIOD.
            If Not p_objValues.Item("RPTPERIODCHK") Is Nothing Then
                If String.Compare(p_objValues.Item("RPTPERIODCHK").ToString, "P1") = 0 Then  'Période Custom
                    Dim ldatesFromView(), ldatetoView() As String

                    ' P1 writes 0 as the period flag, then a begin and an end timestamp, then null
                    ' for the period type.
                    l_strSQL.Append("0,")

                    ' The text is split on '/' and three parts are expected; part 2 is always used
                    ' as the year.
                    ldatesFromView = p_objValues.Item("perioddatestart").ToString.Split("/"c)
                    ' Each part must contain only digits (an empty part also passes this test);
                    ' otherwise the ArgumentException is caught below.
                    If Not ldatesFromView.All(Function(s) s.All(Function(ch) Char.IsDigit(ch))) Then
                        Throw New ArgumentException(ERROR_UNKNOWN_PERIOD)
                    End If

                    l_strSQL.Append("{ts '")
                    l_strSQL.Append(ldatesFromView(2))
                    l_strSQL.Append("-")
                    ' When GetThreadLocale returns 1033, part 0 is taken as the month and part 1
                    ' as the day; otherwise the order is reversed. A single-digit part gets a
                    ' leading zero, so 5/9/Y becomes Y-05-09 in this branch and Y-09-05 in the
                    ' other.
                    If GetThreadLocale() = 1033 Then
                        If ldatesFromView(0).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatesFromView(0))
                        l_strSQL.Append("-")
                        If ldatesFromView(1).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatesFromView(1))
                    Else
                        If ldatesFromView(1).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatesFromView(1))
                        l_strSQL.Append("-")
                        If ldatesFromView(0).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatesFromView(0))
                    End If
                    ' The time is always set to midnight, so only the day is stored.
                    l_strSQL.Append(" 00:00:00'}")
                    l_strSQL.Append(",")

                    Array.Clear(ldatesFromView, 0, ldatesFromView.Length)
                    ldatesFromView = Nothing


                    ' The end date follows the same parsing, checking and padding rules as the
                    ' start date.
                    ldatetoView = p_objValues.Item("perioddateend").ToString.Split("/"c)
                    If Not ldatetoView.All(Function(s) s.All(Function(ch) Char.IsDigit(ch))) Then
                        Throw New ArgumentException(ERROR_UNKNOWN_PERIOD)
                    End If

                    l_strSQL.Append("{ts '")
                    l_strSQL.Append(ldatetoView(2))
                    l_strSQL.Append("-")
                    If GetThreadLocale() = 1033 Then
                        If ldatetoView(0).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatetoView(0))
                        l_strSQL.Append("-")
                        If ldatetoView(1).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatetoView(1))
                    Else
                        If ldatetoView(1).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatetoView(1))
                        l_strSQL.Append("-")
                        If ldatetoView(0).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(ldatetoView(0))
                    End If
                    l_strSQL.Append(" 00:00:00'}")

                    ' null fills RPTPERIODTYPE for a custom period; the trailing comma leads into
                    ' the notification values.
                    l_strSQL.Append(",null,")

                    Array.Clear(ldatetoView, 0, ldatetoView.Length)
                    ldatetoView = Nothing

                ElseIf String.Compare(p_objValues.Item("RPTPERIODCHK").ToString, "P2") = 0 Then  'Période List
                    ' P2 stores flag 1, no begin or end dates, and the period type forced to a
                    ' number through CLng.
                    l_strSQL.Append("1,null,null,")
                    l_strSQL.Append(CLng(p_objValues.Item("RPTPERIODTYPE").ToString).ToString)
                    l_strSQL.Append(",")
                Else
                    RaiseComException(ERROR_UNKNOWN_PERIOD)
                End If
            Else
                RaiseComException(ERROR_UNKNOWN_PERIOD)
            End If

            ' Without RPTNOTIF, the notification flag is 0 and both alert columns are null. With
            ' it, the flag is 1 and each group is quoted. A missing group becomes an empty string,
            ' so a missing GRP1 and a GRP2 of a'b give 1,'','a''b'.
            If p_objValues.Item("RPTNOTIF") Is Nothing Then
                l_strSQL.Append("0,null,null")
            Else
                l_strSQL.Append("1,'")
                If p_objValues.Item("GRP1") Is Nothing Then
                    l_strSQL.Append("','")
                Else
                    l_strSQL.Append(p_objValues.Item("GRP1").ToString.Replace("'", "''"))
                    l_strSQL.Append("','")
                End If
                If p_objValues.Item("GRP2") Is Nothing Then
                    l_strSQL.Append("'")
                Else
                    l_strSQL.Append(p_objValues.Item("GRP2").ToString.Replace("'", "''"))
                    l_strSQL.Append("'")
                End If
            End If
            ' This parenthesis closes the VALUES list that was opened in the first Append.
            l_strSQL.Append(")")

            l_dbCmd.CommandText = l_strSQL.ToString
            ' The insert runs inside the open transaction, so a later failure in this method
            ' leaves it uncommitted.
            l_dbCmd.Execute()

            l_strSQL.Remove(0, l_strSQL.Length)
            ' The new RPTID is read back by matching the exact timestamp and random value written
            ' by the insert.
            l_strSQL.Append("SELECT RPTID FROM WMREPORT WHERE RPTRECDATE = ")
            l_strSQL.Append(m_strDateInsert)
            l_strSQL.Append(" AND RPTRANDOM = ")
            l_strSQL.Append(m_strRdValue)
            l_dbCmd.CommandText = l_strSQL.ToString
            ' Fields(0) reads RPTID from the first returned row.
            m_lIdReport = CLng(l_dbCmd.Execute().Fields(0).Value)

            l_strSQL.Remove(0, l_strSQL.Length)
            ' RPTTYPE is compared as text: "0", "1" and "2" each choose one criteria inserter, and
            ' any other value writes no criteria rows. Each helper gets the same command, so its
            ' writes share this connection and transaction.
            If String.Compare(p_objValues.Item("RPTTYPE").ToString, "0") = 0 Then
                m_insertCritRptAct(p_objValues, l_dbCmd, m_lIdReport)
            ElseIf String.Compare(p_objValues.Item("RPTTYPE").ToString, "1") = 0 Then
                m_insertCritEtatStat(p_objValues, l_dbCmd, m_lIdReport)
            ElseIf String.Compare(p_objValues.Item("RPTTYPE").ToString, "2") = 0 Then
                m_insertCritRptPay(p_objValues, l_dbCmd, m_lIdReport)
            End If

            ' A SUPLOGO of DEL skips the logo update, so nothing is written to RPTLOGO. The update
            ' also needs RPTLOGO to be present.
            If p_objValues.Item("SUPLOGO") Is Nothing OrElse String.Compare(p_objValues.Item("SUPLOGO").ToString, "DEL") <> 0 Then
                If Not p_objValues.Item("RPTLOGO") Is Nothing Then
                    ' The update is also limited to the current user and entity, as well as to the
                    ' new id.
                    l_strSQL.Append("UPDATE WMREPORT SET RPTLOGO = ? WHERE RPTID = ")
                    l_strSQL.Append(m_lIdReport)
                    l_strSQL.Append(" AND RPTVUNAME = '")
                    l_strSQL.Append(User_Name)
                    l_strSQL.Append("'")
                    l_strSQL.Append(" AND RPTVPNAME = '")
                    l_strSQL.Append(Entity_Name)
                    l_strSQL.Append("'")
                    l_dbCmd.CommandText = l_strSQL.ToString

                    ' The logo text goes in through the ? parameter rather than being
                    ' concatenated. '*' is replaced by '+' before it is stored, and the size of
                    ' Integer.MaxValue allows long text.
                    l_dbCmd.Parameters.Append(l_dbCmd.CreateParameter("RPTLOGO", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, Integer.MaxValue, p_objValues.Item("RPTLOGO").ToString.Replace("*", "+")))
                    l_dbCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    l_strSQL.Remove(0, l_strSQL.Length)
                    ' The parameter is removed once the statement has run, so the command has no
                    ' parameters left.
                    l_dbCmd.Parameters.Delete("RPTLOGO")
                End If
            End If

            ' The commit comes only after the insert, the id lookup, the criteria and the logo
            ' have all succeeded.
            l_dbConnect.CommitTrans()
            l_dbCmd = Nothing
            l_dbConnect.Close()
            l_dbConnect = Nothing

            ImplCreateRpt = m_lIdReport

        Catch e As Exception
            ' No recordset is held open in this method, so an empty reference is passed on.
            Dim l_rs As ADODB.Recordset = Nothing
            ' Rollback pour annuler transaction
            FreeDbContext(l_rs, l_dbCmd, l_dbConnect, l_iRetCode)
            ' WriteStackTrace is shared state. The first error to reach here adds the stack trace
            ' inside <!-- --> and sets the flag, and later errors report only code 28003 and the
            ' message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28003]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[28003]" & e.Message)
            End If
        Finally
            l_strSQL = Nothing
            m_objRand = Nothing
            m_strDateInsert = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Appends one report as XML: first the WMREPORT row through DbDataBinding, then one element
    ''' for each non-empty typed value in its WMREPORTDATA rows. The command comes from the caller
    ''' and stays open.
    ''' </summary>
    Private Sub m_ViewModRptTemplate(ByRef p_oCmd As ADODB.Command, ByRef p_strXml As StringBuilder, ByVal p_strIdRpt As String)

        Dim l_strSQL As StringBuilder = New StringBuilder("", 1024)
        Dim l_rs As ADODB.Recordset = Nothing

        Try

            ' CLng makes sure the id is numeric before it is concatenated; non-numeric text throws
            ' into the catch with code 28002.
            p_strIdRpt = CLng(p_strIdRpt).ToString()

            ' Because of the inner join to WMREPORTDATA, a report with no data rows matches
            ' nothing here. The user and entity conditions limit results to the owner.
            l_strSQL.Append("SELECT WMREPORT.* FROM WMREPORT,WMREPORTDATA WHERE WMREPORT.RPTID = WMREPORTDATA.RPTID AND WMREPORT.RPTID =")
            l_strSQL.Append(p_strIdRpt)
            l_strSQL.Append(" AND WMREPORT.RPTVUNAME = '")
            l_strSQL.Append(User_Name)
            l_strSQL.Append("'")
            l_strSQL.Append(" AND WMREPORT.RPTVPNAME = '")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("'")

            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)

            l_rs = p_oCmd.Execute()

            ' At EOF nothing is bound, so no report row is appended for an unknown or foreign id.
            If Not l_rs.EOF Then
                MyBase.DbDataBinding(p_strXml, l_rs, False, False)
            End If

            l_rs.Close()
            l_rs = Nothing

            ' The second query returns the data rows, with the same join and owner filter as the
            ' first.
            l_strSQL.Append("SELECT WMREPORTDATA.* FROM WMREPORT,WMREPORTDATA WHERE WMREPORT.RPTID = WMREPORTDATA.RPTID AND WMREPORT.RPTID =")
            l_strSQL.Append(p_strIdRpt)
            l_strSQL.Append(" AND WMREPORT.RPTVUNAME = '")
            l_strSQL.Append(User_Name)
            l_strSQL.Append("'")
            l_strSQL.Append(" AND WMREPORT.RPTVPNAME = '")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("'")

            p_oCmd.CommandText = l_strSQL.ToString

            l_rs = p_oCmd.Execute()

            While Not l_rs.EOF
                ' A null column's Value.ToString gives an empty string, so null columns produce no
                ' element. A row can produce several elements, one per filled column; RPTDATANAME
                ' Status with TINTEGER 3 gives <status>3</status>.
                If Not String.IsNullOrEmpty(l_rs.Fields("TINTEGER").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                    p_strXml.Append(l_rs.Fields("TINTEGER").Value.ToString)
                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                End If
                If Not String.IsNullOrEmpty(l_rs.Fields("TSHORT").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                    p_strXml.Append(l_rs.Fields("TSHORT").Value.ToString)
                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                End If
                If Not String.IsNullOrEmpty(l_rs.Fields("TDATETIME").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                    ' The date text uses the same month/day order that ImplCreateRpt parses, so a
                    ' saved date displays in the form it was entered.
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(l_rs.Fields("TDATETIME").Value).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(l_rs.Fields("TDATETIME").Value).ToString("dd/MM/yyyy"))
                    End If

                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                End If
                If Not String.IsNullOrEmpty(l_rs.Fields("TVARCHAR").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    ' VARCHAR text is wrapped in CDATA so that < or & in the stored value does not
                    ' break the XML.
                    p_strXml.Append("><![CDATA[")
                    p_strXml.Append(l_rs.Fields("TVARCHAR").Value.ToString)
                    p_strXml.Append("]]></")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                End If
                If Not String.IsNullOrEmpty(l_rs.Fields("TFLOAT").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                    ' CDbl then ToString formats the float with the current culture's number
                    ' format.
                    p_strXml.Append(CDbl(l_rs.Fields("TFLOAT").Value).ToString)
                    p_strXml.Append("</")
                    p_strXml.Append(l_rs.Fields("RPTDATANAME").Value.ToString.ToLower)
                    p_strXml.Append(">")
                End If
                l_rs.MoveNext()
            End While

            l_rs.Close()
            l_rs = Nothing

        Catch e As Exception
            ' Only the recordset is released here; the command and connection belong to the caller
            ' and are passed as Nothing.
            FreeDbContext(l_rs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28002]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[28002]" & e.Message)
            End If
        Finally
            l_strSQL = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Appends to p_strSQL a list query and to p_strSQLCount a matching count for the field code,
    ''' all limited to entities linked to User_Name. An unknown code leaves both builders unchanged.
    ''' </summary>
    Private Sub m_GetSql(ByVal p_strField As String, ByRef p_strSQL As StringBuilder, ByRef p_strSQLCount As StringBuilder, ByVal p_strWhere As String, ByVal p_strOrderBy As String)

        ' Codes 10, 20, 30 and 40 all list distinct VPNAME values.
        If String.Compare(p_strField, "10") = 0 OrElse String.Compare(p_strField, "20") = 0 _
            OrElse String.Compare(p_strField, "30") = 0 OrElse String.Compare(p_strField, "40") = 0 Then
            ' A non-empty p_strWhere becomes a prefix filter, with quotes doubled: ab gives VPNAME
            ' like 'ab%' AND, which is placed right after WHERE.
            If Not String.IsNullOrEmpty(p_strWhere) Then
                p_strWhere = " VPNAME like '" & p_strWhere.Replace("'", "''") & "%' AND "
            End If
            ' An order value of "1" sorts descending, any other non-empty value sorts ascending,
            ' and an empty value adds no ORDER BY.
            If Not String.IsNullOrEmpty(p_strOrderBy) Then
                If p_strOrderBy = "1" Then
                    p_strOrderBy = " ORDER BY VPNAME DESC "
                Else
                    p_strOrderBy = " ORDER BY VPNAME ASC "
                End If
            End If
            p_strSQL.Append("select VPNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE ")
            p_strSQL.Append(p_strWhere)
            p_strSQL.Append(" WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY VPNAME")
            p_strSQL.Append(p_strOrderBy)
            ' This count query has no prefix filter, so it counts every grouped VPNAME for the
            ' user, not only those that match.
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (")
            p_strSQLCount.Append("select VPNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY VPNAME) T")

        ElseIf String.Compare(p_strField, "11") = 0 OrElse String.Compare(p_strField, "21") = 0 _
            OrElse String.Compare(p_strField, "31") = 0 OrElse String.Compare(p_strField, "41") = 0 Then
            If Not String.IsNullOrEmpty(p_strWhere) Then
                ' PROTOCOLE is compared as a number, so only digit-only text is used as an
                ' equality filter.
                If p_strWhere.All(Function(ch) Char.IsDigit(ch)) Then
                    p_strWhere = " PROTOCOLE = " & p_strWhere & " AND "
                Else
                    ' Non-numeric text becomes a condition that is never true, so the list comes
                    ' back empty instead of raising an error.
                    p_strWhere = " 1 = 0 AND "
                End If
            End If
            ' This branch ignores p_strOrderBy and adds no ORDER BY.
            p_strSQL.Append("select PROTOCOLE AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE ")
            p_strSQL.Append(p_strWhere)
            p_strSQL.Append(" WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY PROTOCOLE")
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (")
            p_strSQLCount.Append("select PROTOCOLE AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY PROTOCOLE) T")

        ElseIf String.Compare(p_strField, "12") = 0 OrElse String.Compare(p_strField, "22") = 0 _
            OrElse String.Compare(p_strField, "32") = 0 OrElse String.Compare(p_strField, "42") = 0 Then
            If Not String.IsNullOrEmpty(p_strWhere) Then
                p_strWhere = " VXNAME like '" & p_strWhere.Replace("'", "''") & "%' AND "
            End If
            If Not String.IsNullOrEmpty(p_strOrderBy) Then
                If p_strOrderBy = "1" Then
                    p_strOrderBy = " ORDER BY VXNAME DESC "
                Else
                    p_strOrderBy = " ORDER BY VXNAME ASC "
                End If
            End If
            ' Codes ending in 2 list distinct VXNAME values, with the same prefix and sort rules
            ' as VPNAME.
            p_strSQL.Append("select VXNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE ")
            p_strSQL.Append(p_strWhere)
            p_strSQL.Append(" WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY VXNAME")
            p_strSQL.Append(p_strOrderBy)
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (")
            p_strSQLCount.Append("select VXNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY VXNAME) T")

        ElseIf String.Compare(p_strField, "13") = 0 OrElse String.Compare(p_strField, "23") = 0 _
            OrElse String.Compare(p_strField, "33") = 0 OrElse String.Compare(p_strField, "43") = 0 Then
            If Not String.IsNullOrEmpty(p_strWhere) Then
                p_strWhere = " VCNAME like '" & p_strWhere.Replace("'", "''") & "%' AND "
            End If
            If Not String.IsNullOrEmpty(p_strOrderBy) Then
                If p_strOrderBy = "1" Then
                    p_strOrderBy = " ORDER BY VCNAME DESC "
                Else
                    p_strOrderBy = " ORDER BY VCNAME ASC "
                End If
            End If
            p_strSQL.Append("select VCNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE ")
            p_strSQL.Append(p_strWhere)
            ' Codes ending in 3 list VCNAME values; both the list query and the count query
            ' include this extra VCNAME condition.
            p_strSQL.Append(" (VCNAME IS NOT NULL OR VCNAME <> '') AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY VCNAME")
            p_strSQL.Append(p_strOrderBy)
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (")
            p_strSQLCount.Append("select VCNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE (VCNAME IS NOT NULL OR VCNAME <> '') AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY VCNAME) T")

        ElseIf String.Compare(p_strField, "50") = 0 OrElse String.Compare(p_strField, "60") = 0 Then
            If Not String.IsNullOrEmpty(p_strWhere) Then
                p_strWhere = " VCNAME like '" & p_strWhere.Replace("'", "''") & "%' AND "
            End If
            ' The partner-type condition is added even when there is no prefix, so codes 50 and 60
            ' only list VCNAME values whose ENTITE row has a TYPE_PARTENAIRE other than 1.
            p_strWhere &= " VCNAME IN (SELECT VPNAME FROM ENTITE WHERE TYPE_PARTENAIRE<>1) AND "
            If Not String.IsNullOrEmpty(p_strOrderBy) Then
                If p_strOrderBy = "1" Then
                    p_strOrderBy = " ORDER BY VCNAME DESC "
                Else
                    p_strOrderBy = " ORDER BY VCNAME ASC "
                End If
            End If
            p_strSQL.Append("select VCNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE ")
            p_strSQL.Append(p_strWhere)
            p_strSQL.Append(" WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY VCNAME")
            p_strSQL.Append(p_strOrderBy)
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (")
            p_strSQLCount.Append("select VCNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY VCNAME) T")

        ElseIf String.Compare(p_strField, "51") = 0 OrElse String.Compare(p_strField, "61") = 0 Then
            If Not String.IsNullOrEmpty(p_strWhere) Then
                p_strWhere = " VPNAME like '" & p_strWhere.Replace("'", "''") & "%' AND "
            End If
            ' Codes 51 and 61 are the reverse: they only list VPNAME values whose ENTITE row has
            ' TYPE_PARTENAIRE equal to 1.
            p_strWhere &= " VPNAME IN (SELECT VPNAME FROM ENTITE WHERE TYPE_PARTENAIRE=1) AND "
            If Not String.IsNullOrEmpty(p_strOrderBy) Then
                If p_strOrderBy = "1" Then
                    p_strOrderBy = " ORDER BY VPNAME DESC "
                Else
                    p_strOrderBy = " ORDER BY VPNAME ASC "
                End If
            End If
            p_strSQL.Append("select VPNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE ")
            p_strSQL.Append(p_strWhere)
            p_strSQL.Append(" WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY VPNAME")
            p_strSQL.Append(p_strOrderBy)
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (")
            p_strSQLCount.Append("select VPNAME AS ID from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY VPNAME) T")

        ElseIf String.Compare(p_strField, "52") = 0 OrElse String.Compare(p_strField, "62") = 0 Then
            If Not String.IsNullOrEmpty(p_strWhere) Then
                p_strWhere = " LIBELLE like '" & p_strWhere.Replace("'", "''") & "%' AND "
            End If
            If Not String.IsNullOrEmpty(p_strOrderBy) Then
                If p_strOrderBy = "1" Then
                    p_strOrderBy = " ORDER BY LIBELLE DESC "
                Else
                    p_strOrderBy = " ORDER BY LIBELLE ASC "
                End If
            End If
            ' Codes 52 and 62 return an id and a label from CAT_TRANS_PAY, limited to VPNAME
            ' values among the user's linked VCNAME entries.
            p_strSQL.Append("SELECT IDCAT AS ID, LIBELLE AS LABEL FROM CAT_TRANS_PAY WHERE ")
            p_strSQL.Append(p_strWhere)
            p_strSQL.Append(" VPNAME IN (select VCNAME from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY VCNAME)")
            p_strSQL.Append(p_strOrderBy)
            ' Unlike the branches above, this count repeats p_strWhere, so it counts only the rows
            ' that match the prefix.
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (SELECT IDCAT AS ID, LIBELLE AS LABEL FROM CAT_TRANS_PAY WHERE ")
            p_strSQLCount.Append(p_strWhere)
            p_strSQLCount.Append(" VPNAME IN (select VCNAME from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY VCNAME)) T")

        ElseIf String.Compare(p_strField, "53") = 0 OrElse String.Compare(p_strField, "63") = 0 Then
            If Not String.IsNullOrEmpty(p_strWhere) Then
                p_strWhere = " COMPTE like '" & p_strWhere.Replace("'", "''") & "%' AND "
            End If
            If Not String.IsNullOrEmpty(p_strOrderBy) Then
                If p_strOrderBy = "1" Then
                    p_strOrderBy = " ORDER BY COMPTE DESC "
                Else
                    p_strOrderBy = " ORDER BY COMPTE ASC "
                End If
            End If
            ' Codes 53 and 63 list CPTE accounts for the user's linked VCNAME entries, and their
            ' count also includes the prefix filter.
            p_strSQL.Append("SELECT COMPTE AS ID FROM CPTE WHERE ")
            p_strSQL.Append(p_strWhere)
            p_strSQL.Append(" VPNAME IN (select VCNAME from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQL.Append(User_Name)
            p_strSQL.Append("' GROUP BY VCNAME)")
            p_strSQL.Append(p_strOrderBy)
            p_strSQLCount.Append("select count(*) AS NUMELMNT from (SELECT COMPTE AS ID FROM CPTE WHERE ")
            p_strSQLCount.Append(p_strWhere)
            p_strSQLCount.Append(" VPNAME IN (select VCNAME from WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = '")
            p_strSQLCount.Append(User_Name)
            p_strSQLCount.Append("' GROUP BY VCNAME)) T")

        End If
    End Sub

End Class
