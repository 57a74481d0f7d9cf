Imports System
Imports System.Xml
Imports System.Text
Imports System.Collections
Imports ADODB
Imports System.Runtime.InteropServices

Imports commonpay
Imports COMMONWS
Imports COMMONTOOLS
Imports COMMONCRYPT


Partial Public Class ImplWMRPT
    Inherits BASE



    ''' <summary>
    ''' Appends one row element for each UTILS record matching p_strWhere to the caller's p_strXml.
    ''' It runs on the caller's command and therefore on the caller's open connection. The two audit
    ''' methods below call it last, after closing their own recordset, to attach user names to their
    ''' output. When no record matches, nothing is appended, so callers get no usrdata element at
    ''' all rather than an empty one.
    ''' </summary>
    Public Sub m_GetUserXmlData( _
        ByRef p_strXml As StringBuilder, _
        ByRef p_oCmd As ADODB.Command, _
        ByRef p_strWhere As StringBuilder)
        Dim l_oRs As Recordset = Nothing
        Dim l_strSql As StringBuilder = New StringBuilder("", 2048)

        Try

            l_strSql.Append(" SELECT UTILS.VUNAME,UTILS.NOM_UTIL,UTILS.PRENOM_UTIL")
            l_strSql.Append(" FROM UTILS WHERE ")
            ' p_strWhere is placed directly after WHERE with nothing before it, so it must be a
            ' complete condition. An empty builder leaves a bare WHERE, the query fails, and the
            ' Catch turns that into a [28016] error.
            l_strSql.Append(p_strWhere.ToString)
            ' Setting CommandText replaces whatever text the caller's command held; both callers
            ' have already executed their own queries by the time they call this.
            p_oCmd.CommandText = l_strSql.ToString
            l_oRs = p_oCmd.Execute()

            If (Not l_oRs.EOF) Then
                p_strXml.Append("<usrdata>")
                While Not l_oRs.EOF
                    p_strXml.Append("<row ")
                    p_strXml.Append("i=""")
                    ' VUNAME is trimmed, so leading and trailing spaces never reach the i
                    ' attribute; the two name fields below are appended untrimmed.
                    p_strXml.Append(l_oRs.Fields("VUNAME").Value.ToString.Trim)
                    p_strXml.Append(""">")

                    ' The names are wrapped in CDATA, so characters such as < or & in them need no
                    ' escaping.
                    p_strXml.Append("<n><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("NOM_UTIL").Value)
                    p_strXml.Append("]]></n>")

                    p_strXml.Append("<p><![CDATA[")
                    p_strXml.Append(l_oRs.Fields("PRENOM_UTIL").Value)
                    p_strXml.Append("]]></p>")

                    p_strXml.Append("</row>")
                    l_oRs.MoveNext()
                End While
                p_strXml.Append("</usrdata>")
            End If

            ' The recordset is closed on both paths, including when no row was found and nothing
            ' was appended.
            l_oRs.Close()
            l_oRs = Nothing

        Catch l_excep As Exception
            ' Only the recordset is released here, because the command and its connection belong
            ' to the caller, which frees them itself.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            ' WriteStackTrace is shared with the other methods shown here. Only the first error
            ' raised while it is False carries the stack trace inside an XML comment; every later
            ' error carries just the code and message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28016]" & l_excep.Message & "<!--" & l_excep.StackTrace & "-->")
            Else
                RaiseComException("[28016]" & l_excep.Message)
            End If

        Finally
            l_strSql = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns one page of VIR records joined to STATUS_VIR, limited to the current user's
    ''' entities, as an XML string. The string holds a lstfield header, the pagination output, a
    ''' lstusrtrn list whose col elements carry field ids, and optionally a usrdata list. The
    ''' columns come from model p_iModelId through m_GetField, the sort from p_strFieldId and
    ''' p_strOrderBy, and the filter from p_strWhere plus filter p_iFilterId. Errors are raised with
    ''' code [28014].
    ''' </summary>
    Public Function ImplAuditUsrPayTrs(ByVal p_strWhere As String, _
                                       ByVal p_strCurrentPage As String, _
                                       ByVal p_strPageSize As String, _
                                       ByVal p_strFieldId As String, _
                                       ByVal p_strOrderBy As String, _
                                       ByVal p_iFilterId As Integer, _
                                       ByVal p_iModelId As Integer) As String

        Dim l_strXml As StringBuilder = New StringBuilder("", 4096)

        ' Maps selected column names (keys) to field id strings (values). The row loop looks up
        ' ids by column name, and the sort block matches ids to recover the column name.
        Dim l_stlOrderedFldLst As Hashtable = New Hashtable(12)

        Dim l_strCountSql As StringBuilder = New StringBuilder("", 1024)
        Dim l_strRowsSql As StringBuilder = New StringBuilder("", 1024)
        Dim l_strWhereUser As StringBuilder = New StringBuilder("", 1024)
        Dim l_strSql As StringBuilder = New StringBuilder("", 1024)

        Dim l_oConn As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_oRs As Recordset = Nothing

        Dim i As Integer
        Dim l_bUserList As Boolean = False
        Dim l_ide As IDictionaryEnumerator = Nothing 

        Dim l_strFltrDat As New StringBuilder("", 512)

        ImplAuditUsrPayTrs = ""

        Try

            InitCommand(l_oCmd, True)


            ' Ouverture de la connexion
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            ' CursorLocation is set before Open so that the connection uses client-side cursors
            ' from the start.
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            ' Lecture d'un filtre paramétré
            If p_iFilterId > 0 Then
                ' FormatRequest fills l_strFltrDat from filter p_iFilterId. Its text is appended
                ' to p_strWhere, so the count query and the row query below both apply it.
                FormatRequest(l_oCmd, p_iFilterId, l_strFltrDat)
                p_strWhere = p_strWhere & l_strFltrDat.ToString
                ' Only this exact text, with the same case and spacing, is removed from the
                ' combined clause. Once a filter is applied, a caller's restriction written this
                ' way no longer limits VIR_TYPE to 0.
                p_strWhere = p_strWhere.Replace("AND VIR.VIR_TYPE in (0)", "")
            End If

            ' Doubling quotes lets the name sit inside the SQL string literals below; for example,
            ' a name a'b becomes a''b.
            Dim l_strUser As String = Replace(User_Name, "'", "''")

            'Permet de calculer le nombre total des éléments sélectionnés
            l_strCountSql.Append(" select count(*) AS NUMELMNT from VIR,STATUS_VIR,( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME")
            ' The derived table T gathers the VPNAME of each WMRIGHTENTITY linked to the user
            ' through WMRIGHTUSER, plus each non-null VCNAME, and UNION removes duplicates.
            ' Joining T on VIR.VPNAME keeps only VIR rows for those names, and because T holds
            ' each name once, no VIR row is repeated by the join.
            l_strCountSql.Append(" FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & l_strUser)
            l_strCountSql.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strCountSql.Append(" UNION SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '")
            l_strCountSql.Append(l_strUser & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strCountSql.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL ) T WHERE ")
            l_strCountSql.Append(" T.VPNAME = VIR.VPNAME")
            l_strCountSql.Append(" AND VIR.IDTRSVIR = STATUS_VIR.IDTRSVIR")
            ' p_strWhere is appended right after a join condition, so it must be empty or start
            ' with AND. The row query receives the same text, so the total count matches the rows
            ' listed.
            l_strCountSql.Append(p_strWhere)

            ' Bloc pour déterminer l'élément de tri
            ' ------------------------------------------------------------------------------------------
            If String.IsNullOrEmpty(p_strFieldId) Then
                ' With no field chosen, the header reports field 3005 descending, in step with the
                ' default ORDER BY VIR.IDTRSVIR DESC used below.
                l_strXml.Append("<lstfield filedid=""3005"" orderby=""desc"">")
            Else
                l_strXml.Append("<lstfield ")
                l_strXml.Append("filedid=""")
                ' Both attributes echo the caller's values as given; only the SQL sort direction
                ' below is restricted to asc or desc.
                l_strXml.Append(p_strFieldId)
                l_strXml.Append("""")
                l_strXml.Append(" orderby=""")
                l_strXml.Append(p_strOrderBy)
                l_strXml.Append(""">")
            End If
            ' ------------------------------------------------------------------------------------------
            ' FIN

            ' Nota : 08/10/2004
            ' 1) Collecte des infos pour remplir la liste des champs sur la troisième ligne du tableau
            ' 2) Renseigne la requête SQL avec les colonnes nécessaires à la construction du tableau
            ' 3) Renseigne la requête SQL avec les colonnes devant figurer dans le XML final
            m_GetField(l_stlOrderedFldLst, _
                       "HSTPAYTRS", _
                       p_iModelId.ToString, _
                       l_strXml, _
                       l_strRowsSql, _
                       l_oCmd)
            ' By this point m_GetField has written its entries inside lstfield, filled
            ' l_strRowsSql with the selected columns, and filled l_stlOrderedFldLst with their
            ' ids, so the checks below see the model's choices.
            l_strXml.Append("</lstfield>")

            ' On récupère aussi la devise pour pouvoir formater correctement
            ' le montant.
            If l_stlOrderedFldLst.ContainsValue("3004") Then
                ' The currency is selected only when the amount field is shown, so that each
                ' AMOUNT can be formatted with it; the column also comes out in every row under id
                ' 3004.1.
                l_strRowsSql.Append(",VIR.CURRENCY_AMOUNT")
                ' Hashtable.Add raises an error if the key already exists, for instance when the
                ' model already selects CURRENCY_AMOUNT; the Catch then reports it as a [28014]
                ' error.
                l_stlOrderedFldLst.Add("CURRENCY_AMOUNT", "3004.1")
            End If

            ' On récupère l'ID de la table principale.
            If Not l_stlOrderedFldLst.ContainsValue("3005") Then
                ' Each column added in these blocks gets a field id with a .1 suffix and is
                ' emitted in the rows like any other column. IDTRSVIR is added only when no
                ' selected column already has id 3005.
                l_strRowsSql.Append(",VIR.IDTRSVIR")
                l_stlOrderedFldLst.Add("IDTRSVIR", "3005.1")
            End If

            ' On récupère le VIR_TYPE pour savoir si c'est un VIR agrégé
            ' if then else sur le libellé
            If Not l_stlOrderedFldLst.ContainsValue("3010") Then
                ' The sort cases for ids 3000 and 3001 read VIR.VIR_TYPE directly in SQL, so they
                ' work whether or not this column is selected.
                l_strRowsSql.Append(",VIR.VIR_TYPE")
                l_stlOrderedFldLst.Add("VIR_TYPE", "3010.1")
            End If

            If Not l_stlOrderedFldLst.ContainsValue("3014") Then
                ' IDREMISE is added under 3014.1 only when no selected column already has id 3014.
                l_strRowsSql.Append(",VIR.IDREMISE")
                l_stlOrderedFldLst.Add("IDREMISE", "3014.1")
            End If

            ' Selecting field 3011 is what makes the method append the usrdata list after the
            ' rows.
            If l_stlOrderedFldLst.ContainsValue("3011") Then
                l_bUserList = True
            End If


            'Précise les champs qui seront sélectionnés
            l_strSql.Append(" select ")
            ' Each column added above begins with a comma, so this relies on m_GetField having
            ' placed at least one column first.
            l_strSql.Append(l_strRowsSql.ToString)

            'Précise la source des tables de référence
            l_strSql.Append(" from VIR,STATUS_VIR,( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME")
            l_strSql.Append(" FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & l_strUser)
            l_strSql.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strSql.Append(" UNION SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '")
            l_strSql.Append(l_strUser & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strSql.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL ) T WHERE ")
            l_strSql.Append(" T.VPNAME = VIR.VPNAME")
            l_strSql.Append(" AND VIR.IDTRSVIR = STATUS_VIR.IDTRSVIR")

            'Ajout de la clause suivant la recherche que l'on effectue.
            l_strSql.Append(p_strWhere)

            ' Sens du tri : seules les valeurs asc et desc sont acceptées.
            Dim l_strSortDir As String = ""
            ' String.Compare with True ignores case, so values such as "DESC" or "Asc" pass as
            ' written. Any other value leaves the direction empty, and the database's default
            ' ascending order applies.
            If String.Compare(p_strOrderBy, "asc", True) = 0 OrElse String.Compare(p_strOrderBy, "desc", True) = 0 Then
                l_strSortDir = p_strOrderBy
            End If

            ' Bloc de tri.
            ' ------------------------------------------------------------------------------------------
            If String.IsNullOrEmpty(p_strFieldId) Then
                l_strSql.Append(" order by VIR.IDTRSVIR DESC")
            Else
                ' An id that is not among the selected columns falls back to the default sort, so
                ' an unknown p_strFieldId never reaches the SQL text.
                If l_stlOrderedFldLst.ContainsValue(p_strFieldId) Then
                    ' Hashtable order is arbitrary, but only entries whose id equals p_strFieldId
                    ' add an ORDER BY, using the entry's key as the column name.
                    l_ide = l_stlOrderedFldLst.GetEnumerator
                    While l_ide.MoveNext
                        ' -- Test conditionnel uniquement sur la valeur de la table.
                        If String.Compare(l_ide.Value.ToString, p_strFieldId) = 0 Then
                            ' -- Tri sur la table de référence.
                            If ((String.Compare(p_strFieldId, "3002") = 0) OrElse _
                                (String.Compare(p_strFieldId, "3009") = 0) OrElse _
                                (String.Compare(p_strFieldId, "3011") = 0)) Then
                                ' Ids 3002, 3009 and 3011 sort on a STATUS_VIR column. For
                                ' example, a key K with direction desc gives " order by
                                ' STATUS_VIR.K desc".
                                l_strSql.Append(" order by STATUS_VIR.")
                                l_strSql.Append(l_ide.Key.ToString)
                                l_strSql.Append(" ")
                                l_strSql.Append(l_strSortDir)
                            Else
                                If String.Compare(p_strFieldId, "3000") = 0 Then
                                    l_strSql.Append(" order by ")
                                    ' For id 3000, rows with VIR_TYPE 6 all share a single space
                                    ' as their sort key, and every other row sorts by ACCT_FROM.
                                    l_strSql.Append("CASE WHEN VIR.VIR_TYPE = 6 THEN ' ' ELSE VIR.ACCT_FROM END ")
                                    l_strSql.Append(l_strSortDir)
                                Else
                                    If String.Compare(p_strFieldId, "3001") = 0 Then
                                        l_strSql.Append(" order by ")
                                        ' For id 3001, VIR_TYPE 6 rows sort by ACCT_FROM and the
                                        ' others by ACCT_TO, so each row sorts on one account
                                        ' column chosen per row.
                                        l_strSql.Append("CASE WHEN VIR.VIR_TYPE = 6 THEN VIR.ACCT_FROM ELSE VIR.ACCT_TO END ")
                                        l_strSql.Append(l_strSortDir)
                                    Else
                                        ' -- Tri sur la table principale.
                                        l_strSql.Append(" order by VIR.")
                                        ' Any other matched id sorts on the VIR column named by
                                        ' its key.
                                        l_strSql.Append(l_ide.Key.ToString)
                                        l_strSql.Append(" ")
                                        l_strSql.Append(l_strSortDir)
                                    End If
                                End If
                            End If
                        End If
                    End While
                Else
                    l_strSql.Append(" order by VIR.IDTRSVIR DESC")
                End If
            End If
            ' ------------------------------------------------------------------------------------------
            ' FIN

            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCountSql.ToString, l_oCmd, ""))

            ' The count query goes to GetPagination, and the full query goes to LimitSql with page
            ' size, current page and Dsn_FiType; the text LimitSql returns is what actually runs.
            l_oCmd.CommandText = LimitSql(l_strSql.ToString, p_strPageSize, p_strCurrentPage, Dsn_FiType)
            ' CommandText keeps its own copy of the text, so the builder can be emptied right
            ' away.
            l_strSql.Remove(0, l_strSql.Length)

            l_oRs = l_oCmd.Execute()

            ' Encapsule les lignes retournées dans la balise <lstusrtrn></lstusrtrn>
            If (Not l_oRs.EOF) Then
                l_strXml.Append("<lstusrtrn>")

                '        <!-- 1er fil -->
                '        <LstUsrTrn>
                '            <Row>
                '                <Col i="3000">
                '                    <![CDATA[ ]]>
                '                </Col>
                '                ....
                '                <Col i="3700">
                '                    <![CDATA[]]>
                '                </Col>
                '            </Row>
                '        </LstUsrTrn>

                While Not l_oRs.EOF
                    l_strXml.Append("<row>")

                    ' Each returned field becomes one col element whose i is the field id looked
                    ' up by column name. A name missing from the table yields an empty i, and a
                    ' field named SQLROWNUM gives no element at all.
                    For i = 0 To l_oRs.Fields.Count - 1
                        If (String.Compare(l_oRs.Fields(i).Name, "AMOUNT") = 0) Then
                            ' A null AMOUNT gives an empty CDATA section instead of going through
                            ' the amount conversion.
                            If (l_oRs.Fields("AMOUNT").Value Is System.DBNull.Value) Then
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                l_strXml.Append("""><![CDATA[")
                                l_strXml.Append("]]></col>")
                            Else
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                l_strXml.Append("""><![CDATA[")
                                ' The amount is converted by AmountToDbl, rounded to 3 decimals
                                ' (12.34567 becomes 12.346), and formatted by FormatISOAmount with
                                ' the row's CURRENCY_AMOUNT value.
                                l_strXml.Append(FormatISOAmount(l_oRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_oRs.Fields(i).Value.ToString), 3)))
                                l_strXml.Append("]]></col>")
                            End If
                        Else

                            If (String.Compare(l_oRs.Fields(i).Name, "OP_DATE") = 0) Then
                                If (l_oRs.Fields(i).Value Is System.DBNull.Value) Then
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                    l_strXml.Append("""><![CDATA[")
                                    l_strXml.Append("]]></col>")
                                Else
                                    ' GetThreadLocale decides the order of day and month: when it
                                    ' returns 1033 the month comes first, otherwise the day comes
                                    ' first.
                                    If GetThreadLocale() = 1033 Then
                                        l_strXml.Append("<col i=""")
                                        l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                        l_strXml.Append("""><![CDATA[")
                                        ' The value goes through ToString and then DateTime.Parse,
                                        ' so it must be text the current culture can read back;
                                        ' OP_DATE keeps only the date part.
                                        l_strXml.Append(DateTime.Parse(l_oRs.Fields(i).Value.ToString).ToString("MM/dd/yyyy"))
                                    Else
                                        l_strXml.Append("<col i=""")
                                        l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                        l_strXml.Append("""><![CDATA[")
                                        l_strXml.Append(DateTime.Parse(l_oRs.Fields(i).Value.ToString).ToString("dd/MM/yyyy"))
                                    End If
                                    l_strXml.Append("]]></col>")
                                End If
                            Else

                                If (String.Compare(l_oRs.Fields(i).Name, "STATUS_DATE") = 0) Then
                                    If (l_oRs.Fields(i).Value Is System.DBNull.Value) Then
                                        l_strXml.Append("<col i=""")
                                        l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                        l_strXml.Append("""><![CDATA[")
                                        l_strXml.Append("]]></col>")
                                    Else
                                        If GetThreadLocale() = 1033 Then
                                            l_strXml.Append("<col i=""")
                                            l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                            l_strXml.Append("""><![CDATA[")
                                            ' STATUS_DATE also keeps the time, written on a
                                            ' 24-hour clock with seconds.
                                            l_strXml.Append(DateTime.Parse(l_oRs.Fields(i).Value.ToString).ToString("MM/dd/yyyy HH:mm:ss"))
                                        Else
                                            l_strXml.Append("<col i=""")
                                            l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                            l_strXml.Append("""><![CDATA[")
                                            l_strXml.Append(DateTime.Parse(l_oRs.Fields(i).Value.ToString).ToString("dd/MM/yyyy HH:mm:ss"))
                                        End If
                                        l_strXml.Append("]]></col>")
                                    End If
                                Else
                                    If (String.Compare(l_oRs.Fields(i).Name, "SQLROWNUM") <> 0) Then
                                        l_strXml.Append("<col i=""")
                                        l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                        l_strXml.Append("""><![CDATA[")
                                        ' Other values are written through ToString, so a database
                                        ' null becomes an empty section and no other formatting is
                                        ' applied.
                                        l_strXml.Append(l_oRs.Fields(i).Value.ToString)
                                        l_strXml.Append("]]></col>")
                                    End If
                                End If
                            End If
                        End If
                    Next

                    l_strXml.Append("</row>")
                    l_oRs.MoveNext()
                End While
                l_strXml.Append("</lstusrtrn>")
            End If

            ' This point is reached with or without rows. When there are none, no lstusrtrn
            ' element is written, and the pagination output is followed directly by the optional
            ' user list.
            l_oRs.Close()
            l_oRs = Nothing


            If l_bUserList Then

                ' This subquery lists each STATUS_VUNAME in the user's scope without applying
                ' p_strWhere, so the user list covers all of the user's VIR statuses, not only the
                ' current filter or page.
                l_strWhereUser.Append(" UTILS.VUNAME IN (select DISTINCT STATUS_VIR.STATUS_VUNAME from VIR,STATUS_VIR,( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME")
                l_strWhereUser.Append(" FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & l_strUser)
                l_strWhereUser.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
                l_strWhereUser.Append(" UNION SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '")
                l_strWhereUser.Append(l_strUser & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
                l_strWhereUser.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL ) T WHERE ")
                l_strWhereUser.Append(" T.VPNAME = VIR.VPNAME")
                l_strWhereUser.Append(" AND VIR.IDTRSVIR = STATUS_VIR.IDTRSVIR)")

                ' m_GetUserXmlData reuses this command and its connection, which is why both are
                ' released only after it returns.
                m_GetUserXmlData(l_strXml, l_oCmd, l_strWhereUser)
            End If

            ' Libère elle avant la connexion pour éviter une erreur.
            l_oCmd = Nothing

            'Libère cet objet avant le Spcf et les infos AUDIT.
            l_oConn.Close()
            l_oConn = Nothing

            'Spcf, infos AUDIT, Encapsule les lignes retournées dans la balise <lstusrtrn></lstusrtrn>
            ImplAuditUsrPayTrs = l_strXml.ToString
            ' The result is assigned before Return, so the Finally block that clears the builders
            ' cannot change it.
            Return ImplAuditUsrPayTrs

        Catch l_excep As Exception
            ' Whichever step failed, the recordset, command and connection are released before the
            ' [28014] error is raised.
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28014]" & l_excep.Message & "<!--" & l_excep.StackTrace & "-->")
            Else
                RaiseComException("[28014]" & l_excep.Message)
            End If

        Finally
            ' These references are cleared on both success and failure; the returned string is
            ' separate from the builders.
            l_strCountSql = Nothing
            l_strWhereUser = Nothing
            l_stlOrderedFldLst = Nothing
            l_strRowsSql = Nothing
            l_ide = Nothing
            l_strFltrDat = Nothing
            l_strSql = Nothing
        End Try

    End Function


    ' ------------------------------------------------------------------------------------------------------------------------------
    ' Classe     : WMRPT
    ' Fonction   : ImplAuditUsrPayRm
    ' Paramètres : ByVal p_strWhere As String
    '              ByVal p_strCurrentPage As String
    '              ByVal p_strPageSize As String
    '              ByVal p_strFieldId As String
    '              ByVal p_strOrderBy As String
    '              ByVal p_iFilterId As Integer
    '              ByVal p_iModelId As Integer
    ' Retours    : String
    ' Description: Audit Usr Rm
    ' ------------------------------------------------------------------------------------------------------------------------------
    ' -- 18/06/2004
    ' -- 14/06/2005

    Public Function ImplAuditUsrPayRm(ByVal p_strWhere As String, _
                                      ByVal p_strCurrentPage As String, _
                                      ByVal p_strPageSize As String, _
                                      ByVal p_strFieldId As String, _
                                      ByVal p_strOrderBy As String, _
                                      ByVal p_iFilterId As Integer, _
                                      ByVal p_iModelId As Integer) As String

        ' Follows the same steps as ImplAuditUsrPayTrs, but over REMISE joined to STATUS_REMISE.
        ' It uses model HSTPAYRM, list element lstusrrm, default sort REMISE.IDREMISE DESC and
        ' error code [28015]. Only STATUS_DATE gets special formatting, and IDREMISE is the only
        ' column it may add to the model's selection.
        Dim l_strXml As StringBuilder = New StringBuilder("", 4096)

        Dim l_stlOrderedFldLst As Hashtable = New Hashtable(12)

        Dim l_strCountSql As StringBuilder = New StringBuilder("", 1024)
        Dim l_strRowsSql As StringBuilder = New StringBuilder("", 1024)
        Dim l_strWhereUser As StringBuilder = New StringBuilder("", 1024)
        Dim l_strSql As StringBuilder = New StringBuilder("", 1024)

        Dim l_oConn As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_oRs As Recordset = Nothing

        Dim i As Integer

        Dim l_bUserList As Boolean = False
        Dim l_ide As IDictionaryEnumerator = Nothing
        Dim l_strFltrDat As New StringBuilder("", 512)

        ImplAuditUsrPayRm = ""

        Try

            InitCommand(l_oCmd, True)


            ' Ouverture de la connexion
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(Dsn_Fi)
            InitConnection(l_oConn)
            l_oCmd.ActiveConnection = l_oConn

            ' Lecture d'un filtre paramétré
            If p_iFilterId > 0 Then
                ' Unlike the VIR listing, the combined clause is used as it is, with no text
                ' removed after the filter.
                FormatRequest(l_oCmd, p_iFilterId, l_strFltrDat)
                p_strWhere = p_strWhere & l_strFltrDat.ToString
            End If

            Dim l_strUser As String = Replace(User_Name, "'", "''")

            'Permet de calculer le nombre total des éléments sélectionnés
            l_strCountSql.Append(" select count(*) AS NUMELMNT from REMISE,STATUS_REMISE,( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME")
            ' T again holds the user's entity VPNAME and non-null VCNAME values, each once; here
            ' it limits REMISE rows through REMISE.VPNAME.
            l_strCountSql.Append(" FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & l_strUser)
            l_strCountSql.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strCountSql.Append(" UNION SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '")
            l_strCountSql.Append(l_strUser & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strCountSql.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL) T WHERE ")
            l_strCountSql.Append(" T.VPNAME = REMISE.VPNAME")
            l_strCountSql.Append(" AND REMISE.IDREMISE = STATUS_REMISE.IDREMISE")
            ' The same rule applies to p_strWhere: it must be empty or start with AND, and the
            ' count and row queries share it.
            l_strCountSql.Append(p_strWhere)

            ' Bloc pour déterminer l'élément de tri
            ' ------------------------------------------------------------------------------------------
            If String.IsNullOrEmpty(p_strFieldId) Then
                ' With no field chosen, the header reports field 3014 descending, in step with the
                ' default ORDER BY REMISE.IDREMISE DESC below.
                l_strXml.Append("<lstfield filedid=""3014"" orderby=""desc"">")
            Else
                l_strXml.Append("<lstfield ")
                l_strXml.Append("filedid=""")
                l_strXml.Append(p_strFieldId)
                l_strXml.Append("""")
                l_strXml.Append(" orderby=""")
                l_strXml.Append(p_strOrderBy)
                l_strXml.Append(""">")
            End If
            ' ------------------------------------------------------------------------------------------
            ' FIN

            ' Nota : 08/10/2004
            ' 1) Collecte des infos pour remplir la liste des champs sur la troisième ligne du tableau
            ' 2) Renseigne la requête SQL avec les colonnes nécessaires à la construction du tableau
            ' 3) Renseigne la requête SQL avec les colonnes devant figurer dans le XML final

            m_GetField(l_stlOrderedFldLst, _
                       "HSTPAYRM", _
                       p_iModelId.ToString, _
                       l_strXml, _
                       l_strRowsSql, _
                       l_oCmd)
            l_strXml.Append("</lstfield>")

            ' On récupère l'ID de la table principale.
            If Not l_stlOrderedFldLst.ContainsValue("3014") Then
                ' IDREMISE is added under 3014.1 only when no selected column has id 3014, so each
                ' row still carries its REMISE key.
                l_strRowsSql.Append(",REMISE.IDREMISE")
                l_stlOrderedFldLst.Add("IDREMISE", "3014.1")
            End If

            ' As in the VIR listing, selecting field 3011 adds the usrdata list, built here from
            ' STATUS_REMISE users.
            If l_stlOrderedFldLst.ContainsValue("3011") Then
                l_bUserList = True
            End If

            'Précise les champs qui seront sélectionnés

            l_strSql.Append(" select ")
            l_strSql.Append(l_strRowsSql.ToString)

            'Précise la source des tables de référence
            l_strSql.Append(" from REMISE,STATUS_REMISE,( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME")
            l_strSql.Append(" FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & l_strUser)
            l_strSql.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strSql.Append(" UNION SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '")
            l_strSql.Append(l_strUser & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
            l_strSql.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL ) T WHERE ")
            l_strSql.Append(" T.VPNAME = REMISE.VPNAME")
            l_strSql.Append(" AND REMISE.IDREMISE = STATUS_REMISE.IDREMISE")

            'Ajout de la clause suivant la recherche que l'on effectue.
            l_strSql.Append(p_strWhere)

            ' Sens du tri : seules les valeurs asc et desc sont acceptées.
            Dim l_strSortDir As String = ""
            ' Only asc or desc, in any case, reach the SQL; any other value leaves the direction
            ' empty and the default ascending order applies.
            If String.Compare(p_strOrderBy, "asc", True) = 0 OrElse String.Compare(p_strOrderBy, "desc", True) = 0 Then
                l_strSortDir = p_strOrderBy
            End If

            ' Bloc de tri.
            ' ------------------------------------------------------------------------------------------
            If String.IsNullOrEmpty(p_strFieldId) Then
                l_strSql.Append(" order by REMISE.IDREMISE DESC")
            Else
                ' An id absent from the selected columns falls back to the default IDREMISE DESC
                ' sort.
                If l_stlOrderedFldLst.ContainsValue(p_strFieldId) Then
                    l_ide = l_stlOrderedFldLst.GetEnumerator
                    While l_ide.MoveNext
                        ' -- Test conditionnel uniquement sur la valeur de la table.
                        If String.Compare(l_ide.Value.ToString, p_strFieldId) = 0 Then
                            ' -- Tri sur la table de référence.
                            If ((String.Compare(p_strFieldId, "3002") = 0) OrElse _
                                (String.Compare(p_strFieldId, "3009") = 0) OrElse _
                                (String.Compare(p_strFieldId, "3011") = 0)) Then
                                ' Ids 3002, 3009 and 3011 sort on the STATUS_REMISE column named
                                ' by the matching key.
                                l_strSql.Append(" order by STATUS_REMISE.")
                                l_strSql.Append(l_ide.Key.ToString)
                                l_strSql.Append(" ")
                                l_strSql.Append(l_strSortDir)
                            ElseIf String.Compare(p_strFieldId, "3012") = 0 Then
                                l_strSql.Append(" order by ")
                                ' For id 3012, each REMISE sorts by the DONORDRE of the VIR rows
                                ' whose IDREMISE matches it.
                                l_strSql.Append("(SELECT distinct(VIR.DONORDRE)FROM VIR WHERE VIR.IDREMISE = REMISE.IDREMISE) ")
                                l_strSql.Append(l_strSortDir)
                            ElseIf String.Compare(p_strFieldId, "3015") = 0 Then
                                l_strSql.Append(" order by ")
                                ' For id 3015, each REMISE sorts by the sum of its VIR amounts. A
                                ' REMISE with no VIR gets a NULL sum, placed wherever the database
                                ' orders NULLs.
                                l_strSql.Append("(SELECT SUM(VIR.AMOUNT)FROM VIR WHERE VIR.IDREMISE = REMISE.IDREMISE) ")
                                l_strSql.Append(l_strSortDir)
                            Else
                                ' -- Tri sur la table principale.
                                l_strSql.Append(" order by REMISE.")
                                l_strSql.Append(l_ide.Key.ToString)
                                l_strSql.Append(" ")
                                l_strSql.Append(l_strSortDir)
                            End If
                        End If
                    End While
                Else
                    l_strSql.Append(" order by REMISE.IDREMISE DESC")
                End If
            End If
            ' ------------------------------------------------------------------------------------------
            ' FIN

            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCountSql.ToString, l_oCmd, ""))

            ' Paging works as in the VIR listing: the count goes to GetPagination, and the text
            ' returned by LimitSql is what runs.
            l_oCmd.CommandText = LimitSql(l_strSql.ToString, p_strPageSize, p_strCurrentPage, Dsn_FiType)
            l_strSql.Remove(0, l_strSql.Length)

            l_oRs = l_oCmd.Execute()

            ' Encapsule les lignes retournées dans la balise <lstusrrm></lstusrrm>
            If (Not l_oRs.EOF) Then
                l_strXml.Append("<lstusrrm>")

                '    <LstUsrRm>
                '        <!-- 1er fil -->
                '        <Row>
                '            <Col i="3000">
                '                <![CDATA[ 02-04-104]]>
                '            </Col>
                '            ....
                '            <Col i="3500">
                '                <![CDATA[Originator]]>
                '            </Col>
                '        </Row>
                '    </LstUsrRm>

                While Not l_oRs.EOF
                    l_strXml.Append("<row>")

                    For i = 0 To l_oRs.Fields.Count - 1
                        ' Only STATUS_DATE is reformatted, with date and time in the locale's
                        ' order. Every other column except SQLROWNUM is written through ToString,
                        ' so nulls become empty sections and amounts stay unformatted.
                        If (String.Compare(l_oRs.Fields(i).Name, "STATUS_DATE") = 0) Then
                            If (l_oRs.Fields(i).Value Is System.DBNull.Value) Then
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                l_strXml.Append("""><![CDATA[")
                                l_strXml.Append("]]></col>")
                            Else
                                If GetThreadLocale() = 1033 Then
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                    l_strXml.Append("""><![CDATA[")
                                    l_strXml.Append(DateTime.Parse(l_oRs.Fields(i).Value.ToString).ToString("MM/dd/yyyy HH:mm:ss"))
                                Else
                                    l_strXml.Append("<col i=""")
                                    l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                    l_strXml.Append("""><![CDATA[")
                                    l_strXml.Append(DateTime.Parse(l_oRs.Fields(i).Value.ToString).ToString("dd/MM/yyyy HH:mm:ss"))
                                End If
                                l_strXml.Append("]]></col>")
                            End If
                        Else
                            If (String.Compare(l_oRs.Fields(i).Name, "SQLROWNUM") <> 0) Then
                                l_strXml.Append("<col i=""")
                                l_strXml.Append(l_stlOrderedFldLst(l_oRs.Fields(i).Name))
                                l_strXml.Append("""><![CDATA[")
                                l_strXml.Append(l_oRs.Fields(i).Value.ToString)
                                l_strXml.Append("]]></col>")
                            End If
                        End If
                    Next

                    '-----------------------------------------------
                    l_strXml.Append("</row>")
                    l_oRs.MoveNext()
                End While
                l_strXml.Append("</lstusrrm>")
            End If

            ' The recordset is closed whether or not rows were found; when there are none, no
            ' lstusrrm element is written.
            l_oRs.Close()
            l_oRs = Nothing

            '----------------------------------------------

            ' On récupère la liste des utilisateurs

            If l_bUserList Then
                ' This subquery ignores p_strWhere, so the list covers every STATUS_REMISE user in
                ' the current user's scope, not only the current filter or page.
                l_strWhereUser.Append(" UTILS.VUNAME IN ( select DISTINCT STATUS_REMISE.STATUS_VUNAME from REMISE,STATUS_REMISE,( SELECT distinct WMRIGHTENTITY.VPNAME AS VPNAME")
                l_strWhereUser.Append(" FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '" & l_strUser)
                l_strWhereUser.Append("' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
                l_strWhereUser.Append(" UNION SELECT distinct WMRIGHTENTITY.VCNAME AS VPNAME FROM WMRIGHTUSER,WMRIGHTENTITY WHERE WMRIGHTUSER.VUNAME = '")
                l_strWhereUser.Append(l_strUser & "' AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID")
                l_strWhereUser.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL ) T WHERE ")
                l_strWhereUser.Append(" T.VPNAME = REMISE.VPNAME")
                l_strWhereUser.Append(" AND REMISE.IDREMISE = STATUS_REMISE.IDREMISE)")

                ' This runs before the command and connection are released, because it executes on
                ' them.
                m_GetUserXmlData(l_strXml, l_oCmd, l_strWhereUser)
            End If


            ' Libère elle avant la connexion pour éviter une erreur.
            l_oCmd = Nothing

            'Libère cet objet avant le Spcf et les infos AUDIT.
            l_oConn.Close()
            l_oConn = Nothing

            'Spcf, infos AUDIT, Encapsule les lignes retournées dans la balise <lstusrrm></lstusrrm>
            ImplAuditUsrPayRm = l_strXml.ToString
            Return ImplAuditUsrPayRm

        Catch l_excep As Exception
            ' Whichever step failed, the recordset, command and connection are released before the
            ' [28015] error is raised.
            FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28015]" & l_excep.Message & "<!--" & l_excep.StackTrace & "-->")
            Else
                RaiseComException("[28015]" & l_excep.Message)
            End If

        Finally
            l_strCountSql = Nothing
            l_strWhereUser = Nothing
            l_stlOrderedFldLst = Nothing
            l_strRowsSql = Nothing
            l_ide = Nothing
            l_strFltrDat = Nothing
            l_strSql = Nothing
        End Try

    End Function

End Class
