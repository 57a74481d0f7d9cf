Imports System
Imports System.Text
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports COMMONPAY
Imports ADODB
Imports WMEncrypt
Imports WEBADMIN

Partial Public Class ImplWMRPT
    Inherits BASE


#Region "SPP500526"

    '''<summary>
    '''params: p_strWhere have extra filter operator for example: and user.UNS ='ABC'
    '''</summary>
    Public Function ImplAuditUsrSign(ByVal p_strWhere As String, ByVal p_strCurrentPage As String,
        ByVal p_strPageSize As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String,
        ByVal p_iFilterId As Integer, ByVal p_iModelId As Integer) As String

        Dim l_strResult As String
        ' Accumulates the whole XML reply in order: the lstfield header, the pagination block, the
        ' optional lstusrsign rows, then any signer data appended by m_GetUserXmlData.
        Dim l_StrbfResult As New StringBuilder("", 4096)
        ' After m_GetField runs, the code below reads this table as selected column name → field
        ' id: values are matched against p_strFieldId, keys become ORDER BY columns, and lookups
        ' by recordset column name give each col's i attribute.
        Dim l_ht As New Hashtable(12)
        ' Holds the COUNT(*) query, which is passed to GetPagination; its FROM and WHERE text must
        ' stay identical to the data query's so the total matches the listed rows.
        Dim l_strbSqlcnt As New StringBuilder("", 1024)
        ' Receives the comma-separated select list from m_GetField; DEVREF may be appended to it
        ' afterwards.
        Dim l_strbSqlData As New StringBuilder("", 1024)
        Dim l_strbSqlExec As New StringBuilder("", 1024)
        Dim l_strbSqlAction As New StringBuilder("", 1024)
        Dim l_objCnx As ADODB.Connection = New ADODB.ConnectionClass
        Dim l_objCmd As ADODB.Command = New ADODB.CommandClass
        ' Starts as Nothing so the Catch block can pass it to FreeDbContext even when the failure
        ' happens before any query has run.
        Dim l_Rs As Recordset = Nothing
        Dim index As Integer
        ' Set when field id 2020 is among the selected fields; it triggers the second signer query
        ' after the main listing.
        Dim l_bActionNew As Boolean = False
        Dim l_ItHtDico As IDictionaryEnumerator = Nothing
        Dim l_strbFilter As New StringBuilder("", 512)
        Dim l_strOrderDir As String
        l_strResult = ""

        Try

            ' The command is initialised before it is bound to the connection.
            InitCommand(l_objCmd, True)
            ' The cursor location has to be set before Open to take effect on this connection.
            l_objCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_objCnx.Open(Dsn_Fi)
            InitConnection(l_objCnx)
            l_objCmd.ActiveConnection = l_objCnx

            'Get Search filters if existant
            If p_iFilterId > 0 Then
                ' FormatRequest fills l_strbFilter from the saved search filter p_iFilterId. Its
                ' text is appended to p_strWhere, so the count and data queries get the same extra
                ' conditions.
                FormatRequest(l_objCmd, p_iFilterId, l_strbFilter)
                p_strWhere = p_strWhere + l_strbFilter.ToString()
            End If

            ' Counts the same joined rows as the data query below, for the pagination totals.
            l_strbSqlcnt.Append(" select count(*) AS NUMELMNT from WMFILE,WMSTATUS_S_TFI,")
            ' Subquery T gathers every VPNAME of the rights entities linked to the current user,
            ' plus each non-null VCNAME of those entities. UNION removes duplicates, so each file
            ' row joins at most once per name.
            l_strbSqlcnt.Append("( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE " +
                                "WMRIGHTUSER.VUNAME = '")
            l_strbSqlcnt.Append(User_Name)
            l_strbSqlcnt.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID " +
                                "UNION " +
                                "SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE " +
                                "WMRIGHTUSER.VUNAME = '")
            l_strbSqlcnt.Append(User_Name)
            l_strbSqlcnt.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTENTITY.VCNAME IS NOT NULL" +
                                " ) T WHERE ")
            ' Restricts WMFILE rows to those whose VPNAME appears in the user's rights set, and
            ' pairs each file with its WMSTATUS_S_TFI rows.
            l_strbSqlcnt.Append(" T.VPNAME = WMFILE.VPNAME")
            l_strbSqlcnt.Append(" AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI")

            ' p_strWhere is inserted right after the fixed conditions, so it must start with its
            ' own operator, such as " and ...".
            l_strbSqlcnt.Append(p_strWhere)

            'set the field list
            If String.IsNullOrEmpty(p_strFieldId) Then
                'default request with default values
                l_StrbfResult.Append("<lstfield filedid=" + ControlChars.Quote + "2000" + ControlChars.Quote + " orderby=" + ControlChars.Quote + "desc" + ControlChars.Quote + ">")

            Else
                'reqest with filters values
                l_StrbfResult.Append("<lstfield ")
                ' Echoes the requested sort field and direction back to the client as given; an
                ' empty p_strFieldId produces the fixed default of field 2000 descending instead.
                l_StrbfResult.Append("filedid=" + ControlChars.Quote)
                l_StrbfResult.Append(p_strFieldId)
                l_StrbfResult.Append(ControlChars.Quote + " orderby=" + ControlChars.Quote)
                l_StrbfResult.Append(p_strOrderBy)
                l_StrbfResult.Append(ControlChars.Quote + ">")

            End If

            ' Fills three things in one call: the field-id map in l_ht, field entries inside
            ' lstfield in l_StrbfResult, and the select list in l_strbSqlData. The choice depends
            ' on p_iModelId and the "HSTSIGN" key.
            m_GetField(l_ht, "HSTSIGN", p_iModelId.ToString(), l_StrbfResult, l_strbSqlData, l_objCmd)

            l_StrbfResult.Append("</lstfield>")

            ' When field 2014 is selected, WMFILE.DEVREF is added to the select list under id
            ' 2015. The AMOUNT branch below reads DEVREF from the same row for the currency, and
            ' the generic branch outputs DEVREF as its own column.
            If l_ht.ContainsValue("2014") Then
                l_strbSqlData.Append(",WMFILE.DEVREF")
                l_ht.Add("DEVREF", "2015")
            End If

            ' The flag only records the choice; the signer query runs after the main recordset has
            ' been read and closed.
            If l_ht.ContainsValue("2020") Then
                l_bActionNew = True
            End If

            'complete build sql for select from ...
            l_strbSqlExec.Append(" select ")
            ' The select list is used exactly as m_GetField produced it, so it must not start or
            ' end with a comma.
            l_strbSqlExec.Append(l_strbSqlData.ToString())

            l_strbSqlExec.Append(" from WMFILE,WMSTATUS_S_TFI,")
            l_strbSqlExec.Append("( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE " +
                                "WMRIGHTUSER.VUNAME = '")
            l_strbSqlExec.Append(User_Name)
            l_strbSqlExec.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID " +
                                "UNION " +
                                "SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE " +
                                "WMRIGHTUSER.VUNAME = '")
            l_strbSqlExec.Append(User_Name)
            l_strbSqlExec.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTENTITY.VCNAME IS NOT NULL" +
                                " ) T WHERE ")
            l_strbSqlExec.Append(" T.VPNAME = WMFILE.VPNAME")
            l_strbSqlExec.Append(" AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI")

            ' The same filtered WHERE as the count query, which keeps the page contents consistent
            ' with the total.
            l_strbSqlExec.Append(p_strWhere)

            ' The match is case-insensitive, so "DESC" and "Desc" both give DESC. Anything else,
            ' including an empty or Nothing value, gives ASC.
            If String.Compare(p_strOrderBy, "desc", True) = 0 Then
                l_strOrderDir = "DESC"
            Else
                l_strOrderDir = "ASC"
            End If

            ' With no requested field, or one that is not among the selected fields, the order
            ' falls back to the newest file reference first (REFTFI DESC).
            If String.IsNullOrEmpty(p_strFieldId) Then
                l_strbSqlExec.Append(" order by WMFILE.REFTFI DESC")
            Else
                If l_ht.ContainsValue(p_strFieldId) Then
                    l_ItHtDico = l_ht.GetEnumerator()
                    ' Scans all map entries, because the field id is a value and the column name
                    ' has to be recovered from its key. Each entry whose value equals p_strFieldId
                    ' appends an ORDER BY clause.
                    Do While l_ItHtDico.MoveNext()
                        If String.Compare(l_ItHtDico.Value.ToString(), p_strFieldId) = 0 Then
                            ' Ids 2010, 2012 and 2020 are sorted on WMSTATUS_S_TFI columns; every
                            ' other id is sorted on the WMFILE column of the same name. For
                            ' example, id 2020 with p_strOrderBy "desc" appends " order by
                            ' WMSTATUS_S_TFI.<key> DESC".
                            If (String.Compare(p_strFieldId, "2010") = 0 OrElse
                                String.Compare(p_strFieldId, "2012") = 0 OrElse
                                String.Compare(p_strFieldId, "2020") = 0) Then
                                l_strbSqlExec.Append(" order by WMSTATUS_S_TFI.")
                                l_strbSqlExec.Append(l_ItHtDico.Key.ToString())
                                l_strbSqlExec.Append(" ")
                                l_strbSqlExec.Append(l_strOrderDir)
                            Else
                                l_strbSqlExec.Append(" order by WMFILE.")
                                l_strbSqlExec.Append(l_ItHtDico.Key.ToString())
                                l_strbSqlExec.Append(" ")
                                l_strbSqlExec.Append(l_strOrderDir)
                            End If
                        End If
                    Loop
                Else
                    l_strbSqlExec.Append(" order by WMFILE.REFTFI DESC")
                End If

            End If

            'Get pagination with total elements
            l_StrbfResult.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, l_strbSqlcnt.ToString(), l_objCmd, ""))

            'execute sql for select
            l_objCmd.CommandText = LimitSql(l_strbSqlExec.ToString(), p_strPageSize,
                p_strCurrentPage, Dsn_FiType)
            ' Clears the builder once its text has been copied into CommandText, so the command no
            ' longer depends on it.
            l_strbSqlExec.Remove(0, l_strbSqlExec.Length())
            ' Executed on the client-side cursor set up at the start; at most one page of rows is
            ' returned, according to p_strPageSize and p_strCurrentPage.
            l_Rs = l_objCmd.Execute()

            ' An empty page emits no lstusrsign element at all, rather than an empty one.
            If Not l_Rs.EOF Then
                l_StrbfResult.Append("<lstusrsign>")
                Do While Not l_Rs.EOF

                    l_StrbfResult.Append("<row>")

                    ' Each column becomes a col element whose i attribute is the field id mapped
                    ' from the column name. Values go inside CDATA so that markup characters in
                    ' the data do not break the XML.
                    For index = 0 To l_Rs.Fields.Count - 1
                        ' Column names are compared case-sensitively, so these special branches
                        ' only fire for the exact upper-case names the query returns.
                        If String.Compare(l_Rs.Fields(index).Name, "AMOUNT") = 0 Then
                            If l_Rs.Fields("AMOUNT").Value IsNot DBNull.Value Then
                                l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                                l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                                l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[")
                                ' The amount is first converted to a double and rounded to three
                                ' decimals, then formatted with the row's DEVREF currency. For
                                ' example, "1234.56789" becomes 1234.568 before FormatISOAmount.
                                l_StrbfResult.Append(Me.FormatISOAmount(l_Rs.Fields("DEVREF").Value.ToString(),
                                    Math.Round(Me.AmountToDbl(l_Rs.Fields(index).Value.ToString()), 3)))
                                l_StrbfResult.Append("]]></col>")
                            Else
                                l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                                l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                                l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[]]></col>")

                            End If
                        ElseIf String.Compare(l_Rs.Fields(index).Name, "STATUS_DATE") = 0 Then
                            If l_Rs.Fields(index).Value Is DBNull.Value Then
                                l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                                l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                                l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[]]></col>")
                            Else
                                ' The thread locale picks the date layout: for 1033 the month
                                ' comes before the day, for any other value the day comes first. A
                                ' status date of 5 March 2024 14:30:00 gives "03/05/2024 14:30:00"
                                ' in the first case and "05/03/2024 14:30:00" in the second.
                                If GetThreadLocale() = 1033 Then
                                    l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                                    l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                                    l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[")

                                    ' DateTime.Parse reads the value's string form using the
                                    ' current culture, and that string is then re-emitted in the
                                    ' fixed layout.
                                    l_StrbfResult.Append(DateTime.Parse(l_Rs.Fields(index).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                    l_StrbfResult.Append("]]></col>")
                                Else
                                    l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                                    l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                                    l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[")

                                    l_StrbfResult.Append(DateTime.Parse(l_Rs.Fields(index).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                    l_StrbfResult.Append("]]></col>")
                                End If

                            End If
                        ElseIf String.Compare(l_Rs.Fields(index).Name, "DATEEXEC") = 0 Then
                            If l_Rs.Fields(index).Value Is DBNull.Value Then
                                l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                                l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                                l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[]]></col>")
                            Else
                                l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                                l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                                l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[")

                                ' DATEEXEC holds a whole number that GetDateFromJulian turns into
                                ' display text; CInt rounds any fractional part first.
                                l_StrbfResult.Append(Me.GetDateFromJulian(CInt(l_Rs.Fields(index).Value)))
                                l_StrbfResult.Append("]]></col>")
                            End If
                        ElseIf (String.Compare(l_Rs.Fields(index).Name, "SQLROWNUM") = 0) Then
                        Else
                            ' An SQLROWNUM column in the results is skipped by the empty branch
                            ' above, so it never reaches the client. Every other column is written
                            ' as its plain string value.
                            l_StrbfResult.Append("<col i=" + ControlChars.Quote)
                            l_StrbfResult.Append(l_ht(l_Rs.Fields(index).Name))
                            l_StrbfResult.Append(ControlChars.Quote + "><![CDATA[")

                            l_StrbfResult.Append(l_Rs.Fields(index).Value.ToString())
                            l_StrbfResult.Append("]]></col>")
                        End If
                    Next


                    l_StrbfResult.Append("</row>")
                    l_Rs.MoveNext()
                Loop

                l_StrbfResult.Append("</lstusrsign>")
            End If

            ' The recordset is closed before the optional signer query reuses the same command and
            ' connection.
            l_Rs.Close()
            l_Rs = Nothing
            ' Get New Action sign
            If l_bActionNew Then
                'complete build sql for the list of users who signed
                l_strbSqlAction.Append(" UTILS.VUNAME IN ( select DISTINCT WMSTATUS_S_TFI.STATUS_VUNAME")


                ' Rebuilds the same rights-filtered join without p_strWhere or the search filter,
                ' so the signer list covers every file visible to the user, not just the current
                ' page or filter.
                l_strbSqlAction.Append(" from WMFILE,WMSTATUS_S_TFI,")
                l_strbSqlAction.Append("( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE " +
                                "WMRIGHTUSER.VUNAME = '")
                l_strbSqlAction.Append(User_Name)
                l_strbSqlAction.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID " +
                                    "UNION " +
                                    "SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE " +
                                    "WMRIGHTUSER.VUNAME = '")
                l_strbSqlAction.Append(User_Name)
                l_strbSqlAction.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTENTITY.VCNAME IS NOT NULL" +
                                    " ) T WHERE ")
                l_strbSqlAction.Append(" T.VPNAME = WMFILE.VPNAME")
                ' The closing parenthesis ends the IN list opened at the start of this fragment.
                l_strbSqlAction.Append(" AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI)")
                ' Receives the fragment " UTILS.VUNAME IN (...)" and appends the resulting user
                ' data to the reply, after lstusrsign.
                m_GetUserXmlData(l_StrbfResult, l_objCmd, l_strbSqlAction)

            End If
            ' Everything is released only on the success path; the Catch block passes the same
            ' three objects to FreeDbContext instead.
            l_objCmd = Nothing
            l_objCnx.Close()
            l_objCnx = Nothing
            l_strResult = l_StrbfResult.ToString()


        Catch ex As Exception
            ' Releases the recordset, command and connection, whichever of them are still set at
            ' the point of failure.
            FreeDbContext(l_Rs, l_objCmd, l_objCnx, 0)
            ' Only the first error handled while WriteStackTrace is false includes the stack
            ' trace, wrapped in an XML comment. The flag then stays set, so later errors report
            ' only the message, prefixed with code 28013.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28013]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[28013]" + ex.Message)
            End If

        Finally
            ' Only the local builders and the enumerator are cleared here; the result builder's
            ' text has already been copied into l_strResult on success.
            l_strbSqlcnt = Nothing
            l_strbSqlExec = Nothing
            l_ht = Nothing
            l_strbSqlData = Nothing
            l_ItHtDico = Nothing
            l_strbFilter = Nothing
            l_strbSqlAction = Nothing
        End Try
        ' Holds the XML built on the success path; it stays empty if the Try block did not reach
        ' its final assignment.
        Return l_strResult

    End Function

    ''' <summary>
    ''' Replaces every stored criterion of report p_lngIdRpt. It first deletes all WMREPORTDATA rows
    ''' with that RPTID, then inserts one row per supplied value, all through the caller's command.
    ''' Text goes into TVARCHAR with single quotes doubled. Integers go into TSHORT through CInt,
    ''' which rounds fractions, so "2.5" becomes 2. The one decimal amount goes into TFLOAT. A value
    ''' that cannot be converted raises an error with code 28017, and the rows already written by
    ''' earlier statements stay as they are.
    ''' </summary>
    Private Sub m_insertCritRptPay(ByRef p_objValues As REQUESTDATA, ByRef p_oCmd As Command,
                            ByVal p_lngIdRpt As Long)

        Dim l_strbSqlSp As New StringBuilder("", 1024)

        Try

            'Delete old values
            l_strbSqlSp.Append("DELETE FROM WMREPORTDATA WHERE RPTID = ")
            ' Deleting first makes saving the same report again idempotent: no criterion is left
            ' over from the previous save.
            l_strbSqlSp.Append(p_lngIdRpt)
            p_oCmd.CommandText = l_strbSqlSp.ToString()
            p_oCmd.Execute()
            l_strbSqlSp.Remove(0, l_strbSqlSp.Length())


            ' Keys that are missing or hold an empty string are skipped, so they leave no row
            ' after the delete.
            If p_objValues.Item("ELMNTMESUREPAY") IsNot Nothing AndAlso
               String.IsNullOrEmpty(p_objValues.Item("ELMNTMESUREPAY").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('ELMNTMESUREPAY',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",'")
                ' Doubling single quotes keeps a text value inside its SQL literal; for example,
                ' O'Neil is written as 'O''Neil'.
                l_strbSqlSp.Append(p_objValues.Item("ELMNTMESUREPAY").ToString().Replace("'", "''"))
                l_strbSqlSp.Append("')")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())

                ' The amount and currency rows are stored only when ELMNTMESUREPAY is exactly "3";
                ' for any other value they are dropped, even if supplied.
                If String.Compare(p_objValues.Item("ELMNTMESUREPAY").ToString(), "3") = 0 Then

                    If p_objValues.Item("AMOELMNTMESU3") IsNot Nothing AndAlso
                       String.IsNullOrEmpty(p_objValues.Item("AMOELMNTMESU3").ToString()) = False Then
                        l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TFLOAT) VALUES ('AMOELMNTMESU3',")
                        l_strbSqlSp.Append(p_lngIdRpt)
                        l_strbSqlSp.Append(",")
                        ' Parsed and printed with the invariant culture, so the SQL always uses a
                        ' dot as the decimal separator. NumberStyles.Float accepts "1234.5" or
                        ' "1.2E3" but rejects "1,234.5", which is reported as error 28017.
                        l_strbSqlSp.Append(Double.Parse(p_objValues.Item("AMOELMNTMESU3").ToString(), NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                        l_strbSqlSp.Append(")")

                        p_oCmd.CommandText = l_strbSqlSp.ToString()
                        p_oCmd.Execute()
                        l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
                    End If

                    ' Only Nothing is tested here, so an empty currency is still stored as an
                    ' empty string.
                    If p_objValues.Item("CURRELMNTMESU3") IsNot Nothing Then
                        l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('CURRELMNTMESU3',")
                        l_strbSqlSp.Append(p_lngIdRpt)
                        l_strbSqlSp.Append(",'")
                        l_strbSqlSp.Append(p_objValues.Item("CURRELMNTMESU3").ToString().Replace("'", "''"))
                        l_strbSqlSp.Append("')")

                        p_oCmd.CommandText = l_strbSqlSp.ToString()
                        p_oCmd.Execute()
                        l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
                    End If
                End If
            End If

            If p_objValues.Item("RPTSTATUS2") IsNot Nothing AndAlso
               String.IsNullOrEmpty(p_objValues.Item("RPTSTATUS2").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTSTATUS2',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                ' CInt throws on non-numeric text, which aborts the remaining inserts through the
                ' Catch block.
                l_strbSqlSp.Append(CInt(p_objValues.Item("RPTSTATUS2").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If

            If p_objValues.Item("RPTGRPBY5") IsNot Nothing AndAlso
               String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY5").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY5',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                l_strbSqlSp.Append(CInt(p_objValues.Item("RPTGRPBY5").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If

            If p_objValues.Item("RPTDATAFILTER5") IsNot Nothing AndAlso
               String.IsNullOrEmpty(p_objValues.Item("RPTDATAFILTER5").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('RPTDATAFILTER5',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",'")
                l_strbSqlSp.Append(p_objValues.Item("RPTDATAFILTER5").ToString().Replace("'", "''"))
                l_strbSqlSp.Append("')")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If

            If p_objValues.Item("RPTGRPBY5ORDER") IsNot Nothing AndAlso
               String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY5ORDER").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY5ORDER',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                l_strbSqlSp.Append(CInt(p_objValues.Item("RPTGRPBY5ORDER").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If


            If p_objValues.Item("RPTGRPBY6") IsNot Nothing AndAlso
               String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY6").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY6',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                l_strbSqlSp.Append(CInt(p_objValues.Item("RPTGRPBY6").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If

            If p_objValues.Item("RPTDATAFILTER6") IsNot Nothing AndAlso
              String.IsNullOrEmpty(p_objValues.Item("RPTDATAFILTER6").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('RPTDATAFILTER6',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",'")
                l_strbSqlSp.Append(p_objValues.Item("RPTDATAFILTER6").ToString().Replace("'", "''"))
                l_strbSqlSp.Append("')")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If

            If p_objValues.Item("RPTGRPBY6ORDER") IsNot Nothing AndAlso
               String.IsNullOrEmpty(p_objValues.Item("RPTGRPBY6ORDER").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTGRPBY6ORDER',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                l_strbSqlSp.Append(CInt(p_objValues.Item("RPTGRPBY6ORDER").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If


            ' A period value of "0" together with a day count is stored as 10000 plus the days.
            ' For example, REPBYPERIODDAYS1 = 30 gives 10030; any other period value is stored
            ' unchanged.
            If p_objValues.Item("REPBYPERIOD1") IsNot Nothing AndAlso
                 String.IsNullOrEmpty(p_objValues.Item("REPBYPERIOD1").ToString()) = False Then

                If String.Compare(p_objValues.Item("REPBYPERIOD1").ToString(), "0") = 0 AndAlso
                    p_objValues.Item("REPBYPERIODDAYS1") IsNot Nothing Then

                    ' The derived number is written back into the REPBYPERIOD1 item, so the insert
                    ' below reads the adjusted value.
                    p_objValues.Item("REPBYPERIOD1") = 10000 + CInt(p_objValues.Item("REPBYPERIODDAYS1"))

                End If

                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('REPBYPERIOD1',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                l_strbSqlSp.Append(CInt(p_objValues.Item("REPBYPERIOD1").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If


            If p_objValues.Item("CALCPERCENT1") IsNot Nothing AndAlso
                 String.IsNullOrEmpty(p_objValues.Item("CALCPERCENT1").ToString()) = False Then


                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('CALCPERCENT1',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                l_strbSqlSp.Append(CInt(p_objValues.Item("CALCPERCENT1").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If

            ' The title and type rows depend only on ADDGRAPH1 being present, not on its being
            ' "OK"; the flag row itself is written only for the exact value "OK".
            If p_objValues.Item("ADDGRAPH1") IsNot Nothing Then

                If String.Compare(p_objValues.Item("ADDGRAPH1").ToString(), "OK") = 0 Then

                    l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('ADDGRAPH1',")
                    l_strbSqlSp.Append(p_lngIdRpt)
                    ' TSHORT 1 stands for the "OK" case; when ADDGRAPH1 has any other value, no
                    ' flag row is written.
                    l_strbSqlSp.Append(",1)")

                    p_oCmd.CommandText = l_strbSqlSp.ToString()
                    p_oCmd.Execute()
                    l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
                End If

                If p_objValues.Item("TITLEGRAPH1") IsNot Nothing AndAlso
                    String.IsNullOrEmpty(p_objValues.Item("TITLEGRAPH1").ToString()) = False Then
                    l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TVARCHAR) VALUES ('TITLEGRAPH1',")
                    l_strbSqlSp.Append(p_lngIdRpt)
                    l_strbSqlSp.Append(",'")
                    l_strbSqlSp.Append(p_objValues.Item("TITLEGRAPH1").ToString().Replace("'", "''"))
                    l_strbSqlSp.Append("')")

                    p_oCmd.CommandText = l_strbSqlSp.ToString()
                    p_oCmd.Execute()
                    l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
                End If

                If p_objValues.Item("TYPEGRAPH1") IsNot Nothing AndAlso
                    String.IsNullOrEmpty(p_objValues.Item("TYPEGRAPH1").ToString()) = False Then
                    l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('TYPEGRAPH1',")
                    l_strbSqlSp.Append(p_lngIdRpt)
                    l_strbSqlSp.Append(",")
                    l_strbSqlSp.Append(CInt(p_objValues.Item("TYPEGRAPH1").ToString()))
                    l_strbSqlSp.Append(")")

                    p_oCmd.CommandText = l_strbSqlSp.ToString()
                    p_oCmd.Execute()
                    l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
                End If
            End If


            If p_objValues.Item("RPTFMTTYPE2") IsNot Nothing AndAlso
                  String.IsNullOrEmpty(p_objValues.Item("RPTFMTTYPE2").ToString()) = False Then
                l_strbSqlSp.Append("INSERT INTO WMREPORTDATA (RPTDATANAME,RPTID,TSHORT) VALUES ('RPTFMTTYPE2',")
                l_strbSqlSp.Append(p_lngIdRpt)
                l_strbSqlSp.Append(",")
                l_strbSqlSp.Append(CInt(p_objValues.Item("RPTFMTTYPE2").ToString()))
                l_strbSqlSp.Append(")")

                p_oCmd.CommandText = l_strbSqlSp.ToString()
                p_oCmd.Execute()
                l_strbSqlSp.Remove(0, l_strbSqlSp.Length())
            End If


        Catch ex As Exception
            ' Same reporting scheme as the listing method: the stack trace is sent only while
            ' WriteStackTrace is still false, here with code 28017.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28017]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[28017]" & ex.Message)
            End If

        Finally
            l_strbSqlSp = Nothing
        End Try
    End Sub

#End Region

End Class
