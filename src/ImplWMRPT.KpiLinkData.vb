' Builds XML fragments for a report page from the current user's rights. ImplGetKpiData runs one
' COUNT query, picked by contract mode, direction and status, and wraps the number in a val
' element. ImplGetLinkData turns a link name into a row element: either a fixed javascript
' Redirect link, or, for CREAVIR and CREAPREL, a popup whose choice list m_CreaVirLink and
' m_CreaPrelLink read from VIR_TEMPLATE. Queries are built by concatenation, numbers through
' m_SqlNumber and quoted text through m_SqlText. Each failure raises a COM error with its own code
' from 28018 to 28021, and the shared WriteStackTrace flag adds a stack trace only while it is
' still false.
Imports COMMONPAY
Imports ADODB

Partial Public Class ImplWMRPT
    Inherits BASE

    ''' <summary>
    ''' Returns "&lt;val&gt;n&lt;/val&gt;", where n counts the rows visible to User_Name for the
    ''' given mode, direction and status; the three arguments are numeric strings, and p_strStatus
    ''' may be a comma list on the WMFILE path.
    ''' </summary>
    Public Function ImplGetKpiData(ByVal p_strContratMode As String, ByVal p_strContratSens As String, ByVal p_strStatus As String) As String
        Dim l_strOutPut As New System.Text.StringBuilder("", 4096)
        Dim l_strSQL As New System.Text.StringBuilder("", 1024)
        Dim l_clConn As ADODB.Connection = New ADODB.Connection
        Dim l_clCMD As ADODB.Command = New ADODB.Command
        Dim l_clRS As ADODB.Recordset = Nothing

        ' Stays empty unless every step below succeeds, because the result is assigned only after
        ' the recordset has been read.
        ImplGetKpiData = ""

        Try
            ' The command is prepared first and the cursor location is set before Open, because
            ' ADO applies it to recordsets opened later on that connection; InitConnection then
            ' runs on the open connection before the command is bound to it.
            InitCommand(l_clCMD, True)
            l_clConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_clConn.Open(DSN_FI)
            InitConnection(l_clConn)
            l_clCMD.ActiveConnection = l_clConn

            ' Only the exact triple "0", "1", "2" reads the transfer history table; any other
            ' combination, including Nothing in any argument, counts current rows in WMFILE
            ' instead.
            If String.Compare(p_strContratMode, "0") = 0 AndAlso String.Compare(p_strContratSens, "1") = 0 AndAlso String.Compare(p_strStatus, "2") = 0 Then

                ' Derived table T keeps the highest HSTID for each VPNAME, VCNAME, VFNAME and
                ' NOMDOM, and the join on HSTID counts just that latest row; for example, history
                ' rows 10 and 14 with the same four values count once, as row 14.
                l_strSQL.Append("SELECT COUNT(*) AS NUMELMNT FROM HST_TRF,WMRIGHTENTITY,(SELECT max(HST_TRF.HSTID) AS HSTID,HST_TRF.VPNAME,HST_TRF.VCNAME,HST_TRF.VFNAME,HST_TRF.NOMDOM FROM HST_TRF GROUP BY HST_TRF.VPNAME,HST_TRF.VCNAME,HST_TRF.VFNAME,HST_TRF.NOMDOM) T WHERE HST_TRF.HSTID = T.HSTID")
                ' HST_TRF names are cast to CHAR(8) before being compared with WMRIGHTENTITY; note
                ' that VFNAME is matched against VXNAME.
                l_strSQL.Append(" AND WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
                l_strSQL.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
                ' Both sides map NULL or '' to the marker '_TRUE_', so a right with no VCNAME
                ' matches a history row with no VCNAME, which plain equality would reject when
                ' either side is NULL.
                l_strSQL.Append(" AND CASE WHEN WMRIGHTENTITY.VCNAME IS NULL OR WMRIGHTENTITY.VCNAME = '' THEN '_TRUE_' ELSE WMRIGHTENTITY.VCNAME END = CASE WHEN HST_TRF.VCNAME IS NULL OR HST_TRF.VCNAME = '' THEN '_TRUE_' ELSE CAST(HST_TRF.VCNAME AS CHAR(8)) END ")
                l_strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
                l_strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
                ' On this path the inputs are exactly 0, 1 and 2, so m_SqlNumber returns them
                ' unchanged.
                l_strSQL.Append(" AND HST_TRF.MODETRF = ")
                l_strSQL.Append(m_SqlNumber(p_strContratMode))
                l_strSQL.Append(" AND HST_TRF.ACCES = ")
                l_strSQL.Append(m_SqlNumber(p_strContratSens))
                l_strSQL.Append(" AND HST_TRF.TYPE = ")
                l_strSQL.Append(m_SqlNumber(p_strStatus))
                ' Limits the count to rights entities that WMRIGHTUSER grants to the current user.
                l_strSQL.Append(" AND WMRIGHTENTITY.WMREID in ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
                l_strSQL.Append(m_SqlText(User_Name))
                l_strSQL.Append("' ) ")

            Else
                ' The user's WMREID list is joined as derived table T here, instead of the IN
                ' subquery used on the history path.
                l_strSQL.Append(" select count(*) AS NUMELMNT from WMFILE,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
                l_strSQL.Append(m_SqlText(User_Name))
                l_strSQL.Append("' ) T WHERE ")
                l_strSQL.Append(" WMRIGHTENTITY.VPNAME = WMFILE.VPNAME")
                l_strSQL.Append(" AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME")
                ' VCNAME uses plain equality on this path, so a file or right whose VCNAME is NULL
                ' never matches.
                l_strSQL.Append(" AND WMRIGHTENTITY.VCNAME = WMFILE.VCNAME")
                l_strSQL.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC")
                l_strSQL.Append(" AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE")
                l_strSQL.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
                l_strSQL.Append(" AND WMFILE.CONTRACTMODE = ")
                l_strSQL.Append(m_SqlNumber(p_strContratMode))
                l_strSQL.Append(" AND WMFILE.SENS = ")
                l_strSQL.Append(m_SqlNumber(p_strContratSens))

                ' Uses IN, so a comma list is accepted; for example, p_strStatus "1,3" becomes
                ' "WMFILE.STATUS in (1,3)".
                l_strSQL.Append(" AND WMFILE.STATUS in (")
                l_strSQL.Append(m_SqlNumber(p_strStatus))
                l_strSQL.Append(")")
            End If

            ' The text is copied into the command, and then the builder is emptied.
            l_clCMD.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)

            ' COUNT(*) without GROUP BY always returns exactly one row, so NUMELMNT is read
            ' without an EOF check; a count of 12 gives "<val>12</val>".
            l_clRS = l_clCMD.Execute()
            l_strOutPut.Append("<val>")
            l_strOutPut.Append(l_clRS.Fields("NUMELMNT").Value)
            l_strOutPut.Append("</val>")

            ' Closes the recordset and connection explicitly on success; on the error path,
            ' FreeDbContext releases them instead.
            l_clRS.Close()
            l_clRS = Nothing
            l_clCMD = Nothing
            l_clConn.Close()
            l_clConn = Nothing

            ImplGetKpiData = l_strOutPut.ToString
        Catch e As Exception
            ' Releases whatever was opened before the failure; l_clRS may still be Nothing if
            ' Execute was never reached.
            FreeDbContext(l_clRS, l_clCMD, l_clConn, 0)
            ' The first error while WriteStackTrace is false sets the flag and appends the stack
            ' trace inside an XML comment marker; errors after that carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28018]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[28018]" & e.Message)
            End If
        Finally
            ' Drops both builders whether the method succeeded or raised.
            l_strSQL = Nothing
            l_strOutPut = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps a link name to one "&lt;row i=name&gt;" element holding a link and a choice list, or to
    ''' an empty string for any name not handled below.
    ''' </summary>
    Public Function ImplGetLinkData(ByVal p_strLinkName As String) As String
        Dim l_strOutPut As New System.Text.StringBuilder("", 4096)

        ' A name matching no branch falls through every test, so the method returns this empty
        ' string.
        ImplGetLinkData = ""

        Try
            ' The comparison is case-sensitive, so "creavir" matches nothing; CREAVIR and CREAPREL
            ' query the database, and the other names emit a fixed row.
            If String.Compare(p_strLinkName, "CREAVIR") = 0 Then
                l_strOutPut.Append(m_CreaVirLink(p_strLinkName))
            ElseIf String.Compare(p_strLinkName, "CREAPREL") = 0 Then
                l_strOutPut.Append(m_CreaPrelLink(p_strLinkName))
            ElseIf String.Compare(p_strLinkName, "ADDFILETOSIGN") = 0 Then
                ' Fixed rows all share one shape: the name in attribute i, a javascript Redirect
                ' inside CDATA so the quotes and ampersands need no escaping, and an empty choice
                ' element.
                l_strOutPut.Append("<row i=""")
                l_strOutPut.Append(p_strLinkName)
                l_strOutPut.Append(""">")
                l_strOutPut.Append("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll//ADDFRQ?Switch=Main');]]></link>")
                l_strOutPut.Append("<choice></choice>")
                l_strOutPut.Append("</row>")

            ElseIf String.Compare(p_strLinkName, "PREPFILETOSIGN") = 0 Then
                l_strOutPut.Append("<row i=""")
                l_strOutPut.Append(p_strLinkName)
                l_strOutPut.Append(""">")
                l_strOutPut.Append("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll/PREPAREFRQ?CHANGEVAL=&filter=&Model=&ORDERBY=&Switch=Wait&PG_CUR=&PG_NB=');]]></link>")
                l_strOutPut.Append("<choice></choice>")
                l_strOutPut.Append("</row>")

            ElseIf String.Compare(p_strLinkName, "SIGNFILE") = 0 Then
                l_strOutPut.Append("<row i=""")
                l_strOutPut.Append(p_strLinkName)
                l_strOutPut.Append(""">")
                l_strOutPut.Append("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll/SIGNFRQ?CHANGEVAL=&filter=&Model=&ORDERBY=&Switch=Wait&PG_CUR=&PG_NB=');]]></link>")
                l_strOutPut.Append("<choice></choice>")
                l_strOutPut.Append("</row>")

            ElseIf String.Compare(p_strLinkName, "RELANCECOM") = 0 Then
                l_strOutPut.Append("<row i=""")
                l_strOutPut.Append(p_strLinkName)
                l_strOutPut.Append(""">")
                l_strOutPut.Append("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll/WMFLOWFRQ?tabnum=1');]]></link>")
                l_strOutPut.Append("<choice></choice>")
                l_strOutPut.Append("</row>")

            ElseIf String.Compare(p_strLinkName, "SEARCHTRN") = 0 Then
                ' The row for SEARCHTRN is built by m_SearchTrnLink.
                l_strOutPut.Append(m_SearchTrnLink(p_strLinkName))

            ElseIf String.Compare(p_strLinkName, "SEARCHRM") = 0 Then
                ' The row for SEARCHRM is built by m_SearchRmLink.
                l_strOutPut.Append(m_SearchRmLink(p_strLinkName))

            ElseIf String.Compare(p_strLinkName, "SEARCHFILE") = 0 Then
                l_strOutPut.Append("<row i=""")
                l_strOutPut.Append(p_strLinkName)
                l_strOutPut.Append(""">")
                l_strOutPut.Append("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll/WMFLOWFRQ?tabnum=0&searchtype=SEARCHQUICKONLY');]]></link>")
                l_strOutPut.Append("<choice></choice>")
                l_strOutPut.Append("</row>")

            ElseIf String.Compare(p_strLinkName, "SEARCHMDTE") = 0 Then
                l_strOutPut.Append("<row i=""")
                l_strOutPut.Append(p_strLinkName)
                l_strOutPut.Append(""">")
                l_strOutPut.Append("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll/MANDPAYFRQ?searchtype=SEARCHQUICKONLY');]]></link>")
                l_strOutPut.Append("<choice></choice>")
                l_strOutPut.Append("</row>")

            ElseIf String.Compare(p_strLinkName, "GESTANO") = 0 Then
                l_strOutPut.Append("<row i=""")
                l_strOutPut.Append(p_strLinkName)
                l_strOutPut.Append(""">")
                l_strOutPut.Append("<link><![CDATA[javascript:Redirect('../cgi/isapi.dll//DEBTRFFRQ');]]></link>")
                l_strOutPut.Append("<choice></choice>")
                l_strOutPut.Append("</row>")

            End If

            ImplGetLinkData = l_strOutPut.ToString
        Catch e As Exception
            ' No database objects are opened in this method itself, so the handler only raises
            ' error 28019, with the same rule for the stack trace as above.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28019]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[28019]" & e.Message)
            End If
        Finally
            l_strOutPut = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a popup row whose choices are the transfer templates of Entity_Name that the current
    ''' user may use, across VIR_TYPE 1 to 5, with each template paired with its own service URL.
    ''' </summary>
    Private Function m_CreaVirLink(ByVal p_strLinkName As String) As String
        Dim l_strOutPut As New System.Text.StringBuilder("", 4096)
        Dim l_strSQL As New System.Text.StringBuilder("", 1024)
        Dim l_clConn As ADODB.Connection = New ADODB.Connection
        Dim l_clCMD As ADODB.Command = New ADODB.Command
        Dim l_clRS As ADODB.Recordset = Nothing

        m_CreaVirLink = ""

        Try
            InitCommand(l_clCMD, True)
            l_clConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_clConn.Open(DSN_FI)
            InitConnection(l_clConn)
            l_clCMD.ActiveConnection = l_clConn


            ' The wrapper row and the opening choice tag are written before the query, so each
            ' template row nests inside choice; both are closed after the loop.
            l_strOutPut.Append("<row i=""")
            l_strOutPut.Append(p_strLinkName)
            l_strOutPut.Append(""">")
            l_strOutPut.Append("<link>popup</link>")
            l_strOutPut.Append("<choice>")

            ' Branch for VIR_TYPE 1 (VCPCPFRFRQ): the template must be the entity's, not imported,
            ' active and not excluded for the user. Unlike types 2 to 5, it has no ACCT_FROM or
            ' BENEF_NAME filter.
            l_strSQL.Append("select TEMPLATE_NAME AS ID, TEMPLATE_NAME AS NAME," & _
                " '../cgi/isapi.dll/VCPCPFRFRQ?STATUS=CHG&MODELE_LIST=' AS SRVC from VIR_TEMPLATE" & _
                " where AS_IMPORT=0 AND VIR_TYPE=1 AND VPNAME = '")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")

            ' AUTOACCTRANS lists template categories hidden from a user; a template whose IDCAT
            ' appears there for User_Name is dropped.
            l_strSQL.Append(" AND IDCAT not in (select IDCAT from AUTOACCTRANS" & _
                " where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("')")

            ' AUTOACCMOD exclusions are checked per VIR_TYPE, so excluding a template name under
            ' one type does not hide a template with the same name under another type.
            l_strSQL.Append(" and ACTIF=1 and TEMPLATE_NAME not in (select TEMPLATE_NAME from AUTOACCMOD" & _
                " where VIR_TYPE=1 and VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') ")

            ' UNION removes duplicate rows, but SRVC differs for each type, so one template name
            ' present under two types still yields two choices.
            l_strSQL.Append(" UNION ")

            ' Branch for VIR_TYPE 2 (VDOMFRFRQ), with the same base filters as type 1, plus the
            ' account and beneficiary filters.
            l_strSQL.Append("select TEMPLATE_NAME AS ID, TEMPLATE_NAME AS NAME," & _
                " '../cgi/isapi.dll/VDOMFRFRQ?STATUS=CHG&MODELE_LIST=' AS SRVC from VIR_TEMPLATE" & _
                " where AS_IMPORT=0 AND VIR_TYPE=2 AND VPNAME = '")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")

            l_strSQL.Append(" AND IDCAT not in (select IDCAT from AUTOACCTRANS" & _
                " where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("')")

            l_strSQL.Append(" and ACTIF=1 and TEMPLATE_NAME not in (select TEMPLATE_NAME from AUTOACCMOD" & _
                " where VIR_TYPE=2 and VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') ")

            ' A template with no debit account passes. Otherwise ACCT_FROM must equal one of the
            ' user's accounts in USCPT or AMITIE after trailing spaces are trimmed from COMPTE;
            ' for example, COMPTE "FR12  " matches ACCT_FROM "FR12".
            l_strSQL.Append(" and (ACCT_FROM is NULL or {fn rtrim(ACCT_FROM)}='' Or ( ")
            l_strSQL.Append(" ACCT_FROM in (select {fn rtrim(COMPTE)} as UCMPT from USCPT where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" Union select {fn rtrim(COMPTE)} as UCMPT from AMITIE where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("' )))")

            ' A template with no beneficiary passes this filter at once.
            l_strSQL.Append(" and (BENEF_NAME is null or BENEF_NAME=''")
            ' The second OR below sits inside this BENEF subquery's WHERE, so the VPNAME test and the
            ' NOT IN bind only to the first alternative. A named beneficiary passes if it is a
            ' beneficiary of the entity that is in none of the entity's groups, or a BENEF name
            ' found in a group the user has no AUTOACCBENE row for. A name found only in groups
            ' listed for the user hides the template.
            l_strSQL.Append(" or BENEF_NAME in (")
            l_strSQL.Append(" select BENEF_NAME from BENEF where VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" and BENEF_NAME not in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" union")
            l_strSQL.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append(" or BENEF_NAME in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append("))")

            l_strSQL.Append(" UNION ")

            ' Branch for VIR_TYPE 3 (VINTFRFRQ), with the same account and beneficiary filters as
            ' type 2.
            l_strSQL.Append("select TEMPLATE_NAME AS ID, TEMPLATE_NAME AS NAME," & _
                " '../cgi/isapi.dll/VINTFRFRQ?STATUS=CHG&MODELE_LIST=' AS SRVC from VIR_TEMPLATE" & _
                " where AS_IMPORT=0 AND VIR_TYPE=3 AND VPNAME = '")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")

            l_strSQL.Append(" AND IDCAT not in (select IDCAT from AUTOACCTRANS" & _
                " where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("')")

            l_strSQL.Append(" and ACTIF=1 and TEMPLATE_NAME not in (select TEMPLATE_NAME from AUTOACCMOD" & _
                " where VIR_TYPE=3 and VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') ")

            l_strSQL.Append(" and (ACCT_FROM is NULL or {fn rtrim(ACCT_FROM)}='' Or ( ")
            l_strSQL.Append(" ACCT_FROM in (select {fn rtrim(COMPTE)} as UCMPT from USCPT where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" Union select {fn rtrim(COMPTE)} as UCMPT from AMITIE where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("' )))")

            l_strSQL.Append(" and (BENEF_NAME is null or BENEF_NAME=''")
            l_strSQL.Append(" or BENEF_NAME in (")
            l_strSQL.Append(" select BENEF_NAME from BENEF where VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" and BENEF_NAME not in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" union")
            l_strSQL.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append(" or BENEF_NAME in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append("))")

            l_strSQL.Append(" UNION ")

            ' Branch for VIR_TYPE 4 (VCOMFRFRQ), with the same filters as types 2 and 3.
            l_strSQL.Append("select TEMPLATE_NAME AS ID, TEMPLATE_NAME AS NAME," & _
                " '../cgi/isapi.dll/VCOMFRFRQ?STATUS=CHG&MODELE_LIST=' AS SRVC from VIR_TEMPLATE" & _
                " where AS_IMPORT=0 AND VIR_TYPE=4 AND VPNAME = '")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")

            l_strSQL.Append(" AND IDCAT not in (select IDCAT from AUTOACCTRANS" & _
                " where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("')")

            l_strSQL.Append(" and ACTIF=1 and TEMPLATE_NAME not in (select TEMPLATE_NAME from AUTOACCMOD" & _
                " where VIR_TYPE=4 and VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') ")

            l_strSQL.Append(" and (ACCT_FROM is NULL or {fn rtrim(ACCT_FROM)}='' Or ( ")
            l_strSQL.Append(" ACCT_FROM in (select {fn rtrim(COMPTE)} as UCMPT from USCPT where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" Union select {fn rtrim(COMPTE)} as UCMPT from AMITIE where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("' )))")

            l_strSQL.Append(" and (BENEF_NAME is null or BENEF_NAME=''")
            l_strSQL.Append(" or BENEF_NAME in (")
            l_strSQL.Append(" select BENEF_NAME from BENEF where VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" and BENEF_NAME not in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" union")
            l_strSQL.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append(" or BENEF_NAME in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append("))")

            l_strSQL.Append(" UNION ")

            ' Branch for VIR_TYPE 5 (CHQFRFRQ), with the same filters as types 2 to 4.
            l_strSQL.Append("select TEMPLATE_NAME AS ID, TEMPLATE_NAME AS NAME," & _
                " '../cgi/isapi.dll/CHQFRFRQ?STATUS=CHG&MODELE_LIST=' AS SRVC from VIR_TEMPLATE" & _
                " where AS_IMPORT=0 AND VIR_TYPE=5 AND VPNAME = '")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")

            l_strSQL.Append(" AND IDCAT not in (select IDCAT from AUTOACCTRANS" & _
                " where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("')")

            l_strSQL.Append(" and ACTIF=1 and TEMPLATE_NAME not in (select TEMPLATE_NAME from AUTOACCMOD" & _
                " where VIR_TYPE=5 and VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') ")

            l_strSQL.Append(" and (ACCT_FROM is NULL or {fn rtrim(ACCT_FROM)}='' Or ( ")
            l_strSQL.Append(" ACCT_FROM in (select {fn rtrim(COMPTE)} as UCMPT from USCPT where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" Union select {fn rtrim(COMPTE)} as UCMPT from AMITIE where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("' )))")

            l_strSQL.Append(" and (BENEF_NAME is null or BENEF_NAME=''")
            l_strSQL.Append(" or BENEF_NAME in (")
            l_strSQL.Append(" select BENEF_NAME from BENEF where VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" and BENEF_NAME not in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" union")
            l_strSQL.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append(" or BENEF_NAME in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append("))")

            ' The ORDER BY applies to the whole UNION, so choices of all five types are
            ' interleaved alphabetically by template name.
            l_strSQL.Append(" order by NAME ASC")

            l_clCMD.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)

            l_clRS = l_clCMD.Execute()
            ' With no matching template, the loop is skipped and the popup row is still returned,
            ' with an empty choice element.
            If Not l_clRS.EOF Then
                Do While Not l_clRS.EOF

                    l_strOutPut.Append("<row>")
                    l_strOutPut.Append("<srvc><![CDATA[")
                    ' SRVC and NAME go into CDATA as read, while ID passes through XmlEncode as
                    ' plain element text; SRVC ends in "MODELE_LIST=" with no value.
                    l_strOutPut.Append(l_clRS.Fields("SRVC").Value)
                    l_strOutPut.Append("]]></srvc>")

                    l_strOutPut.Append("<id>")
                    l_strOutPut.Append(XmlEncode(l_clRS.Fields("ID").Value.ToString))
                    l_strOutPut.Append("</id>")

                    l_strOutPut.Append("<label><![CDATA[")
                    l_strOutPut.Append(l_clRS.Fields("NAME").Value)
                    l_strOutPut.Append("]]></label>")

                    l_strOutPut.Append("</row>")

                    l_clRS.MoveNext()
                Loop
            End If

            ' Closes the choice list and the wrapper row opened before the query.
            l_strOutPut.Append("</choice>")
            l_strOutPut.Append("</row>")

            ' Closes the recordset and connection explicitly on success; on the error path,
            ' FreeDbContext releases them instead.
            l_clRS.Close()
            l_clRS = Nothing
            l_clCMD = Nothing
            l_clConn.Close()
            l_clConn = Nothing


            ' The assembled wrapper with every template choice becomes the result.
            m_CreaVirLink = l_strOutPut.ToString
        Catch e As Exception
            ' Releases the database objects and then raises 28020; the stack trace is added only
            ' while WriteStackTrace is false.
            FreeDbContext(l_clRS, l_clCMD, l_clConn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28020]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[28020]" & e.Message)
            End If
        Finally
            l_strOutPut = Nothing
            l_strSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the popup row for VIR_TYPE 6 (PRELFRFRQ) with one query, using the same entity,
    ''' category, template, account and beneficiary filters as the type 2 to 5 branches of
    ''' m_CreaVirLink.
    ''' </summary>
    Private Function m_CreaPrelLink(ByVal p_strLinkName As String) As String
        Dim l_strOutPut As New System.Text.StringBuilder("", 4096)
        Dim l_strSQL As New System.Text.StringBuilder("", 1024)
        Dim l_clConn As ADODB.Connection = New ADODB.Connection
        Dim l_clCMD As ADODB.Command = New ADODB.Command
        Dim l_clRS As ADODB.Recordset = Nothing

        m_CreaPrelLink = ""

        Try
            InitCommand(l_clCMD, True)
            l_clConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_clConn.Open(DSN_FI)
            InitConnection(l_clConn)
            l_clCMD.ActiveConnection = l_clConn


            ' The wrapper is opened before the query, so the template rows nest inside choice.
            l_strOutPut.Append("<row i=""")
            l_strOutPut.Append(p_strLinkName)
            l_strOutPut.Append(""">")
            l_strOutPut.Append("<link>popup</link>")
            l_strOutPut.Append("<choice>")


            ' ID and NAME are both TEMPLATE_NAME, so the same value serves as the key and as the
            ' label in the output.
            l_strSQL.Append("select TEMPLATE_NAME AS ID, TEMPLATE_NAME AS NAME, '../cgi/isapi.dll/PRELFRFRQ?STATUS=CHG&MODELE_LIST=' AS SRVC from VIR_TEMPLATE where AS_IMPORT=0 AND VIR_TYPE=6 AND VPNAME = '")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")

            l_strSQL.Append(" AND IDCAT not in (select IDCAT from AUTOACCTRANS" & _
                            " where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("')")

            l_strSQL.Append(" and ACTIF=1 and TEMPLATE_NAME not in (select TEMPLATE_NAME from AUTOACCMOD" & _
                            " where VIR_TYPE=6 and VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') ")

            l_strSQL.Append(" and (ACCT_FROM is NULL or {fn rtrim(ACCT_FROM)}='' Or ( ")
            l_strSQL.Append(" ACCT_FROM in (select {fn rtrim(COMPTE)} as UCMPT from USCPT where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" Union select {fn rtrim(COMPTE)} as UCMPT from AMITIE where VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("' )))")

            l_strSQL.Append(" and (BENEF_NAME is null or BENEF_NAME=''")
            l_strSQL.Append(" or BENEF_NAME in (")
            l_strSQL.Append(" select BENEF_NAME from BENEF where VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" and BENEF_NAME not in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("'")
            l_strSQL.Append(" union")
            l_strSQL.Append(" select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append(" or BENEF_NAME in")
            l_strSQL.Append(" (select distinct BENEF_NAME from GRP_BENEF_LIST" & _
                          " where IDGRP not in (select IDGRP from AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSQL.Append(m_SqlText(User_Name))
            l_strSQL.Append("') and VPNAME='")
            l_strSQL.Append(m_SqlText(Entity_Name))
            l_strSQL.Append("')")
            l_strSQL.Append("))")


            ' The rows come back sorted by template name.
            l_strSQL.Append(" order by NAME ASC")

            l_clCMD.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)

            l_clRS = l_clCMD.Execute()
            ' An empty result still returns the wrapper row, with an empty choice element.
            If Not l_clRS.EOF Then
                Do While Not l_clRS.EOF

                    l_strOutPut.Append("<row>")
                    l_strOutPut.Append("<srvc><![CDATA[")
                    l_strOutPut.Append(l_clRS.Fields("SRVC").Value)
                    l_strOutPut.Append("]]></srvc>")

                    l_strOutPut.Append("<id>")
                    ' Only ID is XML-encoded; SRVC and NAME are written inside CDATA sections.
                    l_strOutPut.Append(XmlEncode(l_clRS.Fields("ID").Value.ToString))
                    l_strOutPut.Append("</id>")

                    l_strOutPut.Append("<label><![CDATA[")
                    l_strOutPut.Append(l_clRS.Fields("NAME").Value)
                    l_strOutPut.Append("]]></label>")

                    l_strOutPut.Append("</row>")

                    l_clRS.MoveNext()
                Loop
            End If

            l_strOutPut.Append("</choice>")
            l_strOutPut.Append("</row>")

            ' Closes the recordset and connection explicitly on success; on the error path,
            ' FreeDbContext releases them instead.
            l_clRS.Close()
            l_clRS = Nothing
            l_clCMD = Nothing
            l_clConn.Close()
            l_clConn = Nothing


            m_CreaPrelLink = l_strOutPut.ToString
        Catch e As Exception
            ' Releases the database objects, then raises 28021, with a stack trace only while
            ' WriteStackTrace is false.
            FreeDbContext(l_clRS, l_clCMD, l_clConn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[28021]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[28021]" & e.Message)
            End If
        Finally
            l_strOutPut = Nothing
            l_strSQL = Nothing
        End Try

    End Function

    ' Keeps only digits, commas, spaces and single minus signs of a numeric value or list
    Private Function m_SqlNumber(ByVal p_strValue As String) As String
        Dim l_strOutPut As New System.Text.StringBuilder("", 64)
        ' l_chPrev starts as a space so that a leading minus is kept. It changes only when a
        ' character is kept, so a dropped character between two minus signs does not separate
        ' them: "-x-" gives "-".
        Dim l_chPrev As Char = " "c

        m_SqlNumber = ""
        ' Nothing yields an empty string.
        If p_strValue Is Nothing Then Exit Function

        For Each l_ch As Char In p_strValue
            ' Because a minus that directly follows a kept minus is dropped, the output never
            ' holds "--", which SQL reads as the start of a comment. For example, "1, -2x--3"
            ' gives "1, -2-3".
            If (l_ch >= "0"c AndAlso l_ch <= "9"c) OrElse l_ch = ","c OrElse l_ch = " "c OrElse (l_ch = "-"c AndAlso l_chPrev <> "-"c) Then
                l_strOutPut.Append(l_ch)
                l_chPrev = l_ch
            End If
        Next

        ' Every other character, including letters, quotes and semicolons, has been dropped by
        ' this point.
        m_SqlNumber = l_strOutPut.ToString
    End Function

End Class
