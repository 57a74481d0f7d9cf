Imports System.Text
Imports ADODB
Imports COMMONPAY
Imports Microsoft.VisualBasic

Partial Public Class ImplWMHST
    Inherits BASE

#Region "Implémentation des fonctions"

    ''' <summary>
    ''' Returns XML for a signature id and/or a communication id. A communication id of "-1" reports
    ''' only the names tied to the first two matching statuses of the signature. Otherwise the
    ''' signature's status rows and the communication's transfer rows are merged into one
    ''' date-ordered list. Both ids are appended unquoted into SQL, so they must be numeric text.
    ''' </summary>
    Public Function ImplHstMobileStatus(ByVal p_strHstSignId As String, ByVal p_strHstComId As String) As String
        Dim L_sql As New StringBuilder(1024)
        Dim L_CnADO As New ADODB.Connection
        Dim L_CmdADO As New ADODB.Command
        Dim L_RsADO As Recordset = Nothing

        Dim L_xmlResultat As New StringBuilder(4096)

        ' This empty string is what the caller gets if the Try fails, because the result is
        ' assigned only after all queries succeed.
        ImplHstMobileStatus = String.Empty

        Try
            '-- INITIALISATION DES OBJETS DE CONNECTION
            InitCommand(L_CmdADO, True)

            ' Each method here uses the same setup: a client-side cursor set before Open, then
            ' InitConnection, then the command attached to the connection. m_TestSecurity runs on
            ' that command, so it must follow this setup.
            L_CnADO.CursorLocation = CursorLocationEnum.adUseClient
            L_CnADO.Open(Dsn_Fi)
            InitConnection(L_CnADO)

            L_CmdADO.ActiveConnection = L_CnADO

            ' "-1" selects the short form, and the security check runs on the signature id alone.
            If p_strHstComId = "-1" Then
                '--- Contrôle de la sécurité
                m_TestSecurity(L_CmdADO, "", p_strHstSignId, "")

                '--- Sélection des données
                L_sql.Append("SELECT STATUS_VUNAME FROM WMSTATUS_S_TFI WHERE REF_TFI = ")
                L_sql.Append(p_strHstSignId)
                ' Only the two fixed status ranges are kept, sorted ascending, so sign1 holds the
                ' lowest matching status and sign2 the next one.
                L_sql.Append(" AND ((STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027) OR (STATUS >= 11031 AND STATUS <= 11036))")
                L_sql.Append(" ORDER BY STATUS ASC ")

                '-- FIN DE PREPARATION DE LA COMMANDE
                L_CmdADO.CommandText = L_sql.ToString
                ' The builder is emptied once its text is copied into the command, so it can hold
                ' the next statement.
                L_sql.Remove(0, L_sql.Length)
                L_RsADO = L_CmdADO.Execute

                '-- TRAITEMENT DU RESULTAt
                If Not L_RsADO.EOF Then
                    'traitemant de la première recurrence
                    L_xmlResultat.Append("<sign1>")
                    ' With no matching row nothing is appended, and the result stays an empty
                    ' string.
                    L_xmlResultat.Append(L_RsADO.Fields("STATUS_VUNAME").Value.ToString())
                    L_xmlResultat.Append("</sign1>")
                    L_RsADO.MoveNext()
                    ' sign2 is always written once sign1 is, and stays empty when only one row
                    ' matched.
                    L_xmlResultat.Append("<sign2>")
                    If Not L_RsADO.EOF Then
                        'traitemant de la deuxieme recurrence
                        L_xmlResultat.Append(L_RsADO.Fields("STATUS_VUNAME").Value.ToString())
                    End If
                    L_xmlResultat.Append("</sign2>")
                End If
            Else
                ' Either id may be empty. Each non-empty id adds its own security check and
                ' SELECT, and two parts are joined with UNION ALL.
                If Not String.IsNullOrEmpty(p_strHstSignId) Then
                    '--- Contrôle de la sécurité
                    m_TestSecurity(L_CmdADO, "", p_strHstSignId, "")

                    '--- Sélection des données
                    L_sql.Append("SELECT STATUS,STATUS_DATE,STATUS_VUNAME FROM WMSTATUS_S_TFI WHERE REF_TFI = ")
                    L_sql.Append(p_strHstSignId)
                End If

                If Not String.IsNullOrEmpty(p_strHstComId) Then
                    '--- Contrôle de la sécurité
                    m_TestSecurity(L_CmdADO, "", "", p_strHstComId)

                    '--- Sélection des données
                    If L_sql.Length > 0 Then L_sql.Append(" UNION ALL ")
                    ' Columns are aliased to the first SELECT's names so UNION ALL lines up and
                    ' the ORDER BY on STATUS_DATE covers both parts. A transfer row carries an
                    ' empty STATUS_VUNAME.
                    L_sql.Append("SELECT TYPE AS STATUS,DATETIME AS STATUS_DATE,'' AS STATUS_VUNAME FROM HST_TRF WHERE IDFICVFS = ")
                    L_sql.Append(p_strHstComId)
                End If
                ' If both ids are empty the statement is only this ORDER BY clause. Execute then
                ' fails, and the error surfaces with code [26020].
                L_sql.Append(" ORDER BY STATUS_DATE ASC ")

                '-- FIN DE PREPARATION DE LA COMMANDE
                L_CmdADO.CommandText = L_sql.ToString
                L_sql.Remove(0, L_sql.Length)
                L_RsADO = L_CmdADO.Execute

                L_xmlResultat.Append("<status idsign=""")
                ' Both ids are echoed unescaped into the attributes of the status element.
                L_xmlResultat.Append(p_strHstSignId)
                L_xmlResultat.Append(""" idcom=""")
                L_xmlResultat.Append(p_strHstComId)
                L_xmlResultat.Append(""">")
                While Not L_RsADO.EOF
                    L_xmlResultat.Append("<row>")
                    ' DbDataBinding is handed the builder and the current record, and its output
                    ' is wrapped in row tags.
                    DbDataBinding(L_xmlResultat, L_RsADO, False, False)
                    L_xmlResultat.Append("</row>")
                    L_RsADO.MoveNext()
                End While
                L_xmlResultat.Append("</status>")
            End If

            '-- FERMETURE DE LA CONNECTION
            L_RsADO.Close()
            ' Reached only on success. On error, FreeDbContext releases whichever of the three
            ' objects are still set.
            L_RsADO = Nothing
            L_CmdADO = Nothing
            L_CnADO.Close()
            L_CnADO = Nothing

            ImplHstMobileStatus = L_xmlResultat.ToString()
        Catch exADO As System.Exception
            ' 0 is passed as the transaction id because this method opens no transaction.
            FreeDbContext(L_RsADO, L_CmdADO, L_CnADO, 0)
            ' WriteStackTrace is instance state shared by all methods. The first failure adds the
            ' stack trace inside an XML comment marker and sets the flag, so later failures report
            ' only the prefixed message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26020]" & exADO.Message & "<!--" & exADO.StackTrace & "-->")
            Else
                RaiseComException("[26020]" & exADO.Message)
            End If
        Finally
            L_sql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a signature's statuses (newest first) and the events whose LIBELLE1 mentions its id.
    ''' The result is one hstlist element with a status section and an evt section. One security
    ''' check covers both queries, which run in turn on the same command.
    ''' </summary>
    Public Function ImplHstSign(ByVal p_strHstId As String) As String
        Dim L_sql As New StringBuilder(1024)
        Dim L_CnADO As New ADODB.Connection
        Dim L_CmdADO As New ADODB.Command
        Dim L_RsADO As Recordset = Nothing

        Dim L_xmlResultat As New StringBuilder(4096)

        ImplHstSign = String.Empty

        Try
            '-- INITIALISATION DES OBJETS DE CONNECTION
            InitCommand(L_CmdADO, True)

            L_CnADO.CursorLocation = CursorLocationEnum.adUseClient
            L_CnADO.Open(Dsn_Fi)
            InitConnection(L_CnADO)

            L_CmdADO.ActiveConnection = L_CnADO

            '--- Contrôle de la securité
            m_TestSecurity(L_CmdADO, "", p_strHstId, "")

            '-- Selection de la liste des statuts
            L_xmlResultat.Append("<hstlist i=""")
            L_xmlResultat.Append(p_strHstId)
            L_xmlResultat.Append(""">")

            L_sql.Append("SELECT STATUS,STATUS_DATE,STATUS_VUNAME FROM WMSTATUS_S_TFI WHERE REF_TFI = ")
            L_sql.Append(p_strHstId)
            L_sql.Append(" ORDER BY STATUS_DATE DESC ")

            '-- FIN DE PREPARATION DE LA COMMANDE
            L_CmdADO.CommandText = L_sql.ToString
            L_sql.Remove(0, L_sql.Length)
            L_RsADO = L_CmdADO.Execute

            '-- TRAITEMENT DU RESULTAt
            L_xmlResultat.Append("<status>")
            While Not L_RsADO.EOF
                L_xmlResultat.Append("<row>")
                DbDataBinding(L_xmlResultat, L_RsADO, False, False)
                L_xmlResultat.Append("</row>")
                L_RsADO.MoveNext()
            End While
            L_xmlResultat.Append("</status>")

            '-- FERMETURE DE LA CONNECTION
            L_RsADO.Close()
            ' The first recordset is closed and released before the command runs the second
            ' statement.
            L_RsADO = Nothing


            '-- Selection de la liste des evenement
            L_sql.Append("SELECT * from (SELECT EVENT.TYPE_EVT,EVENT.DATETIME_EVT,EVENT.LIBELLE1,EVENT.LIBELLE2,EVENT.LIBELLE3,EVENT.LIBELLE4  FROM EVENT where  NOMMODULE = 'P5CPDS') EVT WHERE EVT.LIBELLE1 like '% ")
            ' The id must be preceded by a space or a colon and followed by a space. For id 42,
            ' "file 42 sent" and "ref:42 ok" match, but "file 142 sent" does not. Only events of
            ' module P5CPDS are searched.
            L_sql.Append(p_strHstId)
            L_sql.Append(" %' OR EVT.LIBELLE1 like '%:")
            L_sql.Append(p_strHstId)
            L_sql.Append(" %'")

            '-- FIN DE PREPARATION DE LA COMMANDE
            L_CmdADO.CommandText = L_sql.ToString
            L_sql.Remove(0, L_sql.Length)
            L_RsADO = L_CmdADO.Execute

            '-- TRAITEMENT DU RESULTAt
            L_xmlResultat.Append("<evt>")
            While Not L_RsADO.EOF
                L_xmlResultat.Append("<row>")
                DbDataBinding(L_xmlResultat, L_RsADO, False, False)
                L_xmlResultat.Append("</row>")
                L_RsADO.MoveNext()
            End While
            L_xmlResultat.Append("</evt>")

            '-- FERMETURE DE LA CONNECTION
            L_RsADO.Close()
            L_RsADO = Nothing

            L_xmlResultat.Append("</hstlist>")

            L_CmdADO = Nothing
            L_CnADO.Close()
            L_CnADO = Nothing

            ImplHstSign = L_xmlResultat.ToString()
        Catch exADO As System.Exception
            FreeDbContext(L_RsADO, L_CmdADO, L_CnADO, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26005]" & exADO.Message & "<!--" & exADO.StackTrace & "-->")
            Else
                RaiseComException("[26005]" & exADO.Message)
            End If
        Finally
            L_sql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one page of transfer history limited to entities the current user has rights on. The
    ''' output holds column definitions, pagination data and the rows, each enriched with
    ''' post-transfer events and signature info. The count and data queries share the same join and
    ''' where text, so the page count matches the rows.
    ''' </summary>
    Public Function ImplHstTransfert(ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, _
                                     ByVal p_strFieldId As String, ByVal p_strOrderBy As String, ByVal p_iFilterId As Integer) As String
        Dim L_data As New StringBuilder(1024)
        Dim L_sqlcount As New StringBuilder(1024)
        Dim L_CnADO As New ADODB.Connection
        Dim L_CmdADO As New ADODB.Command
        Dim L_RsADO As Recordset = Nothing

        Dim L_xmlResultat As New StringBuilder(8192)

        ' Gestion des colonnes
        Dim L_hshFieldSQL As New Hashtable(12)
        Dim L_data_EnumField As IDictionaryEnumerator = Nothing
        Dim L_RequeteFiltre As New StringBuilder(512)

        ImplHstTransfert = String.Empty

        Try
            '-- INITIALISATION DES OBJETS DE CONNECTION
            InitCommand(L_CmdADO, True)

            L_CnADO.CursorLocation = CursorLocationEnum.adUseClient
            L_CnADO.Open(Dsn_Fi)
            InitConnection(L_CnADO)

            L_CmdADO.ActiveConnection = L_CnADO

            'Ajout de la chaine dans la requête
            If p_iFilterId > 0 Then
                ' A positive filter id makes FormatRequest append its stored condition to
                ' p_strWhere. Zero or negative uses p_strWhere alone.
                FormatRequest(L_CmdADO, p_iFilterId, L_RequeteFiltre)
                p_strWhere += L_RequeteFiltre.ToString()
            End If

            ' A transfer is visible when a WMRIGHTENTITY row, belonging to one of the user's
            ' WMREID values, matches its VPNAME, VFNAME, VCNAME, protocol and contract mode.
            L_sqlcount.Append("SELECT count(*) AS NUMELMNT FROM HST_TRF,WMRIGHTENTITY WHERE ")
            L_sqlcount.Append(" WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
            L_sqlcount.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
            ' The CASE maps a null or empty VCNAME on either side to '_TRUE_'. A right with no
            ' VCNAME therefore matches only transfers with no VCNAME; otherwise the two values
            ' must be equal.
            L_sqlcount.Append(" AND CASE WHEN WMRIGHTENTITY.VCNAME IS NULL OR WMRIGHTENTITY.VCNAME = '' THEN '_TRUE_' ELSE WMRIGHTENTITY.VCNAME END = CASE WHEN HST_TRF.VCNAME IS NULL OR HST_TRF.VCNAME = '' THEN '_TRUE_' ELSE CAST(HST_TRF.VCNAME AS CHAR(8)) END ")
            L_sqlcount.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
            L_sqlcount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
            L_sqlcount.Append(" AND WMRIGHTENTITY.WMREID in ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            ' Single quotes in the user name are doubled so the name stays inside the string
            ' literal.
            L_sqlcount.Append(Replace(User_Name, "'", "''"))
            L_sqlcount.Append("' ) ")
            ' Appended after the closing parenthesis, so non-empty where text must begin with a
            ' connector such as AND.
            L_sqlcount.Append(p_strWhere)

            '-- DEFINITION DES COLONNES
            If String.IsNullOrEmpty(p_strFieldId) Then
                ' Without a sort field the header carries fixed defaults, and the data query below
                ' falls back to DATETIME DESC.
                L_xmlResultat.Append("<lstfield filedid=""4001"" orderby=""desc"">")
            Else
                L_xmlResultat.Append("<lstfield ")
                L_xmlResultat.Append("filedid=""")
                L_xmlResultat.Append(p_strFieldId)
                L_xmlResultat.Append(""" orderby=""")
                L_xmlResultat.Append(p_strOrderBy)
                L_xmlResultat.Append(""">")
            End If

            ' m_GetField fills L_hshFieldSQL for the HSTTRANSFERT list and writes the field
            ' definitions into the header. As used below, its keys are column names and its values
            ' are field ids.
            m_GetField(L_hshFieldSQL, "HSTTRANSFERT", Nothing, L_xmlResultat, Nothing, Nothing)

            L_xmlResultat.Append("</lstfield>")

            '-- Requêtes
            L_data.Append("SELECT HST_TRF.* FROM HST_TRF,WMRIGHTENTITY WHERE ")
            L_data.Append(" WMRIGHTENTITY.VPNAME = CAST(HST_TRF.VPNAME AS CHAR(8))")
            L_data.Append(" AND WMRIGHTENTITY.VXNAME = CAST(HST_TRF.VFNAME AS CHAR(8))")
            L_data.Append(" AND CASE WHEN WMRIGHTENTITY.VCNAME IS NULL OR WMRIGHTENTITY.VCNAME = '' THEN '_TRUE_' ELSE WMRIGHTENTITY.VCNAME END = CASE WHEN HST_TRF.VCNAME IS NULL OR HST_TRF.VCNAME = '' THEN '_TRUE_' ELSE CAST(HST_TRF.VCNAME AS CHAR(8)) END ")
            L_data.Append(" AND WMRIGHTENTITY.PROTOCOLE = HST_TRF.TYPE_PTC")
            L_data.Append(" AND WMRIGHTENTITY.CONTRACTMODE = HST_TRF.MODETRF")
            L_data.Append(" AND WMRIGHTENTITY.WMREID in ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            L_data.Append(Replace(User_Name, "'", "''"))
            L_data.Append("' ) ")
            L_data.Append(p_strWhere)

            If String.IsNullOrEmpty(p_strFieldId) Then
                L_data.Append(" order by HST_TRF.DATETIME DESC")
            Else
                ' Scans for the column whose field id equals p_strFieldId, using an ordinal
                ' comparison. If none matches, no ORDER BY is added; p_strOrderBy is appended
                ' exactly as given.
                L_data_EnumField = L_hshFieldSQL.GetEnumerator
                While L_data_EnumField.MoveNext
                    If String.Compare(L_data_EnumField.Value.ToString, p_strFieldId) = 0 Then
                        L_data.Append(" order by HST_TRF.")
                        L_data.Append(L_data_EnumField.Key.ToString)
                        L_data.Append(" ")
                        L_data.Append(p_strOrderBy)
                    End If
                End While
            End If

            '-- Traitement de la pagination
            L_xmlResultat.Append(GetPagination(p_strCurrentPage, p_strPageSize, L_sqlcount.ToString, L_CmdADO, ""))

            ' GetPagination has already run the count query on this command. LimitSql now cuts the
            ' data query down to the requested page, in the SQL dialect chosen by Dsn_FiType.
            L_CmdADO.CommandText = LimitSql(L_data.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)
            L_data.Remove(0, L_data.Length)
            L_RsADO = L_CmdADO.Execute

            L_xmlResultat.Append("<hstlist>")
            ' An empty page still produces an empty hstlist element.
            If Not L_RsADO.EOF Then
                While Not L_RsADO.EOF
                    '-- VARIABLE PRIVEE
                    L_xmlResultat.Append("<row>")
                    DbDataBinding(L_xmlResultat, L_RsADO, False, False)
                    ' The two per-row lookups reuse L_CmdADO while L_RsADO is still being walked.
                    ' The client-side cursor keeps this recordset's rows locally, which allows
                    ' that reuse.
                    L_xmlResultat.Append(m_GetEventExitPostTrf(L_RsADO.Fields("NUMREQINT").Value.ToString, L_CmdADO))
                    L_xmlResultat.Append(m_GetInfoSign(L_RsADO.Fields("IDFICARCVFS").Value.ToString, L_CmdADO))
                    L_xmlResultat.Append("</row>")
                    L_RsADO.MoveNext()
                End While
            End If

            L_xmlResultat.Append("</hstlist>")

            '-- FERMETURE DE LA CONNECTION
            L_RsADO.Close()
            L_RsADO = Nothing
            L_CmdADO = Nothing
            L_CnADO.Close()
            L_CnADO = Nothing

            ImplHstTransfert = L_xmlResultat.ToString()
        Catch exADO As System.Exception
            FreeDbContext(L_RsADO, L_CmdADO, L_CnADO, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26014]" & exADO.Message & "<!--" & exADO.StackTrace & "-->")
            Else
                RaiseComException("[26014]" & exADO.Message)
            End If
        Finally
            L_data = Nothing
            L_data_EnumField = Nothing
            L_hshFieldSQL = Nothing
            L_RequeteFiltre = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the transfer history rows of one communication id, newest first. Each row is
    ''' enriched as in ImplHstTransfert, but there is no rights join and no pagination. Access is
    ''' checked by m_TestSecurity with the id as its third argument.
    ''' </summary>
    Public Function ImplHstCom(ByVal p_strHstId As String) As String
        Dim L_sql As New StringBuilder(1024)
        Dim L_CnADO As New ADODB.Connection
        Dim L_CmdADO As New ADODB.Command
        Dim L_RsADO As Recordset = Nothing

        Dim L_xmlResultat As New StringBuilder(4096)

        ImplHstCom = String.Empty

        Try
            '-- INITIALISATION DES OBJETS DE CONNECTION
            InitCommand(L_CmdADO, True)

            L_CnADO.CursorLocation = CursorLocationEnum.adUseClient
            L_CnADO.Open(Dsn_Fi)
            InitConnection(L_CnADO)

            L_CmdADO.ActiveConnection = L_CnADO

            '--- Contrôle de la sécurité
            m_TestSecurity(L_CmdADO, "", "", p_strHstId)

            '--- Selection des données
            L_sql.Append("SELECT HST_TRF.* FROM HST_TRF WHERE IDFICVFS = ")
            ' The id is appended unquoted, so it must be numeric text for the statement to parse.
            L_sql.Append(p_strHstId)
            L_sql.Append(" ORDER BY HST_TRF.DATETIME DESC")

            '-- FIN DE PREPARATION DE LA COMMANDE
            L_CmdADO.CommandText = L_sql.ToString
            L_sql.Remove(0, L_sql.Length)
            L_RsADO = L_CmdADO.Execute

            L_xmlResultat.Append("<hstlist i=""")
            L_xmlResultat.Append(p_strHstId)
            L_xmlResultat.Append(""">")
            While Not L_RsADO.EOF
                L_xmlResultat.Append("<row>")
                DbDataBinding(L_xmlResultat, L_RsADO, False, False)
                L_xmlResultat.Append(m_GetEventExitPostTrf(L_RsADO.Fields("NUMREQINT").Value.ToString, L_CmdADO))
                L_xmlResultat.Append(m_GetInfoSign(L_RsADO.Fields("IDFICARCVFS").Value.ToString, L_CmdADO))
                L_xmlResultat.Append("</row>")
                L_RsADO.MoveNext()
            End While
            L_xmlResultat.Append("</hstlist>")

            '-- FERMETURE DE LA CONNECTION
            L_RsADO.Close()
            L_RsADO = Nothing
            L_CmdADO = Nothing
            L_CnADO.Close()
            L_CnADO = Nothing

            ImplHstCom = L_xmlResultat.ToString()
        Catch exADO As System.Exception
            FreeDbContext(L_RsADO, L_CmdADO, L_CnADO, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26003]" & exADO.Message & "<!--" & exADO.StackTrace & "-->")
            Else
                RaiseComException("[26003]" & exADO.Message)
            End If
        Finally
            L_sql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the remises linked to a file id through PAYCORRID, paged by hand with Move and
    ''' GetRows. The work runs inside a transaction that is rolled back on success, so the method
    ''' only reads.
    ''' </summary>
    Public Function ImplPayLstHstRm(ByVal p_strHstId As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, _
                                      ByVal p_strPageSize As String) As String
        Dim L_xmlResultat As New StringBuilder(4096)
        Dim L_sql_count As New StringBuilder(1024)
        Dim L_sql_data As New StringBuilder(1024)
        Dim L_CnADO As New ADODB.Connection
        Dim L_CmdADO As New ADODB.Command
        Dim L_RsADO As Recordset = Nothing
        Dim L_tabValues As System.Array
        Dim i As Integer
        Dim L_strDate As String
        Dim L_iIdTrans As Integer = 0

        ImplPayLstHstRm = String.Empty
        Try
            '-- INITIALISATION DES OBJETS DE CONNECTION
            InitCommand(L_CmdADO, True)

            L_CnADO.CursorLocation = CursorLocationEnum.adUseClient
            ' For Dsn_FiType 1 the isolation level is set to read uncommitted. It takes effect for
            ' the transaction started by BeginTrans below.
            If Dsn_FiType = 1 Then
                L_CnADO.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            L_CnADO.Open(Dsn_Fi)

            InitConnection(L_CnADO)
            L_CmdADO.ActiveConnection = L_CnADO

            ' BeginTrans returns the transaction level. It is kept so the Catch can pass it to
            ' FreeDbContext.
            L_iIdTrans = L_CnADO.BeginTrans()

            '--- Contrôle de la sécurité
            m_TestSecurity(L_CmdADO, p_strHstId, "", "")

            ' Counts distinct IDREMISE values through a derived table, so each remise counts once
            ' however many VIR rows it has.
            L_sql_count.Append(" select count(*) AS NUMELMNT from ( select distinct VIR.IDREMISE from REMISE,VIR,(SELECT distinct IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            L_sql_count.Append(p_strHstId)
            L_sql_count.Append(") P WHERE ")
            L_sql_count.Append(" REMISE.IDREMISE = P.IDREMISE ")
            ' Inserted between two conditions, so it must be empty or start with a connector such
            ' as AND.
            L_sql_count.Append(p_strSqlWhere)
            L_sql_count.Append(" AND VIR.IDREMISE=REMISE.IDREMISE ) RC")

            L_sql_data.Append(" select distinct VIR.IDBATCH,VIR.IDREMISE,VIR.VIR_TYPE,REMISE.STATUS,REMISE.REC_DATE,REMISE.VUNAME,REMISE.FULLVUNAME,REMISE.LIB_REMISE from REMISE,VIR,(SELECT distinct IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            L_sql_data.Append(p_strHstId)
            L_sql_data.Append(") P WHERE ")
            L_sql_data.Append(" REMISE.IDREMISE = P.IDREMISE ")
            L_sql_data.Append(p_strSqlWhere)
            ' Rows come newest remise id first. The manual paging below depends on this fixed
            ' order.
            L_sql_data.Append(" AND VIR.IDREMISE=REMISE.IDREMISE ORDER BY VIR.IDREMISE DESC")

            '-- CONFIGURATION DE LA PAGINATION
            L_xmlResultat.Append(GetPagination(p_strCurrentPage, p_strPageSize, L_sql_count.ToString, L_CmdADO, ""))

            '-- REQUETE
            L_CmdADO.CommandText = L_sql_data.ToString
            L_sql_data.Remove(0, L_sql_data.Length)
            L_RsADO = L_CmdADO.Execute()

            If Not L_RsADO.EOF Then
                '-- TABLEAU DE DONNEES
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    '-- S'il existe une page courante
                    L_RsADO.Move(((CType(p_strCurrentPage, Integer)) - 1) * (CType(p_strPageSize, Integer)))
                    ' Move skips (page - 1) × size rows: page 3 with size 20 skips 40, and GetRows
                    ' then takes rows 41 to 60. A page past the end yields an empty 0 by 0 array,
                    ' so lsthstrm is written with no rows. Both values must be numeric text, or
                    ' CType throws.
                    If Not L_RsADO.EOF Then
                        L_tabValues = L_RsADO.GetRows(CType(p_strPageSize, Integer))
                    Else
                        L_tabValues = Array.CreateInstance(GetType(System.String), 0, 0)
                    End If
                Else
                    ' With no current page, the first page-size rows are taken.
                    L_tabValues = L_RsADO.GetRows(CType(p_strPageSize, Integer))
                End If

                ' The rows are now copied into the array, so the recordset can be closed before
                ' the XML is built.
                L_RsADO.Close()
                L_RsADO = Nothing

                L_xmlResultat.Append("<lsthstrm>")
                ' GetRows returns a fields-by-records array. The first index is the column in
                ' SELECT order (0 IDBATCH through 7 LIB_REMISE), and the second index is the
                ' record.
                For i = 0 To L_tabValues.GetLength(1) - 1
                    L_xmlResultat.Append("<row>")
                    L_xmlResultat.Append("<idbatch>")
                    L_xmlResultat.Append(L_tabValues.GetValue(0, i).ToString)
                    L_xmlResultat.Append("</idbatch>")
                    L_xmlResultat.Append("<idremise>")
                    L_xmlResultat.Append(L_tabValues.GetValue(1, i).ToString)
                    L_xmlResultat.Append("</idremise>")
                    L_xmlResultat.Append("<vir_type>")
                    L_xmlResultat.Append(L_tabValues.GetValue(2, i).ToString)
                    L_xmlResultat.Append("</vir_type>")
                    L_xmlResultat.Append("<status>")
                    L_xmlResultat.Append(L_tabValues.GetValue(3, i).ToString)
                    L_xmlResultat.Append("</status>")
                    ' Thread locale 1033 gives month-first dates; any other locale gives day-first
                    ' dates.
                    If GetThreadLocale = 1033 Then
                        L_strDate = (CType(L_tabValues.GetValue(4, i), DateTime)).ToString("MM/dd/yyyy")
                    Else
                        L_strDate = (CType(L_tabValues.GetValue(4, i), DateTime)).ToString("dd/MM/yyyy")
                    End If
                    L_xmlResultat.Append("<rec_date>")
                    L_xmlResultat.Append(L_strDate)
                    L_xmlResultat.Append("</rec_date>")
                    L_xmlResultat.Append("<vuname>")
                    L_xmlResultat.Append(L_tabValues.GetValue(5, i).ToString)
                    L_xmlResultat.Append("</vuname>")
                    ' The two free-text names go inside CDATA so markup characters in them need no
                    ' escaping.
                    L_xmlResultat.Append("<fullvuname><![CDATA[")
                    L_xmlResultat.Append(L_tabValues.GetValue(6, i).ToString)
                    L_xmlResultat.Append("]]></fullvuname>")
                    L_xmlResultat.Append("<lib_remise><![CDATA[")
                    L_xmlResultat.Append(L_tabValues.GetValue(7, i).ToString)
                    L_xmlResultat.Append("]]></lib_remise>")
                    L_xmlResultat.Append("</row>")
                Next i
                L_xmlResultat.Append("</lsthstrm>")
            Else ' Si aucun enregistrement alors on retourne le nombre d'enregistrement à 0 et pas d'enregistrement
                ' With no row, no lsthstrm element is written, and the result holds only the
                ' pagination part.
                L_RsADO = Nothing
            End If

            L_CmdADO = Nothing
            ' Rolling back closes the read-only transaction that BeginTrans opened.
            L_CnADO.RollbackTrans()
            L_CnADO.Close()
            L_CnADO = Nothing

            ImplPayLstHstRm = L_xmlResultat.ToString()
        Catch exADO As System.Exception
            ' Passes the transaction level so FreeDbContext can deal with the transaction left
            ' open by the failure.
            FreeDbContext(L_RsADO, L_CmdADO, L_CnADO, L_iIdTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26006]" & exADO.Message & "<!--" & exADO.StackTrace & "-->")
            Else
                RaiseComException("[26006]" & exADO.Message)
            End If
        Finally
            L_sql_count = Nothing
            L_sql_data = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the status history of one remise, newest first, as srm items with date, status, name
    ''' and cause. The PAYCORRID join keeps the remise only if it is linked to p_strHstId, which
    ''' m_TestSecurity checks first.
    ''' </summary>
    Public Function ImplPayHstRmStatusList(ByVal p_strHstId As String, ByVal p_strIdRemise As String) As String
        Dim L_xmlResultat As New StringBuilder(4096)
        Dim L_sql_data As New StringBuilder(1024)
        Dim L_CnADO As New ADODB.Connection
        Dim L_CmdADO As New ADODB.Command
        Dim L_RsADO As Recordset = Nothing
        Dim L_strDate As String
        Dim L_intStatus As Integer
        Dim L_iIdTrans As Integer = 0

        ImplPayHstRmStatusList = String.Empty

        Try
            '-- INITIALISATION DES OBJETS DE CONNECTION
            InitCommand(L_CmdADO, True)

            L_CnADO.CursorLocation = CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                L_CnADO.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            L_CnADO.Open(Dsn_Fi)

            InitConnection(L_CnADO)
            L_CmdADO.ActiveConnection = L_CnADO

            L_iIdTrans = L_CnADO.BeginTrans()

            '--- Contrôle de la sécurité
            m_TestSecurity(L_CmdADO, p_strHstId, "", "")

            '-- TABLEAU DE DONNEES
            L_sql_data.Append(" select distinct STATUS_REMISE.IDREMISE,STATUS_REMISE.STATUS,STATUS_REMISE.STATUS_DATE,STATUS_REMISE.STATUS_FULLVUNAME,STATUS_REMISE.CAUSE  from STATUS_REMISE,REMISE,(SELECT distinct IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            L_sql_data.Append(p_strHstId)
            L_sql_data.Append(") P where REMISE.IDREMISE=STATUS_REMISE.IDREMISE AND REMISE.IDREMISE=")
            ' Both ids are appended unquoted, so they must be numeric text.
            L_sql_data.Append(p_strIdRemise)
            L_sql_data.Append(" AND REMISE.IDREMISE = P.IDREMISE ")
            L_sql_data.Append(" order by STATUS_REMISE.STATUS_DATE DESC")

            '-- FIN DE PREPARATION DE LA COMMANDE
            L_CmdADO.CommandText = L_sql_data.ToString
            L_RsADO = L_CmdADO.Execute

            '-- TRAITEMENT DU RESULTAT
            L_xmlResultat.Append("<srm>")
            While Not L_RsADO.EOF
                ' Held as an integer so the status range can choose how the cause is written.
                L_intStatus = CType(L_RsADO.Fields("STATUS").Value, Integer)
                L_xmlResultat.Append("<item i=""")
                L_xmlResultat.Append(L_RsADO.Fields("IDREMISE").Value)
                L_xmlResultat.Append(""">")
                ' The same locale rule as the remise list applies, with the time of day added.
                If GetThreadLocale = 1033 Then
                    L_strDate = (CType(L_RsADO.Fields("STATUS_DATE").Value, DateTime)).ToString("MM/dd/yyyy HH:mm:ss")
                Else
                    L_strDate = (CType(L_RsADO.Fields("STATUS_DATE").Value, DateTime)).ToString("dd/MM/yyyy HH:mm:ss")
                End If
                L_xmlResultat.Append("<sd>")
                L_xmlResultat.Append(L_strDate)
                L_xmlResultat.Append("</sd>")
                L_xmlResultat.Append("<s>")
                L_xmlResultat.Append(L_RsADO.Fields("STATUS").Value)
                L_xmlResultat.Append("</s>")
                L_xmlResultat.Append("<sf><![CDATA[")
                L_xmlResultat.Append(L_RsADO.Fields("STATUS_FULLVUNAME").Value)
                L_xmlResultat.Append("]]></sf>")
                ' A null cause gives an empty sc element.
                If L_RsADO.Fields("CAUSE").Value IsNot DBNull.Value Then
                    ' For statuses 3001 to 3009 the cause prefix is normalised and the text is
                    ' passed through TranslateCause; other statuses output the cause unchanged.
                    ' Select Case True runs only the first case whose prefix matches. Replace then
                    ' rewrites every occurrence of that prefix in the text, not just the leading
                    ' one.
                    If L_intStatus >= 3001 AndAlso L_intStatus <= 3009 Then
                        Dim cause As String
                        cause = L_RsADO.Fields("CAUSE").Value.ToString
                        Select Case True
                            Case cause.StartsWith("ACK SWIFT")
                                cause = cause.Replace("ACK SWIFT", "SWIFT")

                            Case cause.StartsWith("MT010")
                                cause = cause.Replace("MT010", "SWIFT")

                            Case cause.StartsWith("MT011")
                                cause = cause.Replace("MT011", "SWIFT")
                            Case cause.StartsWith("MT019")
                                cause = cause.Replace("MT019", "SWIFT")
                        End Select
                        L_xmlResultat.Append("<sc><![CDATA[")
                        L_xmlResultat.Append(TranslateCause(cause))
                        L_xmlResultat.Append("]]></sc>")
                    Else
                        L_xmlResultat.Append("<sc><![CDATA[")
                        L_xmlResultat.Append(L_RsADO.Fields("CAUSE").Value)
                        L_xmlResultat.Append("]]></sc>")
                    End If
                Else
                    L_xmlResultat.Append("<sc><![CDATA[]]></sc>")
                End If

                L_xmlResultat.Append("</item>")
                L_RsADO.MoveNext()
            End While
            L_xmlResultat.Append("</srm>")

            '-- FERMETURE DE LA CONNECTION
            L_RsADO = Nothing
            L_CmdADO = Nothing
            ' The rollback ends the read-only transaction before the connection closes.
            L_CnADO.RollbackTrans()
            L_CnADO.Close()
            L_CnADO = Nothing

            ImplPayHstRmStatusList = L_xmlResultat.ToString()
        Catch exADO As System.Exception
            ' On failure the partial XML is dropped, and the function keeps its empty-string
            ' result.
            L_xmlResultat = Nothing
            FreeDbContext(L_RsADO, L_CmdADO, L_CnADO, L_iIdTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[26007]" & exADO.Message & "<!--" & exADO.StackTrace & "-->")
            Else
                RaiseComException("[26007]" & exADO.Message)
            End If
        Finally
            L_sql_data = Nothing
        End Try
    End Function

#End Region

End Class
