' Saves an edited report definition inside one ADO transaction. ImplModifRpt rewrites the current
' user's and entity's WMREPORT row from the request values. When that update changed a row, or
' gave no count, it passes the criteria to a helper chosen by RPTTYPE; m_insertCritEtatStat is the
' helper for type 1 and rewrites the report's WMREPORTDATA rows. Logo changes run last, on the
' same command and connection, before the commit. Both methods build SQL text in a StringBuilder
' that is emptied after each statement, and both report failures through RaiseComException using
' the shared WriteStackTrace flag.
Option Strict Off
Option Explicit On

Imports System.Text
Imports ADODB


Partial Public Class ImplWMRPT
    Inherits BASE



    ''' <summary>
    ''' Takes the report id as a Long; the caller passes its numeric string, which Option Strict Off
    ''' converts implicitly. Every statement runs on the caller's command and so inside the caller's
    ''' transaction; nothing is opened or committed here.
    ''' </summary>
    Private Sub m_insertCritEtatStat(ByRef p_objValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdRpt As Long)
        Dim stb As New StringBuilder("", 1024)

        Try
            '********Delete WMREPORTDATA table data ****
            stb.Append("DELETE FROM WMREPORTDATA WHERE RPTID = ")
            ' Every existing data row of the report is removed first, so the inserts below form
            ' the whole new set. A key that is missing or empty in the request leaves no row at
            ' all rather than keeping its old value.
            stb.Append(p_lngIdRpt)

            p_oCmd.CommandText = stb.ToString
            p_oCmd.Execute()
            stb.Remove(0, stb.Length)

            ' Each key follows the same pattern: it is skipped when absent or when its text is
            ' empty, and otherwise gets one INSERT keyed by RPTDATANAME. Text values go to
            ' TVARCHAR with each single quote doubled, so a'b is written as 'a''b'.
            If Not p_objValues.Item("ELMNTMESURE") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("ELMNTMESURE").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('ELMNTMESURE',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",'")
                    stb.Append(p_objValues.Item("ELMNTMESURE").ToString.Replace("'", "''"))
                    stb.Append("')")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If

            If Not p_objValues.Item("RPTSTATUS1") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTSTATUS1").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTSTATUS1',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    ' Numeric keys go to TSHORT through CLng, so only numeric text reaches the
                    ' SQL. Non-numeric text throws, lands in the 28005 handler below and stops any
                    ' further inserts.
                    stb.Append(CLng(p_objValues.Item("RPTSTATUS1").ToString))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If

            If Not p_objValues.Item("RPTGRPBY3") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY3").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY3',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    stb.Append(CLng(p_objValues.Item("RPTGRPBY3").ToString))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If
            If Not p_objValues.Item("RPTDATAFILTER3") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTDATAFILTER3").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('RPTDATAFILTER3',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",'")
                    stb.Append(p_objValues.Item("RPTDATAFILTER3").ToString.Replace("'", "''"))
                    stb.Append("')")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If
            If Not p_objValues.Item("RPTGRPBY3ORDER") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY3ORDER").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY3ORDER',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    stb.Append(CLng(p_objValues.Item("RPTGRPBY3ORDER").ToString))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If

            If Not p_objValues.Item("RPTGRPBY4") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY4").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY4',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    stb.Append(CLng(p_objValues.Item("RPTGRPBY4").ToString))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If
            If Not p_objValues.Item("RPTDATAFILTER4") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTDATAFILTER4").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('RPTDATAFILTER4',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",'")
                    stb.Append(p_objValues.Item("RPTDATAFILTER4").ToString.Replace("'", "''"))
                    stb.Append("')")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If
            If Not p_objValues.Item("RPTGRPBY4ORDER") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY4ORDER").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY4ORDER',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    stb.Append(CLng(p_objValues.Item("RPTGRPBY4ORDER").ToString))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If

            If Not p_objValues.Item("REPBYPERIOD") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("REPBYPERIOD").ToString) Then
                    ' A period value of 0 that comes with a day count is stored as 10000 plus the
                    ' days, so REPBYPERIODDAYS 7 is written as 10007. Without REPBYPERIODDAYS the
                    ' 0 is stored unchanged.
                    If String.Compare(p_objValues.Item("REPBYPERIOD").ToString, "0") = 0 Then
                        If Not p_objValues.Item("REPBYPERIODDAYS") Is Nothing Then
                            ' The sum is written back into the request object itself, so the
                            ' caller sees the encoded value after this call. CInt throws if the
                            ' day count is not numeric.
                            p_objValues.Item("REPBYPERIOD") = 10000 + CInt(p_objValues.Item("REPBYPERIODDAYS"))
                        End If
                    End If
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('REPBYPERIOD',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    stb.Append(CLng(p_objValues.Item("REPBYPERIOD").ToString))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If

            'day or percent stats
            If Not p_objValues.Item("CALCPERCENT") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("CALCPERCENT").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('CALCPERCENT',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    stb.Append(CLng(p_objValues.Item("CALCPERCENT").ToString))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If

            'stats stained graph
            If Not p_objValues.Item("ADDGRAPH") Is Nothing Then
                ' ADDGRAPH is stored as 1 only when its text is exactly OK; any other value writes
                ' nothing for it.
                If String.Compare(p_objValues.Item("ADDGRAPH").ToString, "OK") = 0 Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('ADDGRAPH',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",1)")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
                ' The graph title and type are read whenever ADDGRAPH is present, even when it is
                ' not OK, and never when ADDGRAPH is absent.
                If Not p_objValues.Item("TITLEGRAPH") Is Nothing Then
                    If Not String.IsNullOrEmpty(p_objValues.Item("TITLEGRAPH").ToString) Then
                        stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('TITLEGRAPH',")
                        stb.Append(p_lngIdRpt)
                        stb.Append(",'")
                        stb.Append(p_objValues.Item("TITLEGRAPH").ToString.Replace("'", "''"))
                        stb.Append("')")

                        p_oCmd.CommandText = stb.ToString
                        p_oCmd.Execute()
                        stb.Remove(0, stb.Length)
                    End If
                End If
                If Not p_objValues.Item("TYPEGRAPH") Is Nothing Then
                    If Not String.IsNullOrEmpty(p_objValues.Item("TYPEGRAPH").ToString) Then
                        stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('TYPEGRAPH',")
                        stb.Append(p_lngIdRpt)
                        stb.Append(",")
                        stb.Append(CLng(p_objValues.Item("TYPEGRAPH").ToString()))
                        stb.Append(")")

                        p_oCmd.CommandText = stb.ToString
                        p_oCmd.Execute()
                        stb.Remove(0, stb.Length)
                    End If
                End If
            End If
            ' RPTFMTTYPE1 sits outside the graph block, so it is saved whatever ADDGRAPH holds.
            If Not p_objValues.Item("RPTFMTTYPE1") Is Nothing Then
                If Not String.IsNullOrEmpty(p_objValues.Item("RPTFMTTYPE1").ToString) Then
                    stb.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTFMTTYPE1',")
                    stb.Append(p_lngIdRpt)
                    stb.Append(",")
                    stb.Append(CLng(p_objValues.Item("RPTFMTTYPE1").ToString()))
                    stb.Append(")")

                    p_oCmd.CommandText = stb.ToString
                    p_oCmd.Execute()
                    stb.Remove(0, stb.Length)
                End If
            End If

        Catch ex As Exception
            ' The stack trace, wrapped in an HTML comment, is added only while WriteStackTrace is
            ' false. This code sets the flag and never clears it, so later failures send only the
            ' message. Code 28005 marks errors from this method.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[28005]" & ex.Message)
            End If
        Finally
            stb = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Applies the edited fields of one report. The request must hold rptid, RPTTYPE and an
    ''' RPTPERIODCHK of P1 or P2, and the update matches only a row owned by the current User_Name
    ''' and Entity_Name.
    ''' </summary>
    Public Sub ImplModifRpt(ByRef p_objValues As REQUESTDATA)
        Dim oConn As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim stb As StringBuilder = New StringBuilder("", 4096)
        Dim strIdRpt As String
        Dim tab1, tab2 As String()
        Dim transID As Integer = 0
        Dim rowsUpdated As Object = Nothing

        Try
            InitCommand(oCmd, True)
            ' The client cursor location is set before Open so the connection is created with it.
            oConn.CursorLocation = CursorLocationEnum.adUseClient
            oConn.Open(Dsn_Fi)
            InitConnection(oConn)

            ' BeginTrans returns the transaction nesting level, which is kept so the error path
            ' can hand it to FreeDbContext. Every statement below goes through oCmd on this
            ' connection, so all of them fall under this one transaction.
            transID = oConn.BeginTrans
            oCmd.ActiveConnection = oConn

            ' CLng followed by ToString turns rptid into plain integer text before it is pasted
            ' into SQL: 42 stays 42, and a non-numeric id throws here, before any statement runs.
            strIdRpt = CLng(p_objValues.Item("rptid").ToString).ToString

            ' Each SET clause below ends with a comma except the notification clause, which is
            ' always appended last, so the list is complete when WHERE follows. A missing title is
            ' stored as null rather than left unchanged.
            stb.Append("UPDATE WMREPORT SET ")
            If Not p_objValues.Item("RPTTITLE") Is Nothing Then
                stb.Append("RPTTITLE = '")
                stb.Append(p_objValues.Item("RPTTITLE").ToString.Replace("'", "''"))
                stb.Append("',")
            Else
                stb.Append("RPTTITLE = null,")
            End If

            If Not p_objValues.Item("RPTPERIODCHK") Is Nothing Then
                If String.Compare(p_objValues.Item("RPTPERIODCHK").ToString, "P1") = 0 Then
                    'period by dates
                    stb.Append("RPTPERIODCHK = 0,")
                    ' P1 stores explicit dates: the start and end strings are split on slashes,
                    ' and the third part is always taken as the year. A string with fewer than
                    ' three parts throws an index error.
                    tab1 = p_objValues.Item("perioddatestart").ToString.Replace("'", "''").Split("/"c)
                    stb.Append("RPTDATEBEGIN = {ts '")
                    stb.Append(tab1(2))
                    stb.Append("-")
                    ' Locale 1033 reads the first part as the month and the second as the day; any
                    ' other locale reads the day first. So 5/9/YYYY gives YYYY-05-09 under 1033
                    ' and YYYY-09-05 otherwise. One-digit parts get a leading zero, and longer
                    ' parts are copied as they are.
                    If GetThreadLocale() = 1033 Then
                        ' US format: mm/dd/yyyy
                        If tab1(0).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab1(0))
                        stb.Append("-")
                        If tab1(1).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab1(1))
                    Else
                        ' French format: dd/mm/yyyy 
                        If tab1(1).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab1(1))
                        stb.Append("-")
                        If tab1(0).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab1(0))
                    End If
                    ' The parts end up in an ODBC timestamp escape set at midnight, of the form
                    ' {ts 'YYYY-MM-DD 00:00:00'}.
                    stb.Append(" 00:00:00'}")
                    stb.Append(",")
                    Array.Clear(tab1, 0, tab1.Length)
                    tab1 = Nothing

                    ' The end date repeats the start date's parsing step for step, so a change to
                    ' one side has to be made to both.
                    tab2 = p_objValues.Item("perioddateend").ToString.Replace("'", "''").Split("/"c)
                    stb.Append("RPTDATEEND = {ts '")
                    stb.Append(tab2(2))
                    stb.Append("-")
                    If GetThreadLocale() = 1033 Then
                        ' US format: mm/dd/yyyy
                        If tab2(0).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab2(0))
                        stb.Append("-")
                        If tab2(1).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab2(1))
                    Else
                        ' French format: dd/mm/yyyy
                        If tab2(1).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab2(1))
                        stb.Append("-")
                        If tab2(0).Length = 1 Then
                            stb.Append("0")
                        End If
                        stb.Append(tab2(0))
                    End If
                    stb.Append(" 00:00:00'}")
                    ' Choosing dates clears the period type, and choosing P2 clears both dates, so
                    ' the row holds only one period mode.
                    stb.Append(",RPTPERIODTYPE = null,")
                    Array.Clear(tab2, 0, tab2.Length)
                    tab2 = Nothing
                ElseIf String.Compare(p_objValues.Item("RPTPERIODCHK").ToString, "P2") = 0 Then
                    'period type
                    stb.Append("RPTPERIODCHK = 1,RPTDATEBEGIN = null,RPTDATEEND = null,RPTPERIODTYPE = ")
                    ' RPTPERIODTYPE goes through CLng, so only numeric text reaches SQL; a missing
                    ' or non-numeric value throws.
                    stb.Append(CLng(p_objValues.Item("RPTPERIODTYPE").ToString))
                    stb.Append(",")
                Else
                    ' Any other RPTPERIODCHK value, and a missing one below, is reported as an
                    ' unknown period.
                    RaiseComException(ERROR_UNKNOWN_PERIOD)
                End If
            Else
                RaiseComException(ERROR_UNKNOWN_PERIOD)
            End If

            'notifications
            If p_objValues.Item("RPTNOTIF") Is Nothing Then
                ' Notifications are switched on whenever RPTNOTIF is present, whatever its value,
                ' and then a missing GRP1 or GRP2 is stored as an empty string. With notifications
                ' off, both alerts are stored as null.
                stb.Append("RPTNOTIFCHK = 0,RPTALERT1 = null,RPTALERT2 = null")
            Else
                stb.Append("RPTNOTIFCHK = 1,RPTALERT1 = '")
                If p_objValues.Item("GRP1") Is Nothing Then
                    stb.Append("',RPTALERT2 = '")
                Else
                    stb.Append(p_objValues.Item("GRP1").ToString.Replace("'", "''"))
                    stb.Append("',RPTALERT2 = '")
                End If
                If p_objValues.Item("GRP2") Is Nothing Then
                    stb.Append("'")
                Else
                    stb.Append(p_objValues.Item("GRP2").ToString.Replace("'", "''"))
                    stb.Append("'")
                End If
            End If
            ' The owner filter means that a report belonging to another user or entity matches no
            ' row.
            stb.Append(" WHERE RPTID = ")
            stb.Append(strIdRpt)
            stb.Append(" AND RPTVUNAME = '")
            stb.Append(User_Name.Replace("'", "''"))
            stb.Append("'")
            stb.Append(" AND RPTVPNAME = '")
            stb.Append(Entity_Name.Replace("'", "''"))
            stb.Append("'")

            oCmd.CommandText = stb.ToString
            stb.Remove(0, stb.Length)
            ' The affected-row count returned here decides below whether the criteria are
            ' rewritten.
            oCmd.Execute(RecordsAffected:=rowsUpdated)

            'insert criteria (only for a report of the current user and entity)
            If rowsUpdated Is Nothing OrElse CLng(rowsUpdated) <> 0 Then
                ' Criteria are skipped only when the provider reports zero updated rows, as when
                ' the id does not exist or belongs to another user or entity; a Nothing count
                ' counts as success. RPTTYPE 0, 1 and 2 pick the helper, any other value writes no
                ' criteria, and a missing RPTTYPE throws.
                If String.Compare(p_objValues.Item("RPTTYPE").ToString, "0") = 0 Then
                    '************Insert report criteria
                    m_insertCritRptAct(p_objValues, oCmd, strIdRpt)
                ElseIf String.Compare(p_objValues.Item("RPTTYPE").ToString, "1") = 0 Then
                    '************Insert report statistics criteria
                    m_insertCritEtatStat(p_objValues, oCmd, strIdRpt)
                ElseIf String.Compare(p_objValues.Item("RPTTYPE").ToString, "2") = 0 Then
                    ' Insert Payer report criteria
                    m_insertCritRptPay(p_objValues, oCmd, strIdRpt)
                End If
            End If

            ' The logo is passed as a parameter rather than pasted into the SQL text. This update
            ' runs whatever the row count above was, but it still carries the owner filter.
            If Not p_objValues.Item("RPTLOGO") Is Nothing Then
                stb.Append("UPDATE WMREPORT SET RPTLOGO = ? WHERE RPTID = ")
                stb.Append(strIdRpt)
                stb.Append(" AND RPTVUNAME = '")
                stb.Append(User_Name.Replace("'", "''"))
                stb.Append("'")
                stb.Append(" AND RPTVPNAME = '")
                stb.Append(Entity_Name.Replace("'", "''"))
                stb.Append("'")

                oCmd.CommandText = stb.ToString
                ' The parameter is declared as long text of up to Integer.MaxValue characters, and
                ' each * in the value becomes +, so ab*c is stored as ab+c.
                oCmd.Parameters.Append(oCmd.CreateParameter("RPTLOGO", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, p_objValues.Item("RPTLOGO").ToString.Replace("*", "+")))
                oCmd.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                stb.Remove(0, stb.Length)
                ' The named parameter is removed after use so that oCmd holds no leftover
                ' parameter if it runs again.
                oCmd.Parameters.Delete("RPTLOGO")
            End If
            ' SUPLOGO DEL runs after any new logo has been written, so sending both leaves RPTLOGO
            ' null.
            If Not p_objValues.Item("SUPLOGO") Is Nothing Then
                If String.Compare(p_objValues.Item("SUPLOGO").ToString, "DEL") = 0 Then
                    stb.Append("UPDATE WMREPORT SET RPTLOGO = NULL WHERE RPTID = ")
                    stb.Append(strIdRpt)
                    stb.Append(" AND RPTVUNAME = '")
                    stb.Append(User_Name.Replace("'", "''"))
                    stb.Append("'")
                    stb.Append(" AND RPTVPNAME = '")
                    stb.Append(Entity_Name.Replace("'", "''"))
                    stb.Append("'")

                    oCmd.CommandText = stb.ToString
                    oCmd.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                End If
            End If

            ' The commit comes only after every statement has run, and the connection is closed
            ' only on this success path.
            oConn.CommitTrans()

            oCmd = Nothing
            oConn.Close()
            oConn = Nothing

        Catch ex As Exception
            Dim r As ADODB.Recordset = Nothing
            ' On any failure the command, the connection and the saved transaction level go to
            ' FreeDbContext along with an empty recordset.
            FreeDbContext(r, oCmd, oConn, transID)
            ' Code 28006 marks errors from this method, and the stack trace is added under the
            ' same WriteStackTrace rule as in the statistics helper.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28006]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[28006]" & ex.Message)
            End If
        Finally
            stb = Nothing
            strIdRpt = Nothing
        End Try
    End Sub

End Class
