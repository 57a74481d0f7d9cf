Imports System.Text
Imports ADODB

Partial Public Class ImplWMHST
    Inherits BASE

    ''' <summary>
    ''' Builds a string holding a `&lt;type&gt;` element and a `&lt;resume&gt;` element for one
    ''' batch of history `p_strHstId`. It opens the connection, starts a transaction and runs the
    ''' security test. It then reads the transfer type from the first transaction linked to the
    ''' history and runs a summary query whose shape depends on that type. Any failure, including a
    ''' non-numeric id, ends in the catch block with code `[26009]`.
    ''' </summary>
    Function ImplPayResumeHstBatch(ByVal p_strIdBatch As String, ByVal p_strHstId As String) As String
        Dim m_cnADO As New ADODB.Connection
        Dim m_cmdExec As New ADODB.Command
        Dim m_rs As ADODB.Recordset = Nothing
        ' The result is built as text, not through a DOM. The two top-level elements are siblings,
        ' so the caller receives a fragment with no single root.
        Dim m_xmlDom As New Text.StringBuilder("", 512)
        Dim m_sql As New Text.StringBuilder("", 1024)
        ' Holds the level returned by `BeginTrans`. The catch block passes it to `FreeDbContext`,
        ' so it must be set before any statement that can fail after the transaction starts.
        Dim m_lngTransaction As Integer = 0
        Dim m_strVirType As String = ""

        ImplPayResumeHstBatch = ""

        Try
            Call InitCommand(m_cmdExec, True)
            ' The client-side cursor lets the recordsets be read after the server has sent them.
            ' For `Dsn_FiType` 1 the isolation level is set to read uncommitted before the
            ' connection opens, so the transaction begun below reads without waiting on locks.
            m_cnADO.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If MyBase.Dsn_FiType = 1 Then
                m_cnADO.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            m_cnADO.Open(MyBase.Dsn_Fi)
            Call InitConnection(m_cnADO)
            m_cmdExec.ActiveConnection = m_cnADO
            ' The transaction is only a read context. Nothing is written, and the success path
            ' rolls it back rather than committing.
            m_lngTransaction = m_cnADO.BeginTrans
            'Test security
            Call m_TestSecurity(m_cmdExec, p_strHstId, "", "")
            ' Both ids go through `CLng` because they are concatenated straight into the SQL text.
            ' For example, " 42" becomes "42", while "abc" throws and lands in the catch block.
            ' The security test above still receives the history id as it was passed.
            p_strHstId = CLng(p_strHstId).ToString()
            p_strIdBatch = CLng(p_strIdBatch).ToString()

            ' ************************************************** 
            ' Getting vir_type 
            ' ************************************************** 
            If MyBase.Dsn_FiType = 1 Then
                ' The two branches are the same query in two SQL dialects: `TOP 1` for
                ' `Dsn_FiType` 1 and `rownum = 1` for `Dsn_FiType` 2. Either way, one arbitrary
                ' linked transaction decides the type for the whole summary.
                m_sql.Append(" SELECT TOP 1 VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P ")
                m_sql.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR")
            ElseIf MyBase.Dsn_FiType = 2 Then
                m_sql.Append(" SELECT VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P ")
                m_sql.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR AND rownum = 1 ")
            End If
            m_cmdExec.CommandText = m_sql.ToString
            ' The builder is emptied once its text is copied into `CommandText`, so the summary
            ' query can be appended to it from scratch.
            m_sql.Remove(0, m_sql.Length)
            m_rs = m_cmdExec.Execute
            ' When the history has no linked transaction, the type stays "", which is not "3", so
            ' the amount-bearing query below is used.
            If Not m_rs.EOF Then
                m_strVirType = m_rs.Fields("VIR_TYPE").Value.ToString()
            End If
            m_rs.Close()
            m_rs = Nothing

            ' ************************************************** 
            ' Obtention du resume de la remise
            ' ************************************************** 
            m_xmlDom.Append("<type>")
            m_xmlDom.Append(m_strVirType)
            m_xmlDom.Append("</type>")

            ' Type "3" counts only remises and transactions. Other types also total amounts per
            ' currency. Example: remise R1 has EUR 10 and 20, and remise R2 has EUR 5. The inner
            ' query gives (2, 30, EUR, R1) and (1, 5, EUR, R2). The outer query gives NBRM 2,
            ' NBTRS 3, TOTAL 35 and CURRENCY_AMOUNT EUR.
            If String.Compare(m_strVirType, "3") = 0 Then
                m_sql.Append(" SELECT count(*) AS NBRM, sum(TRS.NBTRSBYRM) AS NBTRS FROM ")
                m_sql.Append(" ( SELECT COUNT(*) AS NBTRSBYRM, VIR.IDREMISE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P WHERE VIR.IDBATCH = ")
                m_sql.Append(p_strIdBatch)
                m_sql.Append(" AND VIR.IDTRSVIR = P.IDTRSVIR GROUP BY VIR.IDREMISE ) TRS ")
            Else
                m_sql.Append(" SELECT count(*) AS NBRM, sum(TRS.NBTRSBYRM) AS NBTRS, sum(TRS.TOTALBYRM) AS TOTAL, TRS.CURRENCY_AMOUNT  FROM ")
                m_sql.Append(" ( SELECT COUNT(*) AS NBTRSBYRM, SUM(AMOUNT) AS TOTALBYRM, VIR.CURRENCY_AMOUNT, VIR.IDREMISE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P WHERE VIR.IDBATCH = ")
                m_sql.Append(p_strIdBatch)
                m_sql.Append(" AND VIR.IDTRSVIR = P.IDTRSVIR GROUP BY VIR.CURRENCY_AMOUNT, VIR.IDREMISE ) TRS GROUP BY TRS.CURRENCY_AMOUNT")
            End If
            m_cmdExec.CommandText = m_sql.ToString
            m_rs = m_cmdExec.Execute

            m_xmlDom.Append("<resume>")
            ' Only the first row is read. In the non-"3" query each currency forms its own row.
            ' With no matching transactions, that grouped query returns no rows and `<resume>`
            ' stays empty. The type "3" query has no outer GROUP BY, so it returns one row with
            ' NBRM 0.
            If Not m_rs.EOF Then
                m_xmlDom.Append("<nbrm>")
                ' `Append(Object)` writes the value's text form. A DBNull, such as the SUM over no
                ' rows, writes nothing.
                m_xmlDom.Append(m_rs.Fields("NBRM").Value)
                m_xmlDom.Append("</nbrm>")
                m_xmlDom.Append("<nbtrs>")
                m_xmlDom.Append(m_rs.Fields("NBTRS").Value)
                m_xmlDom.Append("</nbtrs>")
                If String.Compare(m_strVirType, "3") <> 0 Then
                    m_xmlDom.Append("<sum>")
                    ' The total is converted with `AmountToDbl` and rounded to 3 decimals by
                    ' `Math.Round`, which by default rounds midpoints to even. It is then
                    ' formatted with `FormatISOAmount` together with the currency code.
                    m_xmlDom.Append(MyBase.FormatISOAmount(m_rs.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(MyBase.AmountToDbl(m_rs.Fields("TOTAL").Value.ToString()), 3)))
                    m_xmlDom.Append("</sum>")
                    m_xmlDom.Append("<cur>")
                    m_xmlDom.Append(m_rs.Fields("CURRENCY_AMOUNT").Value.ToString())
                    m_xmlDom.Append("</cur>")
                End If
            End If
            m_xmlDom.Append("</resume>")
            m_rs = Nothing

            m_cmdExec = Nothing
            ' Rolling back only closes the read transaction. The connection is then closed and the
            ' built text becomes the return value.
            m_cnADO.RollbackTrans()
            m_cnADO.Close()

            m_cnADO = Nothing
            ImplPayResumeHstBatch = m_xmlDom.ToString()
        Catch e As Exception
            m_xmlDom = Nothing
            ' `FreeDbContext` receives whatever state the failure left: the recordset, the
            ' command, the connection and the transaction level.
            FreeDbContext(m_rs, m_cmdExec, m_cnADO, m_lngTransaction)
            ' `WriteStackTrace` lives outside this method. The first error raised through it
            ' carries the stack trace inside an XML comment. After the flag is set, later errors
            ' carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26009]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[26009]" & e.Message)
            End If
        Finally
            ' The `Finally` block runs on both paths and drops the SQL builder and the type
            ' string.
            m_sql = Nothing
            m_strVirType = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the batch summary, but for a single remise. The result has a `&lt;type&gt;`
    ''' element and a `&lt;resume&gt;` element holding only `&lt;nbtrs&gt;`, plus `&lt;sum&gt;` and
    ''' `&lt;cur&gt;` for types other than "3". Failures raise code `[26010]`.
    ''' </summary>
    Function ImplPayResumeHstRm(ByVal p_strIdRemise As String, ByVal p_strHstId As String) As String
        Dim m_cnADO As New ADODB.Connection
        Dim m_cmdExec As New ADODB.Command
        Dim m_rs As ADODB.Recordset = Nothing
        Dim m_xmlDom As New Text.StringBuilder("", 512)
        Dim m_sql As New Text.StringBuilder("", 1024)
        Dim m_lngTransaction As Integer = 0
        Dim m_strVirType As String = ""

        ImplPayResumeHstRm = ""

        Try
            Call InitCommand(m_cmdExec, True)
            m_cnADO.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If MyBase.Dsn_FiType = 1 Then
                m_cnADO.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            m_cnADO.Open(MyBase.Dsn_Fi)
            Call InitConnection(m_cnADO)
            m_cmdExec.ActiveConnection = m_cnADO
            m_lngTransaction = m_cnADO.BeginTrans
            'Test security
            Call m_TestSecurity(m_cmdExec, p_strHstId, "", "")
            p_strHstId = CLng(p_strHstId).ToString()
            ' The remise id is normalized like the history id, since both are concatenated into
            ' the SQL.
            p_strIdRemise = CLng(p_strIdRemise).ToString()

            ' ************************************************** 
            ' Getting vir_type 
            ' ************************************************** 
            If MyBase.Dsn_FiType = 1 Then
                m_sql.Append(" SELECT TOP 1 VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P ")
                m_sql.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR")
            ElseIf MyBase.Dsn_FiType = 2 Then
                m_sql.Append(" SELECT VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P ")
                m_sql.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR AND rownum = 1 ")
            End If
            m_cmdExec.CommandText = m_sql.ToString
            m_sql.Remove(0, m_sql.Length)
            m_rs = m_cmdExec.Execute
            If Not m_rs.EOF Then
                m_strVirType = m_rs.Fields("VIR_TYPE").Value.ToString()
            End If
            m_rs.Close()
            m_rs = Nothing

            ' ************************************************** 
            ' Obtention du resume de la remise
            ' ************************************************** 
            If String.Compare(m_strVirType, "3") = 0 Then
                ' With no GROUP BY, this count always returns one row: `<nbtrs>0</nbtrs>` when no
                ' transaction of the remise belongs to the history. The grouped query in the other
                ' branch returns no rows in that case, leaving `<resume>` empty.
                m_sql.Append(" SELECT count(*) AS NBTRS FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P WHERE VIR.IDREMISE = ")
                m_sql.Append(p_strIdRemise)
                m_sql.Append(" AND VIR.IDTRSVIR = P.IDTRSVIR ")
            Else
                m_sql.Append(" SELECT count(*) AS NBTRS, sum(VIR.AMOUNT) AS TOTAL, VIR.CURRENCY_AMOUNT  FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_sql.Append(p_strHstId)
                m_sql.Append(") P WHERE VIR.IDREMISE = ")
                m_sql.Append(p_strIdRemise)
                m_sql.Append(" AND VIR.IDTRSVIR = P.IDTRSVIR GROUP BY VIR.CURRENCY_AMOUNT")
            End If
            m_cmdExec.CommandText = m_sql.ToString
            m_rs = m_cmdExec.Execute

            ' The type is appended only after the summary query has run, but the output order is
            ' the same as in the batch summary: type first, then resume.
            m_xmlDom.Append("<type>")
            m_xmlDom.Append(m_strVirType)
            m_xmlDom.Append("</type>")

            m_xmlDom.Append("<resume>")
            If Not m_rs.EOF Then
                m_xmlDom.Append("<nbtrs>")
                m_xmlDom.Append(m_rs.Fields("NBTRS").Value)
                m_xmlDom.Append("</nbtrs>")
                If String.Compare(m_strVirType, "3") <> 0 Then
                    m_xmlDom.Append("<sum>")
                    ' Only the first currency row is used, rounded to 3 decimals and formatted the
                    ' same way as the batch total.
                    m_xmlDom.Append(MyBase.FormatISOAmount(m_rs.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(MyBase.AmountToDbl(m_rs.Fields("TOTAL").Value.ToString()), 3)))
                    m_xmlDom.Append("</sum>")
                    m_xmlDom.Append("<cur>")
                    m_xmlDom.Append(m_rs.Fields("CURRENCY_AMOUNT").Value.ToString())
                    m_xmlDom.Append("</cur>")
                End If
            End If
            m_xmlDom.Append("</resume>")
            m_rs = Nothing

            m_cmdExec = Nothing
            m_cnADO.RollbackTrans()
            m_cnADO.Close()

            m_cnADO = Nothing
            ImplPayResumeHstRm = m_xmlDom.ToString()
        Catch e As Exception
            m_xmlDom = Nothing
            FreeDbContext(m_rs, m_cmdExec, m_cnADO, m_lngTransaction)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26010]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[26010]" & e.Message)
            End If
        Finally
            m_sql = Nothing
            m_strVirType = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every status row of one transaction, newest first, as
    ''' `&lt;strs&gt;&lt;row&gt;…&lt;/row&gt;&lt;/strs&gt;`. The transaction id is normalized and
    ''' concatenated into the SQL. The history id is bound as a parameter, so only rows of a
    ''' transaction linked to that history come back. Failures raise code `[26011]`.
    ''' </summary>
    Function ImplPayHstTrsStatusList(ByVal p_strIdTrs As String, ByVal p_strHstId As String) As String
        Dim m_cnADO As New ADODB.Connection
        Dim m_cmdExec As New ADODB.Command
        Dim m_rs As ADODB.Recordset = Nothing
        Dim m_xmlDom As New Text.StringBuilder("", 512)
        Dim m_sql As New Text.StringBuilder("", 1024)
        Dim m_lngTransaction As Integer = 0
        Dim m_strDate As String
        Dim m_intStatus As Integer
        Dim m_strCause As String = Nothing

        ImplPayHstTrsStatusList = ""

        Try
            Call InitCommand(m_cmdExec, True)
            m_cnADO.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If MyBase.Dsn_FiType = 1 Then
                m_cnADO.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            m_cnADO.Open(MyBase.Dsn_Fi)
            Call InitConnection(m_cnADO)
            m_cmdExec.ActiveConnection = m_cnADO
            m_lngTransaction = m_cnADO.BeginTrans
            'Test security
            Call m_TestSecurity(m_cmdExec, p_strHstId, "", "")
            ' Only the transaction id is normalized here. The history id is never concatenated; it
            ' travels as a parameter.
            p_strIdTrs = CLng(p_strIdTrs).ToString()

            ' ************************************************** 
            ' Obtention de la liste des status d'une transaction
            ' ************************************************** 
            m_sql.Append(" SELECT STATUS,STATUS_DATE,STATUS_FULLVUNAME,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,CAUSE,IDCAUSE from STATUS_VIR where IDTRSVIR=")
            m_sql.Append(p_strIdTrs)
            ' Only a transaction of the history the security test passed.
            m_sql.Append(" AND IDTRSVIR IN (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ?)")
            ' Type 131 is ADO's `adNumeric`. The parameter binds by position to the single `?` in
            ' the SQL, so it must be appended before the command executes.
            m_cmdExec.Parameters.Append(m_cmdExec.CreateParameter("IDFIC", 131, ParameterDirectionEnum.adParamInput, , p_strHstId))
            m_sql.Append(" ORDER BY STATUS_DATE DESC")
            m_cmdExec.CommandText = m_sql.ToString
            m_rs = m_cmdExec.Execute

            m_xmlDom.Append("<strs>")
            While Not m_rs.EOF
                ' The status is kept as an integer for the 3001–3009 range test on the cause
                ' below. A null STATUS makes `CInt` throw.
                m_intStatus = CInt(m_rs.Fields("STATUS").Value)

                m_xmlDom.Append("<row>")
                m_xmlDom.Append("<status>")
                m_xmlDom.Append(m_rs.Fields("STATUS").Value)
                m_xmlDom.Append("</status>")

                ' LCID 1033 gets month-first dates; every other locale gets day-first. In a .NET
                ' custom format, `/` and `:` print the current culture's date and time separators,
                ' not always literal slashes and colons.
                If GetThreadLocale() = 1033 Then
                    m_strDate = CType(m_rs.Fields("STATUS_DATE").Value, Date).ToString("MM/dd/yyyy HH:mm:ss")
                Else
                    m_strDate = CType(m_rs.Fields("STATUS_DATE").Value, Date).ToString("dd/MM/yyyy HH:mm:ss")
                End If
                m_xmlDom.Append("<status_date>")
                m_xmlDom.Append(m_strDate)
                m_xmlDom.Append("</status_date>")
                ' CDATA keeps markup characters in the name from breaking the XML.
                m_xmlDom.Append("<status_fullvuname><![CDATA[")
                m_xmlDom.Append(m_rs.Fields("STATUS_FULLVUNAME").Value)
                m_xmlDom.Append("]]></status_fullvuname>")
                ' The operation date is printed without a time. A null date still emits an empty
                ' `<op_date>` so each row keeps the same elements.
                If m_rs.Fields("OP_DATE").Value IsNot DBNull.Value Then
                    If GetThreadLocale() = 1033 Then
                        m_strDate = CType(m_rs.Fields("OP_DATE").Value, Date).ToString("MM/dd/yyyy")
                    Else
                        m_strDate = CType(m_rs.Fields("OP_DATE").Value, Date).ToString("dd/MM/yyyy")
                    End If
                    m_xmlDom.Append("<op_date>")
                    m_xmlDom.Append(m_strDate)
                    m_xmlDom.Append("</op_date>")
                Else
                    m_xmlDom.Append("<op_date></op_date>")
                End If

                ' There are three cases. With an amount and a currency, the amount is rounded and
                ' formatted. With an amount but no currency, the raw value is printed beside an
                ' empty `<currency_amount>`. With no amount, only an empty `<amount>` is written
                ' and `<currency_amount>` is omitted.
                If m_rs.Fields("AMOUNT").Value IsNot DBNull.Value Then
                    If m_rs.Fields("CURRENCY_AMOUNT").Value IsNot DBNull.Value Then
                        m_xmlDom.Append("<amount>")
                        m_xmlDom.Append(MyBase.FormatISOAmount(m_rs.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(MyBase.AmountToDbl(m_rs.Fields("AMOUNT").Value.ToString()), 3)))
                        m_xmlDom.Append("</amount>")
                        m_xmlDom.Append("<currency_amount>")
                        m_xmlDom.Append(m_rs.Fields("CURRENCY_AMOUNT").Value)
                        m_xmlDom.Append("</currency_amount>")
                    Else
                        m_xmlDom.Append("<amount>")
                        m_xmlDom.Append(m_rs.Fields("AMOUNT").Value)
                        m_xmlDom.Append("</amount>")
                        m_xmlDom.Append("<currency_amount></currency_amount>")
                    End If
                Else
                    m_xmlDom.Append("<amount></amount>")
                End If

                m_xmlDom.Append("<acct_from>")
                m_xmlDom.Append(m_rs.Fields("ACCT_FROM").Value)
                m_xmlDom.Append("</acct_from>")

                If m_rs.Fields("CAUSE").Value IsNot DBNull.Value Then
                    ' For statuses 3001 through 3009, the cause is rewritten and then passed
                    ' through `TranslateCause`. Other statuses print the raw cause.
                    If m_intStatus >= 3001 AndAlso m_intStatus <= 3009 Then
                        m_strCause = m_rs.Fields("CAUSE").Value.ToString()

                        ' Only the first matching prefix is handled, but `Replace` changes every
                        ' occurrence of it. For example, "MT010 x MT010" becomes "SWIFT x SWIFT",
                        ' and "ACK SWIFT rejected" becomes "SWIFT rejected".
                        If m_strCause.StartsWith("ACK SWIFT") Then
                            m_strCause = m_strCause.Replace("ACK SWIFT", "SWIFT")
                        ElseIf m_strCause.StartsWith("MT010") Then
                            m_strCause = m_strCause.Replace("MT010", "SWIFT")
                        ElseIf m_strCause.StartsWith("MT011") Then
                            m_strCause = m_strCause.Replace("MT011", "SWIFT")
                        ElseIf m_strCause.StartsWith("MT019") Then
                            m_strCause = m_strCause.Replace("MT019", "SWIFT")
                        End If
                        m_xmlDom.Append("<cause><![CDATA[")
                        m_xmlDom.Append(MyBase.TranslateCause(m_strCause))
                        m_xmlDom.Append("]]></cause>")
                    Else
                        m_xmlDom.Append("<cause><![CDATA[")
                        m_xmlDom.Append(m_rs.Fields("CAUSE").Value)
                        m_xmlDom.Append("]]></cause>")
                    End If
                Else
                    m_xmlDom.Append("<cause><![CDATA[]]></cause>")
                End If

                m_xmlDom.Append("<idcause>")
                ' A null IDCAUSE yields an empty `<idcause>`.
                m_xmlDom.Append(m_rs.Fields("IDCAUSE").Value)
                m_xmlDom.Append("</idcause>")

                m_xmlDom.Append("</row>")
                ' Without `MoveNext` the loop would never reach EOF.
                m_rs.MoveNext()
            End While

            m_xmlDom.Append("</strs>")
            m_rs = Nothing

            m_cmdExec = Nothing
            ' The read transaction is rolled back and closed before the text is returned.
            m_cnADO.RollbackTrans()
            m_cnADO.Close()

            m_cnADO = Nothing
            ImplPayHstTrsStatusList = m_xmlDom.ToString()
        Catch e As Exception
            m_xmlDom = Nothing
            FreeDbContext(m_rs, m_cmdExec, m_cnADO, m_lngTransaction)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26011]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[26011]" & e.Message)
            End If
        Finally
            m_sql = Nothing
            m_strCause = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a page of the batches that hold transactions of history `p_strHstId`, filtered to
    ''' the IMPTYPE matching the transfer type of one linked transaction. A count query goes through
    ''' `GetPagination`, whose output follows `&lt;type&gt;`. The list query is then sliced to the
    ''' requested page and written as `&lt;hstbatch&gt;` rows. Failures raise code `[26012]`.
    ''' </summary>
    Function ImplPayBatchHstList(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strHstId As String, ByVal p_strWhere As String) As String
        Dim m_xmlDom As New Text.StringBuilder("", 4096)
        Dim m_CTools As New COMMONPAY.TOOLS()
        Dim m_cnADO As New ADODB.Connection
        Dim m_cmdExec As New ADODB.Command
        Dim m_rs As ADODB.Recordset = Nothing
        ' This is filled by `GetRows`, whose array is indexed (field, row). The field indexes
        ' follow the SELECT order of the list query.
        Dim m_res As Array
        Dim m_intCpt As Integer
        Dim m_strSQLCount As New Text.StringBuilder("", 2048)
        Dim m_strSqlWhere As New Text.StringBuilder("", 128)
        Dim m_strSql As New Text.StringBuilder("", 2048)
        Dim m_lngTransaction As Integer = 0
        Dim m_strVirType As String = ""
        Dim m_strImptype As String = ""

        ImplPayBatchHstList = ""

        Try
            Call InitCommand(m_cmdExec, True)
            m_cnADO.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If MyBase.Dsn_FiType = 1 Then
                m_cnADO.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            m_cnADO.Open(MyBase.Dsn_Fi)
            Call InitConnection(m_cnADO)
            m_cmdExec.ActiveConnection = m_cnADO
            m_lngTransaction = m_cnADO.BeginTrans
            'Test security
            Call m_TestSecurity(m_cmdExec, p_strHstId, "", "")
            p_strHstId = CLng(p_strHstId).ToString()

            ' ************************************************** 
            ' Getting vir_type 
            ' ************************************************** 
            If MyBase.Dsn_FiType = 1 Then
                m_strSql.Append(" SELECT TOP 1 VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_strSql.Append(p_strHstId)
                m_strSql.Append(") P ")
                m_strSql.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR")
            ElseIf MyBase.Dsn_FiType = 2 Then
                m_strSql.Append(" SELECT VIR_TYPE FROM VIR,(SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
                m_strSql.Append(p_strHstId)
                m_strSql.Append(") P ")
                m_strSql.Append(" WHERE P.IDTRSVIR = VIR.IDTRSVIR AND rownum = 1 ")
            End If
            m_cmdExec.CommandText = m_strSql.ToString
            m_strSql.Remove(0, m_strSql.Length)
            m_rs = m_cmdExec.Execute
            If Not m_rs.EOF Then
                m_strVirType = m_rs.Fields("VIR_TYPE").Value.ToString()
            End If
            m_rs.Close()
            m_rs = Nothing

            ' ************************************************** 
            ' Obtention de la liste des batch
            ' ************************************************** 
            m_xmlDom.Append("<type>")
            m_xmlDom.Append(m_strVirType)
            m_xmlDom.Append("</type>")

            ' Types "1" through "6" map to IMPTYPE codes. Any other type leaves the code "", so
            ' the filter becomes `IMPTYPE = ''`.
            If String.Compare(m_strVirType, "1") = 0 Then
                m_strImptype = "vts"
            ElseIf String.Compare(m_strVirType, "2") = 0 Then
                m_strImptype = "vdom"
            ElseIf String.Compare(m_strVirType, "3") = 0 Then
                m_strImptype = "vint"
            ElseIf String.Compare(m_strVirType, "4") = 0 Then
                m_strImptype = "vcom"
            ElseIf String.Compare(m_strVirType, "5") = 0 Then
                m_strImptype = "chq"
            ElseIf String.Compare(m_strVirType, "6") = 0 Then
                m_strImptype = "prelev"
            End If

            ' One filter text feeds both the count query and the list query, so the pagination
            ' total matches the listed rows. `p_strWhere` is appended verbatim after the IMPTYPE
            ' condition, so it must start with its own connector, such as AND.
            m_strSqlWhere.Append(" AND IMPTYPE = '")
            m_strSqlWhere.Append(m_strImptype)
            m_strSqlWhere.Append("'")
            If Not String.IsNullOrEmpty(p_strWhere) Then
                m_strSqlWhere.Append(p_strWhere)
            End If

            ' The count is over distinct batches reached from the history through PAYCORRID and
            ' VIR, giving one batch per count no matter how many of its transactions are linked.
            m_strSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM PAYBATCH,( SELECT distinct IDBATCH FROM VIR, (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
            m_strSQLCount.Append(p_strHstId)
            m_strSQLCount.Append(") P WHERE VIR.IDTRSVIR=P.IDTRSVIR) B WHERE B.IDBATCH=PAYBATCH.IDBATCH ")
            m_strSQLCount.Append(m_strSqlWhere.ToString())

            ' The LEFT OUTER JOIN keeps batches that have no type-0 AP execution row. Their H
            ' columns come back null. Field indexes: 0 IDBATCH, 1 APP_DESC, 2 IMPLEVEL, 3 STATUS,
            ' 4 IMPTYPE, 5 DATATYPE, 6 IDAP, 7 H.STATUS, 8 ISLOCKBY.
            m_strSql.Append("SELECT PAYBATCH.IDBATCH,PAYBATCH.APP_DESC,PAYBATCH.IMPLEVEL,PAYBATCH.STATUS,PAYBATCH.IMPTYPE,H.DATATYPE,H.IDAP,H.STATUS,H.ISLOCKBY FROM ( SELECT distinct IDBATCH FROM VIR, (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
            m_strSql.Append(p_strHstId)
            m_strSql.Append(") P WHERE VIR.IDTRSVIR=P.IDTRSVIR) B,PAYBATCH ")
            m_strSql.Append("LEFT OUTER JOIN (SELECT PAYBATCH.IDBATCH,AP.DATATYPE,PAYBATCH.APP_DESC,PAYBATCH.APP_ORI,AP.IDAP,AP_EXEC.STATUS,AP_EXEC.ISLOCKBY FROM PAYBATCH,AP,AP_EXEC WHERE AP.IDAP = AP_EXEC.IDAP AND PAYBATCH.IDBATCH = AP_EXEC.IDBATCH AND AP.APTYPE = 0) H ON H.IDBATCH = PAYBATCH.IDBATCH ")
            m_strSql.Append(" WHERE B.IDBATCH=PAYBATCH.IDBATCH ")
            m_strSql.Append(m_strSqlWhere.ToString())
            m_strSql.Append(" ORDER BY PAYBATCH.IDBATCH DESC ")

            ' `GetPagination` is handed the count SQL and the same command object. The list
            ' query's `CommandText` is assigned only after it returns.
            m_xmlDom.Append(m_CTools.GetPagination(p_strCurrentPage, p_strPageSize, m_strSQLCount.ToString(), m_cmdExec, ""))

            m_cmdExec.CommandText = m_strSql.ToString
            m_strSql.Remove(0, m_strSql.Length)
            m_rs = m_cmdExec.Execute
            If Not m_rs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' The page number is 1-based. Page 3 with size 20 skips 40 rows, and
                    ' `GetRows(20)` then reads up to 20 rows. A page past the end yields an empty
                    ' 0×0 array and an empty `<hstbatch>`. An empty page number reads the first
                    ' page. The page size must parse as an integer, or `CType` throws.
                    m_rs.Move((CType(p_strCurrentPage, Integer) - 1) * CType(p_strPageSize, Integer))
                    If Not m_rs.EOF Then
                        m_res = m_rs.GetRows(CType(p_strPageSize, Integer))
                    Else
                        m_res = Array.CreateInstance(GetType(System.String), 0, 0)
                    End If
                Else
                    m_res = m_rs.GetRows(CType(p_strPageSize, Integer))
                End If
                m_rs.Close()
                m_rs = Nothing

                m_xmlDom.Append("<hstbatch>")
                ' Dimension 1 of the `GetRows` array is the row index, so this loops once per
                ' fetched batch.
                For m_intCpt = 0 To m_res.GetLength(1) - 1
                    m_xmlDom.Append("<row>")
                    m_xmlDom.Append("<idbatch>")
                    m_xmlDom.Append(m_res.GetValue(0, m_intCpt).ToString())
                    m_xmlDom.Append("</idbatch>")
                    m_xmlDom.Append("<app_desc><![CDATA[")
                    m_xmlDom.Append(m_res.GetValue(1, m_intCpt).ToString())
                    m_xmlDom.Append("]]></app_desc>")
                    m_xmlDom.Append("<imptype>")
                    ' IMPTYPE is the only column trimmed of surrounding spaces before output.
                    m_xmlDom.Append(m_res.GetValue(4, m_intCpt).ToString().Trim())
                    m_xmlDom.Append("</imptype>")
                    m_xmlDom.Append("<level>")
                    m_xmlDom.Append(m_res.GetValue(2, m_intCpt).ToString())
                    m_xmlDom.Append("</level>")
                    ' The first `<s>` is the batch status. The `<s>` inside `<hstap>` is the AP
                    ' execution status.
                    m_xmlDom.Append("<s>")
                    m_xmlDom.Append(m_res.GetValue(3, m_intCpt).ToString())
                    m_xmlDom.Append("</s>")
                    m_xmlDom.Append("<hstap>")
                    m_xmlDom.Append("<datatype>")
                    ' For batches without an AP execution row, these columns are DBNull, whose
                    ' text form is "", so the `<hstap>` children come out empty.
                    m_xmlDom.Append(m_res.GetValue(5, m_intCpt).ToString())
                    m_xmlDom.Append("</datatype>")
                    m_xmlDom.Append("<idap>")
                    m_xmlDom.Append(m_res.GetValue(6, m_intCpt).ToString())
                    m_xmlDom.Append("</idap>")
                    m_xmlDom.Append("<s>")
                    m_xmlDom.Append(m_res.GetValue(7, m_intCpt).ToString())
                    m_xmlDom.Append("</s>")
                    m_xmlDom.Append("<b>")
                    m_xmlDom.Append(m_res.GetValue(8, m_intCpt).ToString())
                    m_xmlDom.Append("</b>")
                    m_xmlDom.Append("</hstap>")
                    m_xmlDom.Append("</row>")
                Next
                m_xmlDom.Append("</hstbatch>")
            Else
                ' When no batch matches, no `<hstbatch>` element is written at all. Only the type
                ' and the pagination output are returned, unlike the empty `<hstbatch>` written
                ' for a page past the end.
                m_rs = Nothing
            End If

            m_cmdExec = Nothing
            ' The read transaction is rolled back, and the helpers are dropped before returning
            ' the text.
            m_cnADO.RollbackTrans()
            m_cnADO.Close()

            m_cnADO = Nothing
            m_strSQLCount = Nothing
            m_strSql = Nothing
            m_CTools = Nothing
            ImplPayBatchHstList = m_xmlDom.ToString()
        Catch e As Exception
            m_strSQLCount = Nothing
            m_strSql = Nothing
            m_CTools = Nothing
            m_xmlDom = Nothing
            ' The builders and the tools object are dropped before `FreeDbContext` and the error
            ' report with code `[26012]`.
            FreeDbContext(m_rs, m_cmdExec, m_cnADO, m_lngTransaction)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26012]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[26012]" & e.Message)
            End If
        End Try
    End Function

End Class
