Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports ADODB

''' <summary>
''' Rights of a user over the entity's contracts (WMRIGHTUSER, and AFRIGHTUSER for the anti-fraud
''' module), the entity's EBICS transport contracts and the certificate of an EBICS alias
''' (WMEBICSCERT: STATUS 0 generated, 1 initialised), and the selection lists of the pages.
''' Errors are raised with codes [27000] to [27009].
''' </summary>
Public Class ImplWMSECURITY
    Inherits BASE

    ' Protocol and contract mode of the EBICS contracts in transport mode
    Private Const EBICS_PROTOCOLE As String = "268435456"
    Private Const TRANSPORT_MODE As String = "0"

    ''' <summary>
    ''' Passes the user-rights table WMRIGHTUSER and the error prefix [27000] to the shared list
    ''' code, which m_LstAccess builds into the SELECT text as given.
    ''' </summary>
    Public Function ImplLstContractAccess(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strNbRef As String, ByVal p_strNbRefRmv As String, ByVal p_strNbRefAll As String, ByVal p_strVisitPage As String) As String
        Return m_LstAccess("WMRIGHTUSER", "[27000]", p_strVuName, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_strNbRefAll, p_strVisitPage)
    End Function

    ''' <summary>
    ''' Writes WMRIGHTUSER through the shared code; failures are raised with the [27001] prefix.
    ''' </summary>
    Public Sub ImplSetContractAccess(ByVal p_strVuName As String, ByVal p_objValues As REQUESTDATA)
        m_SetAccess("WMRIGHTUSER", "[27001]", p_strVuName, p_objValues)
    End Sub

    ''' <summary>
    ''' Same list as ImplLstContractAccess, but read from AFRIGHTUSER, with failures prefixed
    ''' [27008].
    ''' </summary>
    Public Function ImplLstContractAccessAFrd(ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strNbRef As String, ByVal p_strNbRefRmv As String, ByVal p_strNbRefAll As String, ByVal p_strVisitPage As String) As String
        Return m_LstAccess("AFRIGHTUSER", "[27008]", p_strVuName, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_strNbRefAll, p_strVisitPage)
    End Function

    ''' <summary>
    ''' Same write as ImplSetContractAccess, but on AFRIGHTUSER, with failures prefixed [27009].
    ''' </summary>
    Public Sub ImplSetContractAccessAFrd(ByVal p_strVuName As String, ByVal p_objValues As REQUESTDATA)
        m_SetAccess("AFRIGHTUSER", "[27009]", p_strVuName, p_objValues)
    End Sub

    ''' <summary>
    ''' Paged list of the entity's contracts, each with ACCES 1 when the user holds it in p_strTable.
    ''' The choices made on earlier pages come back in NB_REF (ticked), NB_REF_RMV (unticked) and
    ''' NB_REF_ALL ("ALL": every contract ticked but those of NB_REF_RMV) and override the table.
    ''' </summary>
    Private Function m_LstAccess(ByVal p_strTable As String, ByVal p_strErr As String, ByVal p_strVuName As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strNbRef As String, ByVal p_strNbRefRmv As String, ByVal p_strNbRefAll As String, ByVal p_strVisitPage As String) As String
        ' The capacity of 4096 is only a starting size; the builder grows as rows are appended.
        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_oRs As Recordset = Nothing
        Dim l_lstRef As List(Of String)
        Dim l_lstRmv As List(Of String)
        Dim l_strId As String
        Dim l_strAcces As String
        Dim l_i As Integer = 0

        ' The result is assigned only at the end of the Try, so it stays empty unless the whole
        ' list has been built.
        m_LstAccess = ""
        Try
            ' The cursor location is set before the connection opens, so the recordsets it returns
            ' use a client cursor, and Move can skip to the page offset.
            InitCommand(l_oDbCommand, True)
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            l_oDbCommand.ActiveConnection = l_oDbConnection

            ' Both lists are parsed before any query, so a malformed id in NB_REF or NB_REF_RMV
            ' throws from m_RefIds and ends in the Catch with this table's error prefix.
            l_lstRef = m_RefIds(p_strNbRef)
            l_lstRmv = m_RefIds(p_strNbRefRmv)

            ' The posted selection state is echoed back unchanged inside CDATA so the next page
            ' request can carry it again; only NB_REF_ALL is trimmed, and Nothing becomes empty.
            l_strXml.Append("<vuname><![CDATA[" & p_strVuName & "]]></vuname>")
            l_strXml.Append("<values>")
            l_strXml.Append("<nb_ref><![CDATA[" & p_strNbRef & "]]></nb_ref>")
            l_strXml.Append("<nb_ref_rmv><![CDATA[" & p_strNbRefRmv & "]]></nb_ref_rmv>")
            l_strXml.Append("<nb_ref_all><![CDATA[" & If(p_strNbRefAll, "").Trim & "]]></nb_ref_all>")
            l_strXml.Append("<visit_page><![CDATA[" & p_strVisitPage & "]]></visit_page>")
            l_strXml.Append("</values>")

            ' The COUNT query has a single ? for the entity. The parameter is appended before
            ' GetPagination runs the query on this command, then cleared, so the list query's
            ' parameters start again at P0.
            m_AddParam(l_oDbCommand, Entity_Name)
            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, "SELECT COUNT(*) AS NUMELMNT FROM WMRIGHTENTITY WHERE WMVPNAME = ?", l_oDbCommand, ""))
            m_ClearParams(l_oDbCommand)

            ' The first ? in the text is VUNAME inside the subquery and the second is WMVPNAME,
            ' which is why the parameters are appended user first, then entity. The LEFT JOIN
            ' keeps contracts the user lacks, with ACCES 0, and WMREID closes the ORDER BY so rows
            ' with equal names keep a fixed order from page to page.
            l_oDbCommand.CommandText = "SELECT WMRIGHTENTITY.WMREID,WMRIGHTENTITY.VPNAME,WMRIGHTENTITY.VXNAME,WMRIGHTENTITY.VCNAME,WMRIGHTENTITY.PROTOCOLE,WMRIGHTENTITY.CONTRACTMODE," & _
                "CASE WHEN R.WMREID IS NULL THEN 0 ELSE 1 END AS ACCES FROM WMRIGHTENTITY LEFT OUTER JOIN (SELECT WMREID FROM " & p_strTable & " WHERE VUNAME = ?) R" & _
                " ON R.WMREID = WMRIGHTENTITY.WMREID WHERE WMRIGHTENTITY.WMVPNAME = ?" & _
                " ORDER BY WMRIGHTENTITY.VPNAME,WMRIGHTENTITY.VXNAME,WMRIGHTENTITY.VCNAME,WMRIGHTENTITY.PROTOCOLE,WMRIGHTENTITY.WMREID"
            m_AddParam(l_oDbCommand, p_strVuName)
            m_AddParam(l_oDbCommand, Entity_Name)
            l_oRs = l_oDbCommand.Execute
            m_ClearParams(l_oDbCommand)

            l_strXml.Append("<lstcontract>")
            ' With page 3 and size 20 this moves by 40, so the page starts at the 41st contract;
            ' an empty current page starts at the first row. p_strPageSize must be numeric,
            ' because CInt throws on an empty or non-numeric value.
            If Not l_oRs.EOF AndAlso Not String.IsNullOrEmpty(p_strCurrentPage) Then
                l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
            End If
            While (Not l_oRs.EOF) AndAlso (l_i < CInt(p_strPageSize))
                l_strId = DbElmntBinding(l_oRs, 0)
                ' Choices made in this session win over the table, in this order: ticked, then
                ' unticked, then ALL, then the stored ACCES. For example, with ALL set and id 7 in
                ' NB_REF_RMV, id 7 shows 0, because the unticked list is checked before ALL.
                If l_lstRef.Contains(l_strId) Then
                    l_strAcces = "1"
                ElseIf l_lstRmv.Contains(l_strId) Then
                    l_strAcces = "0"
                ElseIf String.Compare(If(p_strNbRefAll, "").Trim, "ALL") = 0 Then
                    l_strAcces = "1"
                Else
                    ' Field 6 is the ACCES value computed by the CASE in the query.
                    l_strAcces = DbElmntBinding(l_oRs, 6)
                End If
                l_strXml.Append("<row>")
                ' Fields 0 to 5 (WMREID to CONTRACTMODE) are written under their own column names
                ' and trimmed; field 6 is replaced by the ACCES decided above.
                For l_iField As Integer = 0 To 5
                    l_strXml.Append("<col i=""" & l_oRs.Fields(l_iField).Name & """><![CDATA[")
                    l_strXml.Append(DbElmntBinding(l_oRs, l_iField).Trim)
                    l_strXml.Append("]]></col>")
                Next
                l_strXml.Append("<col i=""ACCES""><![CDATA[" & l_strAcces & "]]></col>")
                l_strXml.Append("</row>")
                l_i += 1
                l_oRs.MoveNext()
            End While
            l_strXml.Append("</lstcontract>")

            ' On success the objects are closed here. On failure the Catch hands them to
            ' FreeDbContext instead.
            l_oRs.Close()
            l_oRs = Nothing
            l_oDbCommand = Nothing
            l_oDbConnection.Close()
            l_oDbConnection = Nothing

            m_LstAccess = l_strXml.ToString
        Catch ex As Exception
            ' The transaction argument is 0 because this method opens no transaction.
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)
            ' Only the first error raised while WriteStackTrace is False carries the stack trace,
            ' inside an XML comment. This code sets the flag to True and never back, so later
            ' errors carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException(p_strErr & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException(p_strErr & ex.Message)
            End If
        Finally
            ' The Finally runs on both paths, so the builder is released even after a failure.
            l_strXml = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the user's rows of p_strTable from the posted NB_REF / NB_REF_RMV / NB_REF_ALL, in one
    ''' transaction. Only contracts of the current entity are granted or taken back.
    ''' </summary>
    Private Sub m_SetAccess(ByVal p_strTable As String, ByVal p_strErr As String, ByVal p_strVuName As String, ByVal p_objValues As REQUESTDATA)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_lngTrans As Integer = 0
        Dim l_lstRef As List(Of String)
        Dim l_lstRmv As List(Of String)
        ' Three ? marks: user, contract id, entity. The IN subquery limits the delete to contracts
        ' of the current entity, so an id belonging to another entity removes nothing.
        Dim l_strDelete As String = "DELETE FROM " & p_strTable & " WHERE VUNAME = ? AND WMREID = ? AND WMREID IN (SELECT WMREID FROM WMRIGHTENTITY WHERE WMVPNAME = ?)"
        ' Rows are inserted by selecting from WMRIGHTENTITY, so only ids of the current entity can
        ' be granted. An id that does not match inserts zero rows, without error.
        Dim l_strInsert As String = "INSERT INTO " & p_strTable & " (VUNAME,WMREID) SELECT ?,WMREID FROM WMRIGHTENTITY WHERE WMVPNAME = ?"

        Try
            InitCommand(l_oDbCommand, True)
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            l_oDbCommand.ActiveConnection = l_oDbConnection

            ' A missing item becomes an empty string, which m_RefIds turns into an empty list.
            l_lstRef = m_RefIds(If(p_objValues.Item("NB_REF"), "").ToString)
            l_lstRmv = m_RefIds(If(p_objValues.Item("NB_REF_RMV"), "").ToString)

            ' The nesting level returned by BeginTrans is kept so the Catch can pass it to
            ' FreeDbContext. It stays 0 if the failure comes before this line.
            l_lngTrans = l_oDbConnection.BeginTrans()

            ' With ALL, NB_REF is not needed: the user's rows for the entity are deleted and one
            ' row is inserted for every contract of the entity.
            If String.Compare(If(p_objValues.Item("NB_REF_ALL"), "").ToString.Trim, "ALL") = 0 Then
                ' Every contract of the entity, then those unticked are taken back below
                m_Execute(l_oDbCommand, "DELETE FROM " & p_strTable & " WHERE VUNAME = ? AND WMREID IN (SELECT WMREID FROM WMRIGHTENTITY WHERE WMVPNAME = ?)", p_strVuName, Entity_Name)
                m_Execute(l_oDbCommand, l_strInsert, p_strVuName, Entity_Name)
            Else
                ' Each ticked id is deleted and then inserted, so a contract that was already held
                ' ends with one row, not two. For example, with ids 5 and 9 where 5 is already
                ' held, 5 is rewritten and 9 is added.
                For Each l_strId As String In l_lstRef
                    m_Execute(l_oDbCommand, l_strDelete, p_strVuName, l_strId, Entity_Name)
                    m_Execute(l_oDbCommand, l_strInsert & " AND WMREID = ?", p_strVuName, Entity_Name, l_strId)
                Next
            End If
            ' Removals run after the grants in both branches. An id in both lists therefore ends
            ' without access, and with ALL the unticked ids become exceptions to the full grant.
            For Each l_strId As String In l_lstRmv
                m_Execute(l_oDbCommand, l_strDelete, p_strVuName, l_strId, Entity_Name)
            Next

            ' All statements share one transaction, so a failure before this commit reaches the
            ' Catch with a non-zero l_lngTrans.
            l_oDbConnection.CommitTrans()

            l_oDbCommand = Nothing
            l_oDbConnection.Close()
            l_oDbConnection = Nothing
        Catch ex As Exception
            ' Nothing is passed for the recordset because only statements without rows are run
            ' here.
            FreeDbContext(Nothing, l_oDbCommand, l_oDbConnection, l_lngTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException(p_strErr & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException(p_strErr & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Paged list of the entity's EBICS contracts in transport mode, sorted on the column of id
    ''' p_strFieldId (9000 VPNAME, 9001 VXNAME, 9002 VCNAME; VPNAME by default). p_strSqlWhere is a
    ''' condition of the page, starting with AND, on WMRIGHTENTITY.
    ''' </summary>
    Public Function ImplLstContractEbicsT(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strSqlWhere As String, ByVal p_strFieldId As String, ByVal p_strOrderBy As String) As String
        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_strWhere As New StringBuilder("", 512)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_oRs As Recordset = Nothing
        Dim l_arrField As String() = {"VPNAME", "VXNAME", "VCNAME"}
        Dim l_iField As Integer = 0
        Dim l_i As Integer = 0

        ImplLstContractEbicsT = ""
        Try
            InitCommand(l_oDbCommand, True)
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            l_oDbCommand.ActiveConnection = l_oDbConnection

            ' The id is an offset from 9000: "9001" gives 1, which is VXNAME; an empty id gives 0,
            ' which is VPNAME; "9005" gives 5 and is rejected. A non-numeric id makes CInt throw.
            If Not String.IsNullOrEmpty(p_strFieldId) Then
                l_iField = CInt(p_strFieldId) - 9000
                If l_iField < 0 OrElse l_iField > 2 Then RaiseComException("Unknown field")
            End If
            ' The direction is placed as given into the ORDER BY text and into the orderby
            ' attribute.
            If String.IsNullOrEmpty(p_strOrderBy) Then p_strOrderBy = "asc"

            ' The same FROM and WHERE text feeds both the COUNT and the SELECT, so the page count
            ' matches the rows. p_strSqlWhere is appended last, which is why it must start with
            ' AND.
            l_strWhere.Append(" FROM WMRIGHTENTITY WHERE WMRIGHTENTITY.WMVPNAME = ?")
            l_strWhere.Append(" AND WMRIGHTENTITY.PROTOCOLE = " & EBICS_PROTOCOLE)
            l_strWhere.Append(" AND WMRIGHTENTITY.CONTRACTMODE = " & TRANSPORT_MODE)
            l_strWhere.Append(p_strSqlWhere)

            ' The attribute is spelt filedid as written, and it echoes the sort field id, 9000 by
            ' default.
            l_strXml.Append("<lstfield filedid=""" & (9000 + l_iField) & """ orderby=""" & p_strOrderBy & """>")
            l_strXml.Append("<item i=""9000""/><item i=""9001""/><item i=""9002""/>")
            l_strXml.Append("</lstfield>")

            ' The single entity ? is used by both the COUNT and the list query, so the parameter
            ' is left in place between them and cleared only after the second Execute.
            m_AddParam(l_oDbCommand, Entity_Name)
            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, "SELECT COUNT(*) AS NUMELMNT" & l_strWhere.ToString, l_oDbCommand, ""))

            l_oDbCommand.CommandText = "SELECT WMRIGHTENTITY.WMREID,WMRIGHTENTITY.VPNAME,WMRIGHTENTITY.VXNAME,WMRIGHTENTITY.VCNAME" & l_strWhere.ToString & _
                " ORDER BY WMRIGHTENTITY." & l_arrField(l_iField) & " " & p_strOrderBy & ",WMRIGHTENTITY.WMREID"
            l_oRs = l_oDbCommand.Execute
            m_ClearParams(l_oDbCommand)

            l_strXml.Append("<lstcontract>")
            If Not l_oRs.EOF AndAlso Not String.IsNullOrEmpty(p_strCurrentPage) Then
                l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
            End If
            While (Not l_oRs.EOF) AndAlso (l_i < CInt(p_strPageSize))
                ' WMREID is written untrimmed. The three name columns are trimmed and labelled
                ' 9000 to 9002, matching the lstfield items; l_iCol + 1 skips WMREID in the
                ' recordset.
                l_strXml.Append("<row><col i=""WMREID""><![CDATA[" & DbElmntBinding(l_oRs, 0) & "]]></col>")
                For l_iCol As Integer = 0 To 2
                    l_strXml.Append("<col i=""" & (9000 + l_iCol) & """><![CDATA[" & DbElmntBinding(l_oRs, l_iCol + 1).Trim & "]]></col>")
                Next
                l_strXml.Append("</row>")
                l_i += 1
                l_oRs.MoveNext()
            End While
            l_strXml.Append("</lstcontract>")

            l_oRs.Close()
            l_oRs = Nothing
            l_oDbCommand = Nothing
            l_oDbConnection.Close()
            l_oDbConnection = Nothing

            ImplLstContractEbicsT = l_strXml.ToString
        Catch ex As Exception
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[27002]" & ex.Message)
            End If
        Finally
            l_strXml = Nothing
            l_strWhere = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Paged selection list for the opener form: UTILS the entity's users, ENTITE the partners of
    ''' the entity's contracts, as &lt;list&gt;&lt;item&gt;&lt;id/&gt;&lt;libelle/&gt;&lt;/item&gt;&lt;/list&gt;.
    ''' </summary>
    Public Function ImplLstSelectMenu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeMenu As String, ByVal p_strOpenerFormName As String) As String
        Dim l_strXml As New StringBuilder("", 4096)
        Dim l_strFrom As String = ""
        Dim l_strField As String = ""
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_oRs As Recordset = Nothing
        Dim l_i As Integer = 0

        ImplLstSelectMenu = ""
        Try
            ' The type is checked before the connection opens. String.Compare is case-sensitive
            ' here, so "utils" is rejected as unknown.
            If String.Compare(p_strTypeMenu, "UTILS") = 0 Then
                ' The ODBC concat escape takes two arguments, so it is nested to build "NOM -
                ' PRENOM".
                l_strField = "SELECT UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL"
                l_strFrom = " FROM UTILS WHERE UTILS.VPNAME = ?"
            ElseIf String.Compare(p_strTypeMenu, "ENTITE") = 0 Then
                l_strField = "SELECT ENTITE.VPNAME AS ID, ENTITE.NOM AS LABEL"
                ' The IN subquery lists each partner once, even when the partner holds several
                ' contracts of the entity.
                l_strFrom = " FROM ENTITE WHERE ENTITE.VPNAME IN (SELECT WMRIGHTENTITY.VPNAME FROM WMRIGHTENTITY WHERE WMRIGHTENTITY.WMVPNAME = ?)"
            Else
                RaiseComException("Unknown type")
            End If

            InitCommand(l_oDbCommand, True)
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            l_oDbCommand.ActiveConnection = l_oDbConnection

            ' The type and the form name are written as plain text, not inside CDATA.
            l_strXml.Append("<data><typemenu>" & p_strTypeMenu & "</typemenu>")
            l_strXml.Append("<openerformname>" & p_strOpenerFormName & "</openerformname></data>")

            ' Both branches have one ? for the entity, so the same parameter serves the COUNT and
            ' the list query.
            m_AddParam(l_oDbCommand, Entity_Name)
            l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, "SELECT COUNT(*) AS NUMELMNT" & l_strFrom, l_oDbCommand, ""))
            ' ORDER BY uses the ID alias, which is the same name in both branches.
            l_oDbCommand.CommandText = l_strField & l_strFrom & " ORDER BY ID ASC"
            l_oRs = l_oDbCommand.Execute
            m_ClearParams(l_oDbCommand)

            l_strXml.Append("<list>")
            If Not l_oRs.EOF AndAlso Not String.IsNullOrEmpty(p_strCurrentPage) Then
                l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
            End If
            While (Not l_oRs.EOF) AndAlso (l_i < CInt(p_strPageSize))
                l_strXml.Append("<item><id><![CDATA[" & DbElmntBinding(l_oRs, 0).Trim & "]]></id>")
                l_strXml.Append("<libelle><![CDATA[" & DbElmntBinding(l_oRs, 1).Trim & "]]></libelle></item>")
                l_i += 1
                l_oRs.MoveNext()
            End While
            l_strXml.Append("</list>")

            l_oRs.Close()
            l_oRs = Nothing
            l_oDbCommand = Nothing
            l_oDbConnection.Close()
            l_oDbConnection = Nothing

            ImplLstSelectMenu = l_strXml.ToString
        Catch ex As Exception
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[27004]" & ex.Message)
            End If
        Finally
            l_strXml = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes a new RSA key pair and self-signed certificate for the alias and stores them (Base64
    ''' DER certificate, Base64 PKCS#8 key) as not yet initialised, replacing any earlier one.
    ''' </summary>
    Public Sub ImplGenNewCert(ByVal p_strVpName As String, ByVal p_strAlias As String)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_lngTrans As Integer = 0
        ' The subject is built as CN = alias and O = partner.
        Dim l_oName As New X500DistinguishedNameBuilder()

        Try
            InitCommand(l_oDbCommand, True)
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            l_oDbCommand.ActiveConnection = l_oDbConnection

            ' The contract and the alias are checked before any key is generated, so an unknown
            ' contract or an empty alias fails before any cryptographic work.
            m_CheckEbicsContract(l_oDbCommand, p_strVpName, p_strAlias)

            l_oName.AddCommonName(p_strAlias)
            l_oName.AddOrganizationName(p_strVpName)
            ' The key is a 2048-bit RSA pair, and the self-signature uses SHA-256 with PKCS#1 v1.5
            ' padding.
            Using l_oRsa As RSA = RSA.Create(2048)
                Dim l_oRequest As New CertificateRequest(l_oName.Build(), l_oRsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                ' Validity runs in UTC from one day before now to five years ahead, so a reader
                ' whose clock is somewhat behind still sees the certificate as valid.
                Using l_oCert As X509Certificate2 = l_oRequest.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(5))
                    ' The transaction starts only after the key and certificate exist, so a
                    ' cryptographic failure leaves the earlier row untouched. The delete and the
                    ' insert replace that row together.
                    l_lngTrans = l_oDbConnection.BeginTrans()
                    m_Execute(l_oDbCommand, "DELETE FROM WMEBICSCERT WHERE VPNAME = ? AND ALIAS = ?", p_strVpName, p_strAlias)
                    ' STATUS 0 means generated. RawData is the DER form of the certificate, and
                    ' the key is stored as Base64 of its PKCS#8 bytes. DATECERT is taken from the
                    ' database clock through the ODBC now() escape.
                    m_Execute(l_oDbCommand, "INSERT INTO WMEBICSCERT (VPNAME,ALIAS,STATUS,CERT,PRIVKEY,DATECERT) VALUES (?,?,0,?,?,{fn now()})", _
                              p_strVpName, p_strAlias, Convert.ToBase64String(l_oCert.RawData), Convert.ToBase64String(l_oRsa.ExportPkcs8PrivateKey()))
                    l_oDbConnection.CommitTrans()
                End Using
            End Using

            l_oDbCommand = Nothing
            l_oDbConnection.Close()
            l_oDbConnection = Nothing
        Catch ex As Exception
            FreeDbContext(Nothing, l_oDbCommand, l_oDbConnection, l_lngTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27007]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[27007]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>Marks the alias's certificate initialised (the bank has it).</summary>
    Public Sub ImplInitCert(ByVal p_strVpName As String, ByVal p_strAlias As String)
        ' The current STATUS is not checked, so both a generated and an already initialised
        ' certificate end with STATUS 1. If no row exists, m_SetCert raises "No certificate".
        m_SetCert("[27005]", "UPDATE WMEBICSCERT SET STATUS = 1 WHERE VPNAME = ? AND ALIAS = ?", p_strVpName, p_strAlias)
    End Sub

    ''' <summary>Clears the alias's certificate: a new one must be generated.</summary>
    Public Sub ImplResetCert(ByVal p_strVpName As String, ByVal p_strAlias As String)
        ' Deletes the row, after which ImplGenEbicsInitLetter and ImplInitCert raise "No
        ' certificate" until ImplGenNewCert is run again.
        m_SetCert("[27006]", "DELETE FROM WMEBICSCERT WHERE VPNAME = ? AND ALIAS = ?", p_strVpName, p_strAlias)
    End Sub

    ''' <summary>
    ''' Runs one statement on the alias's certificate row, without a transaction, after
    ''' m_CheckEbicsContract. The SQL must take the partner and the alias as its two ? marks, in
    ''' that order.
    ''' </summary>
    Private Sub m_SetCert(ByVal p_strErr As String, ByVal p_strSql As String, ByVal p_strVpName As String, ByVal p_strAlias As String)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command

        Try
            InitCommand(l_oDbCommand, True)
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            l_oDbCommand.ActiveConnection = l_oDbConnection

            m_CheckEbicsContract(l_oDbCommand, p_strVpName, p_strAlias)
            ' m_Execute returns the number of rows affected, so 0 means the alias has no
            ' certificate row.
            If m_Execute(l_oDbCommand, p_strSql, p_strVpName, p_strAlias) = 0 Then RaiseComException("No certificate")

            l_oDbCommand = Nothing
            l_oDbConnection.Close()
            l_oDbConnection = Nothing
        Catch ex As Exception
            FreeDbContext(Nothing, l_oDbCommand, l_oDbConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException(p_strErr & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException(p_strErr & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the initialisation letter of the alias to p_strRptFile: entity, alias, date, and the
    ''' SHA-256 hash of its certificate, to be signed and sent to the bank.
    ''' </summary>
    Public Sub ImplGenEbicsInitLetter(ByVal p_strVpName As String, ByVal p_strAlias As String, ByVal p_strRptFile As String)
        Dim l_strText As New StringBuilder("", 1024)
        Dim l_oDbConnection As New Connection
        Dim l_oDbCommand As New Command
        Dim l_oRs As Recordset = Nothing
        Dim l_arrCert As Byte()
        Dim l_arrHash As Byte()

        Try
            InitCommand(l_oDbCommand, True)
            l_oDbConnection.CursorLocation = CursorLocationEnum.adUseClient
            l_oDbConnection.Open(Dsn_Fi)
            InitConnection(l_oDbConnection)
            l_oDbCommand.ActiveConnection = l_oDbConnection

            ' STATUS is not read, so a letter can be produced for both a generated and an
            ' initialised certificate.
            m_CheckEbicsContract(l_oDbCommand, p_strVpName, p_strAlias)
            l_oDbCommand.CommandText = "SELECT CERT FROM WMEBICSCERT WHERE VPNAME = ? AND ALIAS = ?"
            m_AddParam(l_oDbCommand, p_strVpName)
            m_AddParam(l_oDbCommand, p_strAlias)
            l_oRs = l_oDbCommand.Execute
            m_ClearParams(l_oDbCommand)
            ' The alias has no row when it has never been generated or has been reset.
            If l_oRs.EOF Then RaiseComException("No certificate")
            ' CERT holds the Base64 DER text written by ImplGenNewCert. The hash is taken over
            ' those DER bytes, so it identifies the whole certificate, not just the key.
            l_arrCert = Convert.FromBase64String(DbElmntBinding(l_oRs, 0))
            l_arrHash = SHA256.HashData(l_arrCert)

            l_strText.Append("EBICS initialisation letter" & vbCrLf & vbCrLf)
            l_strText.Append("Entity      : " & p_strVpName & vbCrLf)
            l_strText.Append("Alias       : " & p_strAlias & vbCrLf)
            ' This date is in local time, while the certificate validity was set in UTC.
            l_strText.Append("Date        : " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf)
            ' The DER bytes are loaded only to read the subject, for example "CN=alias,
            ' O=partner".
            Using l_oCert As X509Certificate2 = X509CertificateLoader.LoadCertificate(l_arrCert)
                l_strText.Append("Certificate : " & l_oCert.Subject & vbCrLf)
            End Using
            l_strText.Append("Hash SHA-256:" & vbCrLf)
            ' The 32-byte SHA-256 hash prints as two lines of 16 space-separated hex pairs. Each
            ' step reads exactly 16 bytes, which is why the length must be a multiple of 16.
            For l_i As Integer = 0 To l_arrHash.Length - 1 Step 16
                l_strText.Append(BitConverter.ToString(l_arrHash, l_i, 16).Replace("-", " ") & vbCrLf)
            Next
            ' The Signature line is left empty, with nothing after it.
            l_strText.Append(vbCrLf & "Signature :" & vbCrLf)
            ' WriteAllText replaces any existing file at p_strRptFile.
            IO.File.WriteAllText(p_strRptFile, l_strText.ToString)

            l_oRs.Close()
            l_oRs = Nothing
            l_oDbCommand = Nothing
            l_oDbConnection.Close()
            l_oDbConnection = Nothing
        Catch ex As Exception
            FreeDbContext(l_oRs, l_oDbCommand, l_oDbConnection, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[27003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[27003]" & ex.Message)
            End If
        Finally
            l_strText = Nothing
        End Try
    End Sub

    ' The alias must be given and the partner must hold an EBICS contract of the current entity
    Private Sub m_CheckEbicsContract(ByRef p_oCmd As Command, ByVal p_strVpName As String, ByVal p_strAlias As String)
        Dim l_oRs As Recordset

        ' An empty alias is rejected before any query runs.
        If String.IsNullOrEmpty(p_strAlias) Then RaiseComException("Invalid Parameter")
        ' Only PROTOCOLE is tested, not CONTRACTMODE, so any EBICS contract between the partner
        ' and the entity passes, not only those listed by ImplLstContractEbicsT.
        p_oCmd.CommandText = "SELECT COUNT(*) AS NUMELMNT FROM WMRIGHTENTITY WHERE WMVPNAME = ? AND VPNAME = ? AND PROTOCOLE = " & EBICS_PROTOCOLE
        m_AddParam(p_oCmd, Entity_Name)
        m_AddParam(p_oCmd, p_strVpName)
        l_oRs = p_oCmd.Execute
        m_ClearParams(p_oCmd)
        ' Field 0 is the count. This method overwrites CommandText, so callers set it again before
        ' their next statement.
        If CInt(l_oRs.Fields(0).Value) = 0 Then RaiseComException("Unknown contract")
        l_oRs.Close()
    End Sub

    ' The ids posted as µREF_id=id: element 0 is skipped, the text after "=" taken
    Private Function m_RefIds(ByVal p_strNbRef As String) As List(Of String)
        Dim l_lstIds As New List(Of String)
        ' "µREF_1=12µREF_2=7" splits into "", "REF_1=12" and "REF_2=7", giving ids 12 and 7. An
        ' empty or Nothing input gives a single element, which the loop skips, so the list is
        ' empty.
        Dim l_arrRef As String() = If(p_strNbRef, "").Split("µ"c)
        Dim l_strId As String

        For l_i As Integer = 1 To l_arrRef.Length - 1
            ' An item without "=" has IndexOf -1, so the +1 gives 0 and the whole trimmed item is
            ' taken.
            l_strId = l_arrRef(l_i).Substring(l_arrRef(l_i).IndexOf("="c) + 1).Trim
            ' Ids failing IsValidNumber throw ArgumentException into the caller's Catch.
            ' Duplicates are kept.
            If Not IsValidNumber(l_strId) Then Throw New ArgumentException("Invalid numeric value")
            l_lstIds.Add(l_strId)
        Next
        Return l_lstIds
    End Function

    ' Runs one statement whose ? marks take p_arrValues in order; returns the rows it touched
    Private Function m_Execute(ByRef p_oCmd As Command, ByVal p_strSql As String, ByVal ParamArray p_arrValues As Object()) As Integer
        ' Receives the RecordsAffected count from Execute.
        Dim l_objCount As Object = Nothing

        p_oCmd.CommandText = p_strSql
        ' The order of the values must follow the order of the ? marks; for example, l_strDelete
        ' takes user, contract id, entity.
        For Each l_objValue As Object In p_arrValues
            m_AddParam(p_oCmd, l_objValue)
        Next
        ' adExecuteNoRecords tells ADO that no recordset is expected, so none is built.
        p_oCmd.Execute(l_objCount, , ExecuteOptionEnum.adExecuteNoRecords)
        ' Clearing the parameters lets the next statement on the same command start again at P0.
        m_ClearParams(p_oCmd)
        ' If no count comes back, CInt(Nothing) gives 0.
        Return CInt(l_objCount)
    End Function

    Private Sub m_AddParam(ByRef p_oCmd As Command, ByVal p_objValue As Object)
        ' Every value is bound as adVarChar of size Integer.MaxValue, numeric ids included, and
        ' named P0, P1 and so on from the current count, so the names stay unique within a
        ' command.
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("P" & p_oCmd.Parameters.Count, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, p_objValue))
    End Sub

    Private Sub m_ClearParams(ByRef p_oCmd As Command)
        ' Deletion runs from the last index down, so the indexes still to be deleted stay valid.
        For l_i As Integer = p_oCmd.Parameters.Count - 1 To 0 Step -1
            p_oCmd.Parameters.Delete(l_i)
        Next
    End Sub

End Class
