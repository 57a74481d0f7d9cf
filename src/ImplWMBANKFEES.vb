Imports ADODB
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Xml.XPath
Imports COMMONPAY
Imports SERVEROBRLib
Imports System.IO.Compression
Imports System.Globalization
Imports System.Runtime.InteropServices


'_____________________________________________________________________________
'++
'Class/Module : ImplBANKFEES
'
'Description : Implémentation COM du BO pour la gestion des WMCAMT086 (Bank fees)
'
'--
'_____________________________________________________________________________

Public Class ImplWMBANKFEES
    Inherits BASE

    ''' <summary>
    ''' Imports the Windows GetThreadLocale call, which returns the locale identifier of the calling
    ''' thread. ImplLstStmt uses it to choose between month-first and day-first output for the
    ''' statement period dates, instead of using the .NET culture.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetThreadLocale", CharSet:=CharSet.Auto)>
    Private Shared Function GetThreadLocale() As Integer
    End Function


#Region "WMCAMT086"
#Region "Detail rate"

    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    'TITLE : PUBLIC FONCTION M_GETDETAILSRATE

    'DESCRIPTION : récupère les Details Rate d'un statement

    'PARAMS : - p_strIdStmt IN VARCHAR2

    'RETURNS : VARCHAR2
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    Private Function m_GetDetailsRate(ByVal p_strIdStmt As String, ByRef p_oCmd As ADODB.Command) As String

        ' Builds the lstrate XML fragment for one statement. It uses the caller's command object,
        ' so the caller's CommandText is overwritten here. ImplLstStmt calls this once per
        ' statement row after its own list query has run. The result is an empty string when the
        ' statement id matches no row.
        Dim m_vSQL As New StringBuilder("", 1024)
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vReturn As New StringBuilder("", 4096)
        m_GetDetailsRate = ""

        Try
            ' The LEFT OUTER JOIN keeps the statement row even when it has no exchange-rate rows.
            ' In that case the recordset still holds one row: TAXCALCMTD is filled and the four
            ' rate columns are NULL. That row still produces an lstrate element with the i
            ' attribute and one row of empty cols.
            m_vSQL.Append("SELECT TAXCALCMTD,SRCCCY,TGTCCT,XCHGRATE,DESCRIPTION FROM WMCAMT086FEESSTMT ")
            m_vSQL.Append(" LEFT OUTER JOIN WMCAMT086DETAILSRATE ON WMCAMT086DETAILSRATE.IDSTMT = WMCAMT086FEESSTMT.IDSTMT WHERE WMCAMT086FEESSTMT.IDSTMT = ")
            ' The statement id is written into the SQL text as a bare literal with no quotes. It
            ' must therefore be numeric text, as it is when ImplLstStmt passes the IDSTMT field
            ' value.
            m_vSQL.Append(p_strIdStmt)

            p_oCmd.CommandText = m_vSQL.ToString

            m_oRdset = p_oCmd.Execute

            ' EOF here means no WMCAMT086FEESSTMT row has this IDSTMT. Nothing is appended in that
            ' case, so the function returns an empty string rather than an empty lstrate element.
            If Not m_oRdset.EOF Then

                ' TAXCALCMTD is taken from the first row only. Every row carries the same value
                ' because each one repeats the single statement row through the join. It is
                ' emitted once as the i attribute of lstrate.
                m_vReturn.Append("<lstrate i=""")
                m_vReturn.Append(m_oRdset.Fields("TAXCALCMTD").Value)
                m_vReturn.Append(""">")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    ' Each row gives one col per field except TAXCALCMTD, which is already in the
                    ' attribute. That leaves SRCCCY, TGTCCT, XCHGRATE and DESCRIPTION, named
                    ' exactly as the SELECT lists them.
                    For m_intCpt As Integer = 0 To m_oRdset.Fields.Count - 1
                        If String.Compare(m_oRdset.Fields(m_intCpt).Name, "TAXCALCMTD") <> 0 Then

                            m_vReturn.Append("<col i=""")
                            m_vReturn.Append(m_oRdset.Fields(m_intCpt).Name)

                            m_vReturn.Append("""><![CDATA[")

                            ' DbElmntBinding supplies the text for the field at this index.
                            ' Wrapping it in CDATA lets characters such as < and & pass without
                            ' XML escaping.
                            m_vReturn.Append(DbElmntBinding(m_oRdset, m_intCpt))

                            m_vReturn.Append("]]></col>")

                        End If
                    Next

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</lstrate>")

            End If

            ' The recordset is closed before the XML is returned. The shared command stays open
            ' for the caller's next use.
            m_oRdset.Close()
            m_oRdset = Nothing

            m_GetDetailsRate = m_vReturn.ToString

            Exit Function

        Catch e As Exception
            ' On failure the recordset and the caller's command are passed to FreeDbContext. The
            ' error then surfaces through RaiseComException with code 30009 as a prefix of the
            ' message.
            FreeDbContext(m_oRdset, p_oCmd, Nothing)
            ' WriteStackTrace is shared class state. Only the first error raised includes the
            ' stack trace, placed inside an XML comment. Once the flag is set, every later error,
            ' in any method here, carries only the code and the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30009]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                RaiseComException("[30009]" + e.Message)
            End If
        Finally
            ' Only the local builder reference is dropped here. The recordset is dealt with in the
            ' try body or in the Catch.
            m_vSQL = Nothing
        End Try

    End Function

#End Region

    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    'TITLE : PUBLIC FONCTION IMPLLSTSTMT

    'DESCRIPTION : L'équivalent de la fonction ListElements des classes d'implémentation standard
    'Permet d'appliquer la gestion des droits entity/contrat à une table dont le lien avec les 
    'Tables SETTLEMENT et WMCONTRACTBACKOFFICE passe par le mécanisme xface (les champs rattachables aux droits d'entité ou contrat 
    'ne sont pas directement présents dans la table principale)

    'PARAMS : - p_strSqlWhere IN VARCHAR2
    '         - p_strCurrentPage IN VARCHAR2
    '         - p_strPageSize IN VARCHAR2

    'RETURNS : VARCHAR2
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    Public Function ImplLstStmt(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        ' Returns one XML string. It holds a lstfield block of label ids, an optional pagination
        ' block, and a lststmt block with one row per visible statement, each row holding its
        ' nested lstrate. MapField maps each SQL column alias to the label id that becomes the i
        ' attribute of its col.
        Dim m_vReturn As New StringBuilder("", 4096)
        Dim MapField As New Hashtable(12)
        Dim m_strLstField As New StringBuilder("", 256)
        Dim m_strQuery As New StringBuilder("", 1024)
        Dim m_strSqlQuery As New StringBuilder("", 1024)

        ' Each call opens and closes its own connection. The command created here is shared with
        ' m_GetField, GetPagination and m_GetDetailsRate for the whole call.
        Dim m_oCn As ADODB.Connection = New ADODB.Connection
        Dim m_oCmd As ADODB.Command = New ADODB.Command
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vSQL As New StringBuilder("", 512)

        ImplLstStmt = ""

        Try


            'Initialisation des objets et récupération 
            'de la connexion à la base
            InitCommand(m_oCmd)

            ' A client-side cursor loads the full result into the recordset. The same command can
            ' then run m_GetDetailsRate for each row while this recordset is still being walked.
            m_oCn.CursorLocation = CursorLocationEnum.adUseClient
            ' Dsn_Fi is the connection string used by every entry point here. InitConnection must
            ' run after Open, and the command is bound to the connection only after that.
            m_oCn.Open(Dsn_Fi)

            InitConnection(m_oCn)

            'Association objet command et connexion
            m_oCmd.ActiveConnection = m_oCn

            'Construction de la Query COUNT
            '**********************************************************************
            m_strQuery.Append(" select count(*) AS NUMELMNT from WMCAMT086FILE,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            ' Quotes in User_Name are doubled so the name stays inside the SQL literal; for
            ' example ab'c is written as 'ab''c'. The subquery T gives the user's WMREID values.
            ' The WMRIGHTENTITY conditions below then keep only files whose four keys match an
            ' entity right held in mode 0.
            m_strQuery.Append(Replace(User_Name, "'", "''"))
            m_strQuery.Append("' ) T, WMCAMT086FEESSTMT ")
            ' The three aliases each pick one WMCAMT086RECAPAMOUNT row per statement, by COMPTPCD
            ' SCBT, TXTS and CTND. They are outer joins, so a statement lacking any of these
            ' totals is still counted. The count stays one per statement only while each code
            ' appears at most once per statement.
            m_strQuery.Append(" LEFT OUTER JOIN WMCAMT086RECAPAMOUNT HT ON HT.IDSTMT = WMCAMT086FEESSTMT.IDSTMT AND HT.COMPTPCD = 'SCBT'")
            m_strQuery.Append(" LEFT OUTER JOIN WMCAMT086RECAPAMOUNT TXS ON TXS.IDSTMT = WMCAMT086FEESSTMT.IDSTMT AND TXS.COMPTPCD = 'TXTS'")
            m_strQuery.Append(" LEFT OUTER JOIN WMCAMT086RECAPAMOUNT TTC ON TTC.IDSTMT = WMCAMT086FEESSTMT.IDSTMT AND TTC.COMPTPCD = 'CTND'")
            m_strQuery.Append(" WHERE ")

            ' The count query and the SELECT query below must keep identical FROM and WHERE parts.
            ' Otherwise the element count reported by GetPagination would not match the rows
            ' actually listed.
            m_strQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strQuery.Append(" And WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strQuery.Append(" And WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strQuery.Append(" And WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strQuery.Append(" And WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strQuery.Append(" And WMRIGHTENTITY.WMREID = T.WMREID ")
            ' Statements reach the rights check only through their file. WMCAMT086FEESSTMT has no
            ' entity columns of its own, so IDFILE is the link to VPNAME, VXNAME, VCNAME and
            ' PROTOCOLE.
            m_strQuery.Append(" And WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")

            ' The caller's filter is appended right after the last built-in condition. It must
            ' therefore be empty or begin with AND; a bare condition would join onto the IDFILE
            ' test and break the syntax.
            m_strQuery.Append(p_strSqlWhere)

            '**********************************************************************

            'Construction de la Query SELECT
            '**********************************************************************

            'Construction de la liste des champs 


            'On ajoute les champs en début de requete select
            m_vReturn.Append("<lstfield>")

            ' The model id "0" makes m_GetField use its built-in column set for CAMT086STMT. In
            ' one call it writes the item ids into m_vReturn, fills MapField and builds the select
            ' list in m_strLstField. These three outputs stay aligned only because they are filled
            ' together.
            m_GetField(MapField, "CAMT086STMT", "0", m_vReturn, m_strLstField, m_oCmd)

            m_vReturn.Append("</lstfield>")

            'Construction de la  requete SELECT
            m_strSqlQuery.Append(" SELECT WMCAMT086FEESSTMT.IDSTMT, ")

            'On ajoute les champs spécifiques aux notifications
            m_strSqlQuery.Append(m_strLstField.ToString)


            ' This repeats the FROM and WHERE of the count query word for word. Any change to the
            ' rights joins or the RECAPAMOUNT aliases must be made in both places.
            m_strSqlQuery.Append("  from WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT ")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086RECAPAMOUNT HT ON HT.IDSTMT = WMCAMT086FEESSTMT.IDSTMT AND HT.COMPTPCD = 'SCBT'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086RECAPAMOUNT TXS ON TXS.IDSTMT = WMCAMT086FEESSTMT.IDSTMT AND TXS.COMPTPCD = 'TXTS'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086RECAPAMOUNT TTC ON TTC.IDSTMT = WMCAMT086FEESSTMT.IDSTMT AND TTC.COMPTPCD = 'CTND'")
            m_strSqlQuery.Append(" WHERE ")
            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")

            ' The same caller filter is applied to both queries so that the page count and the
            ' page rows describe the same set.
            m_strSqlQuery.Append(p_strSqlWhere)

            ' Files are listed newest received first. Statements from the same file share
            ' DATE_TIME_REC, so their relative order is left to the database.
            m_strSqlQuery.Append(" ORDER BY WMCAMT086FILE.DATE_TIME_REC DESC ")

            '**********************************************************************

            If String.Compare(p_strPageSize, "1") <> 0 Then

                ' The pagination block is skipped only when the page size is exactly the text "1".
                ' The comparison is on strings, so "01" still gets pagination. When it runs,
                ' GetPagination executes the count query through the same command.
                m_vReturn.Append(GetPagination(p_strCurrentPage, p_strPageSize, m_strQuery.ToString, m_oCmd))

            End If


            ' LimitSql receives the full ordered query, the page size, the page number and the
            ' database type, and its result becomes the command text. The row loop below drops any
            ' SQLROWNUM column that appears in the paged result.
            m_oCmd.CommandText = LimitSql(m_strSqlQuery.ToString, p_strPageSize, p_strCurrentPage, Dsn_FiType)

            ' The builder is emptied once its text has been handed to LimitSql. It is not reused
            ' afterwards.
            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            ' With no visible statement on this page, no lststmt element is written at all. The
            ' lstfield block and any pagination block are still returned.
            If Not m_oRdset.EOF Then

                m_vReturn.Append("<lststmt>")

                While Not m_oRdset.EOF

                    ' The statement id travels only as the row's i attribute. The column loop
                    ' below skips IDSTMT so it is not repeated as a col.
                    m_vReturn.Append("<row i=""")
                    m_vReturn.Append(m_oRdset.Fields("IDSTMT").Value)
                    m_vReturn.Append(""">")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        ' The two period dates are the only columns formatted here. Their text
                        ' depends on the calling thread's locale rather than on the database's
                        ' format.
                        If String.Compare(m_oRdset.Fields(intCpt).Name, "FROMDATE") = 0 OrElse
                        String.Compare(m_oRdset.Fields(intCpt).Name, "TODATE") = 0 Then

                            ' A NULL date still produces a col with its label and empty CDATA, so
                            ' every row carries the same set of columns.
                            If m_oRdset.Fields(intCpt).Value Is DBNull.Value Then

                                m_vReturn.Append("<col i=""")
                                m_vReturn.Append(MapField(m_oRdset.Fields(intCpt).Name))
                                m_vReturn.Append("""><![CDATA[]]></col>")

                                '12887
                            ElseIf GetThreadLocale() = 1033 Then

                                ' For locale 1033 (US English) the date is written month first,
                                ' MM/dd/yyyy HH:mm:ss. Every other locale gets dd/MM/yyyy in the
                                ' branch below. Both include the time, which for imported period
                                ' dates is always 00:00:00.
                                m_vReturn.Append("<col i=""")
                                m_vReturn.Append(MapField(m_oRdset.Fields(intCpt).Name))
                                m_vReturn.Append("""><![CDATA[")
                                ' The field value is turned into text and parsed back with
                                ' DateTime.Parse under the current culture before reformatting.
                                ' The round trip relies on ToString and Parse using the same
                                ' culture.
                                m_vReturn.Append(DateTime.Parse(m_oRdset.Fields(intCpt).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                m_vReturn.Append("]]></col>")
                            Else
                                ' Every locale other than 1033 takes this branch, including
                                ' locales that normally write dates another way.
                                m_vReturn.Append("<col i=""")
                                m_vReturn.Append(MapField(m_oRdset.Fields(intCpt).Name))
                                m_vReturn.Append("""><![CDATA[")
                                m_vReturn.Append(DateTime.Parse(m_oRdset.Fields(intCpt).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                m_vReturn.Append("]]></col>")
                            End If
                            'fin 12887

                        ElseIf String.Compare(m_oRdset.Fields(intCpt).Name, "SQLROWNUM") <> 0 AndAlso
                        String.Compare(m_oRdset.Fields(intCpt).Name, "IDSTMT") <> 0 Then
                            ' All remaining columns are copied as plain text. A NULL value gives
                            ' an empty string through DBNull.ToString. The label comes from
                            ' MapField by column name; a name missing from MapField yields an
                            ' empty i attribute, because Hashtable returns Nothing for unknown
                            ' keys.
                            m_vReturn.Append("<col i=""")
                            m_vReturn.Append(MapField(m_oRdset.Fields(intCpt).Name))
                            m_vReturn.Append("""><![CDATA[")

                            ' Unlike the rate and detail fragments, this value is written with
                            ' Value.ToString() and not through DbElmntBinding.
                            m_vReturn.Append(m_oRdset.Fields(intCpt).Value.ToString())

                            m_vReturn.Append("]]></col>")

                        End If

                    Next

                    ' One extra query runs per listed statement, so a page of n statements costs n
                    ' + 1 SELECTs plus the count. The rate fragment is nested inside the
                    ' statement's row element, before it closes.
                    m_vReturn.Append(m_GetDetailsRate(m_oRdset.Fields("IDSTMT").Value.ToString(), m_oCmd))

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</lststmt>")

            End If

            ' The recordset, the command reference and the connection are released in that order
            ' before the XML is returned.
            m_oRdset.Close()
            m_oRdset = Nothing
            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            ImplLstStmt = m_vReturn.ToString()


        Catch e As Exception
            ' Any failure, including one raised inside m_GetDetailsRate or GetPagination, ends
            ' here. The open objects are passed to FreeDbContext and error code 30001 is raised.
            FreeDbContext(m_oRdset, m_oCmd, m_oCn)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30001]" & e.Message)
            End If
        Finally
            ' The Finally block only drops local references. The database objects are released in
            ' the try body or in the Catch.
            m_strQuery = Nothing
            m_strSqlQuery = Nothing
            MapField = Nothing
            m_strLstField = Nothing

        End Try

    End Function

    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    'TITLE : PUBLIC FONCTION M_IMPORTFILE

    'DESCRIPTION : Fonction d’entrée principale pour l'import

    'PARAMS : - p_strFilePath IN VARCHAR2

    'RETURNS : VOID
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    '4551 : remplacement reference fichier par reference dataitem
    '4459 : application des traitements MISC et FIX20
    Public Sub ImplImportFile(ByVal p_strFilePath As String, ByVal p_strVxName As String, ByVal p_strVcName As String, ByVal p_strPtc As String)

        ' Import order: the file is loaded into FastXmlFile and its namespace prefix is read, then
        ' a connection and transaction are opened. The BkSvcsBllgStmt header is stored as one
        ' WMCAMT086FILE row, then each BllgStmtGrp block is stored under that IDFILE, and the
        ' transaction is committed last. The same command object, and so the same transaction,
        ' carries every insert made by the helper methods.
        Dim m_objXmlDoc As FastXmlFile = Nothing
        Dim m_strBodyXml As Object = Nothing
        Dim m_stRsTraceId As String = "" 'IDFILE 
        Dim m_intTB As Integer = 0
        Dim m_oCn As ADODB.Connection = New ADODB.Connection
        Dim m_oCmd As ADODB.Command = New ADODB.Command
        Dim m_cmdText As New StringBuilder("", 1024)

        Dim Stream As IO.MemoryStream = Nothing
        Dim m_strXml As New StringBuilder("", 8192)
        Dim EncodeUTF8 As New System.Text.UTF8Encoding()
        Dim XMLNavigator As XPathNavigator = Nothing
        Dim m_strIdFile As String = ""
        Dim m_strNameSpace As String = ""
        Dim m_intCptr As Integer = 0


        m_objXmlDoc = Nothing

        ' m_GetNameSpace reads the file text directly to find the prefix, for example "ns2:",
        ' colon included. Every tag name and XPath below is that prefix concatenated with a local
        ' name. An unprefixed document gives an empty prefix.
        Try

            'Création de l'objet FastXmlFile
            m_objXmlDoc = New FastXmlFile

            'Chargement du document XML
            m_objXmlDoc.SetDoc(p_strFilePath)

            'Récupération du nameSpace du document
            m_strNameSpace = m_GetNameSpace(p_strFilePath)


            '********************************************************************
            'Ouverture de la connection 
            'Une transaction est démarrée lors de l'ouverture de la connexion
            '********************************************************************

            m_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The connection uses a client-side cursor like the list methods. Each helper's
            ' SELECT-by-GUID read-back then runs on the same command between inserts.
            m_oCn.Open(Dsn_Fi)

            InitConnection(m_oCn)

            ' BeginTrans returns the transaction nesting level. It is kept in m_intTB so the Catch
            ' block can pass it to FreeDbContext; nothing from this file is committed before
            ' CommitTrans.
            m_intTB = m_oCn.BeginTrans()

            'Association objet command et connexion
            m_oCmd.ActiveConnection = m_oCn

            ' The level check and the fetch that follows both call FirstXMLValue for the same tag,
            ' so the fetch starts again from the first match. When the tag is absent or empty,
            ' nothing is inserted and the empty transaction is simply committed.
            If m_BANKFEESXmlLevelOk(m_objXmlDoc, (m_strNameSpace & "BkSvcsBllgStmt")) Then
                'Récupère XMLValue(1)
                'm_strBodyXml stocke la structure XML du Body
                m_strBodyXml = m_objXmlDoc.FirstXMLValue(m_strNameSpace & "BkSvcsBllgStmt")
                ' The level check above already ruled out Nothing for this tag, so ToString can be
                ' called directly on the Object result.
                If Not String.IsNullOrEmpty(m_strBodyXml.ToString) Then

                    ' The extracted block is wrapped in a synthetic Document root with an XML
                    ' declaration. The helpers' XPath expressions, which all start at
                    ' /prefix:Document/, can then select it.
                    m_strXml.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                    m_strXml.Append("<")
                    m_strXml.Append(m_strNameSpace)
                    m_strXml.Append("Document")
                    ' With a prefix such as "ns2:", the text before the colon is bound to the
                    ' camt.086.001.01 namespace, giving xmlns:ns2="urn:…camt.086.001.01". With no
                    ' prefix no declaration is added, and the elements are matched without a
                    ' namespace.
                    m_strXml.Append(If(String.IsNullOrEmpty(m_strNameSpace), "", " xmlns:" & m_strNameSpace.Substring(0, m_strNameSpace.IndexOf(":")) & "=" & ControlChars.Quote & "urn:iso:std:iso:20022:tech:xsd:camt.086.001.01" & ControlChars.Quote))
                    m_strXml.Append(">")
                    m_strXml.Append(m_strBodyXml.ToString)
                    m_strXml.Append("</")
                    m_strXml.Append(m_strNameSpace)
                    m_strXml.Append("Document>")

                    ' The text is encoded as UTF-8 to match the declaration written above. The
                    ' XPathDocument is read from that in-memory stream.
                    Stream = New MemoryStream(EncodeUTF8.GetBytes(m_strXml.ToString), True)
                    Dim document As New XPathDocument(Stream)
                    XMLNavigator = document.CreateNavigator()

                    ' The new file row's IDFILE comes back through the ByRef m_strIdFile. It stays
                    ' empty when m_InsertCAMT086File skips the file (hidden or already .gz) or
                    ' cannot read the id back, and the statement loop below then does not run.
                    m_InsertCAMT086File(m_oCmd, XMLNavigator, m_strIdFile, p_strVxName, p_strVcName, p_strPtc, m_strNameSpace, p_strFilePath)

                    ' The builder, the body value and the stream are reset so the next wrapped
                    ' block starts from an empty buffer.
                    m_strXml.Remove(0, m_strXml.Length)
                    m_strBodyXml = Nothing
                    Stream.Dispose()
                    Stream = Nothing
                    XMLNavigator = Nothing

                    'Boucle principale : traitement du Body
                    If Not String.IsNullOrEmpty(m_strIdFile) AndAlso m_BANKFEESXmlLevelOk(m_objXmlDoc, (m_strNameSpace & "BllgStmtGrp")) Then

                        ' Each BllgStmtGrp block is fetched in turn: first with FirstXMLValue,
                        ' then with NextXMLValue after each one is stored. Each block is processed
                        ' as an isolated document.
                        m_strBodyXml = m_objXmlDoc.FirstXMLValue(m_strNameSpace & "BllgStmtGrp")
                        ' The loop stops when the next fetched value is an empty string. This is
                        ' how FastXmlFile signals that no further BllgStmtGrp block follows.
                        While Not String.IsNullOrEmpty(m_strBodyXml.ToString)

                            m_strXml.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                            m_strXml.Append("<")
                            m_strXml.Append(m_strNameSpace)
                            m_strXml.Append("Document")
                            m_strXml.Append(If(String.IsNullOrEmpty(m_strNameSpace), "", " xmlns:" & m_strNameSpace.Substring(0, m_strNameSpace.IndexOf(":")) & "=" & ControlChars.Quote & "urn:iso:std:iso:20022:tech:xsd:camt.086.001.01" & ControlChars.Quote))

                            m_strXml.Append(">")
                            m_strXml.Append(m_strBodyXml.ToString)
                            m_strXml.Append("</")
                            m_strXml.Append(m_strNameSpace)
                            m_strXml.Append("Document>")


                            ' A new XPathDocument is built for every group, so XPath in
                            ' m_InsertCAMT086FeesStmt only sees the current group and its
                            ' statements.
                            Stream = New MemoryStream(EncodeUTF8.GetBytes(m_strXml.ToString), True)
                            document = New XPathDocument(Stream)
                            XMLNavigator = document.CreateNavigator()

                            ' Every statement, rate, total and service row written for this group
                            ' hangs off m_strIdFile, directly or through the ids read back after
                            ' each insert.
                            m_InsertCAMT086FeesStmt(m_oCmd, XMLNavigator, m_strIdFile, m_strNameSpace)


                            m_strXml.Remove(0, m_strXml.Length)
                            m_strBodyXml = Nothing
                            Stream.Dispose()
                            Stream = Nothing
                            XMLNavigator = Nothing

                            ' NextXMLValue is called only after the current block's objects are
                            ' released. The loop condition above then tests the new value.
                            m_strBodyXml = m_objXmlDoc.NextXMLValue()

                        End While

                    End If
                End If
            End If

            ' The XML file is closed before the commit. In the error path it is closed in the
            ' Catch block instead.
            m_objXmlDoc.CloseDoc()

            ' The commit runs only after every group has been stored. A failure in any group jumps
            ' to the Catch before this line, so no partial commit happens in this method.
            m_oCn.CommitTrans()

            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            Exit Sub

        Catch e As Exception
            ' The document may still be open when an error occurs, so it is closed here before the
            ' database objects are handled.
            If m_objXmlDoc IsNot Nothing Then m_objXmlDoc.CloseDoc()
            ' The transaction level from BeginTrans is passed to FreeDbContext along with the
            ' command and connection. The error is then reported with code 30001, the same code
            ' ImplLstStmt uses.
            FreeDbContext(Nothing, m_oCmd, m_oCn, m_intTB)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30001]" & e.Message)
            End If
        Finally
            'Fermeture propre du document
            m_objXmlDoc = Nothing
            m_strBodyXml = Nothing
            m_strXml = Nothing
            XMLNavigator = Nothing
            Stream = Nothing
            EncodeUTF8 = Nothing
            m_strIdFile = Nothing
        End Try

    End Sub

    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    'TITLE : PRIVATE FONCTION M_BANKFEESXmlLevelOk

    'DESCRIPTION : lancement du parseur par niveau de tag XML

    'PARAMS : - p_objXmltDoc IN FastXmlFile
    '         - p_strXmlTag IN STRING

    'RETURNS : BOOLEAN
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    Private Function m_BANKFEESXmlLevelOk(ByRef p_objXmltDoc As FastXmlFile, ByVal p_strXmlTag As String) As Boolean

        ' Returns True only when FirstXMLValue finds the tag with a non-empty value. It performs
        ' the same FastXmlFile call that ImplImportFile repeats right afterwards to fetch the
        ' value.
        Dim m_strTemp As Object
        m_BANKFEESXmlLevelOk = True

        ' The tag name passed in already includes the namespace prefix.
        m_strTemp = p_objXmltDoc.FirstXMLValue(p_strXmlTag)

        ' Both a missing tag (Nothing) and an empty value count as absent.
        If m_strTemp Is Nothing OrElse String.IsNullOrEmpty(m_strTemp.ToString) Then
            m_BANKFEESXmlLevelOk = False
        End If

        m_strTemp = Nothing

    End Function

    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    'TITLE : PRIVATE FONCTION M_INSERTCAMT086File

    'DESCRIPTION : récupère le header du message BK FEES et insere le fichier dans la table WMCAMT086FILE

    'PARAMS : - p_oCmd IN ADODB.Command
    '         - p_objNavXml IN XPathNavigator
    '         - p_strFileId OUT STRING
    '         - p_strVxName IN STRING
    '         - p_strVcName IN STRING
    '         - p_strPtc IN STRING
    '         - p_strNameSpace IN STRING
    '         - p_strFilePath IN STRING

    'RETURNS : VOID
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    Private Sub m_InsertCAMT086File(ByRef p_oCmd As ADODB.Command, ByRef p_objNavXml As XPathNavigator, ByRef p_strFileId As String, ByVal p_strVxName As String, ByVal p_strVcName As String,
                                    ByVal p_strPtc As String, ByVal p_strNameSpace As String, ByVal p_strFilePath As String)

        ' Reads RptId from the report header, compresses the original file to a sibling .gz file,
        ' and stores its base64 text in WMCAMT086FILE with the entity, partner, channel and
        ' protocol code. The new row's IDFILE is then found again through a fresh GUID and
        ' returned in p_strFileId. It uses the caller's command, so its inserts belong to the
        ' caller's transaction.
        Dim m_objNodeIter As XPathNodeIterator = Nothing
        ' Maps the protocol text passed by the caller to the numeric PROTOCOLE value stored in the
        ' file row. That column is one of the four keys the list queries match against
        ' WMRIGHTENTITY.
        Dim m_hashtablePtc As Hashtable = New Hashtable(30)
        Dim m_strSQLQuery As New StringBuilder("", 1024)
        Dim cpt As Integer
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(p_objNavXml.NameTable)
        ' The insert returns no generated key. The GUID written with the row is the only handle
        ' used to select the new IDFILE afterwards.
        Dim m_strGuid As System.Guid = New Guid()
        Dim ReportId As String = ""
        Dim m_oFile As New FileInfo(p_strFilePath)

        Try

            ' A new GUID is drawn for each call, so two imports never read back each other's row.
            m_strGuid = Guid.NewGuid()

            'Peuplement de la hashtable pour la converstion du 
            'string vers le smallint du champs PROTOCOLE de la base
            m_hashtablePtc.Add("PSTD", "2")
            ' Spelled variants share one value: "PSTD" and "PST D" both give 2, while "ETB3", "ETB
            ' 3", "EDI3" and "EDI 3" all give 32. Each value is a distinct power of two. Hashtable
            ' keys here are case-sensitive, so a lower-case name finds nothing.
            m_hashtablePtc.Add("PST D", "2")
            m_hashtablePtc.Add("PSTE", "4")
            m_hashtablePtc.Add("PST E", "4")
            m_hashtablePtc.Add("ETB3", "32")
            m_hashtablePtc.Add("ETB 3", "32")
            m_hashtablePtc.Add("EDI3", "32")
            m_hashtablePtc.Add("EDI 3", "32")
            m_hashtablePtc.Add("ETB5", "64")
            m_hashtablePtc.Add("ETB 5", "64")
            m_hashtablePtc.Add("EDI5", "64")
            m_hashtablePtc.Add("EDI 5", "64")
            m_hashtablePtc.Add("FTP", "128")
            m_hashtablePtc.Add("SMTPPOP3", "256")
            m_hashtablePtc.Add("EMAIL", "256")
            m_hashtablePtc.Add("MSEXCH", "512")
            m_hashtablePtc.Add("IBMLN", "1024")
            m_hashtablePtc.Add("AFTP", "2048")
            m_hashtablePtc.Add("FTAM", "4096")
            m_hashtablePtc.Add("XMODEM", "8192")
            m_hashtablePtc.Add("XMD", "8192")
            m_hashtablePtc.Add("KERMIT", "16384")
            m_hashtablePtc.Add("KMT", "16384")
            m_hashtablePtc.Add("ASC", "32768")
            m_hashtablePtc.Add("FEDWIRES", "65536")
            m_hashtablePtc.Add("FDW", "65536")
            m_hashtablePtc.Add("HTTP", "131072")
            m_hashtablePtc.Add("X400", "262144")
            m_hashtablePtc.Add("MOM", "524288")
            ' An unknown protocol name returns Nothing from the Hashtable, and that Nothing
            ' becomes the PROTOCOLE parameter value.
            m_hashtablePtc.Add("EXTERNAL", "1048576")
            m_hashtablePtc.Add("EXT", "1048576")
            m_hashtablePtc.Add("BOLERO", "2097152")
            m_hashtablePtc.Add("BOL", "2097152")
            m_hashtablePtc.Add("COPYFILE", "4194304")
            m_hashtablePtc.Add("CPF", "4194304")
            m_hashtablePtc.Add("UBSXCH", "8388608")
            m_hashtablePtc.Add("UBS", "8388608")
            m_hashtablePtc.Add("ODFTP", "16777216")
            m_hashtablePtc.Add("OFTP", "16777216")
            m_hashtablePtc.Add("SOAP", "33554432")
            m_hashtablePtc.Add("SWIFTNET", "67108864")
            m_hashtablePtc.Add("SWIFT", "67108864")
            m_hashtablePtc.Add("AS2", "134217728")
            m_hashtablePtc.Add("EBICS", "268435456")
            m_hashtablePtc.Add("SFTP", "536870912")
            m_hashtablePtc.Add("PADEF", "1073741824")


            ' The prefix without its colon is registered for the same camt.086.001.01 URN that
            ' ImplImportFile declared on the synthetic root. Without this, prefixed XPath steps
            ' could not be resolved.
            If Not String.IsNullOrEmpty(p_strNameSpace) Then
                nsmgr.AddNamespace(p_strNameSpace.Substring(0, p_strNameSpace.IndexOf(":")), _
                "urn:iso:std:iso:20022:tech:xsd:camt.086.001.01")
            End If


            ' Selects the header block directly under the synthetic Document root.
            m_objNodeIter = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "BkSvcsBllgStmt", nsmgr)

            If Not m_objNodeIter Is Nothing Then

                ' MoveNext positions the iterator on the first match so that Current refers to the
                ' header element.
                m_objNodeIter.MoveNext()

                ' If RptHdr/RptId is absent, SelectSingleNode returns Nothing and reading Value
                ' throws. The import then fails with code 30003.
                ReportId = m_objNodeIter.Current.SelectSingleNode(p_strNameSpace & "RptHdr/" & p_strNameSpace & "RptId", nsmgr).Value

                ' The original file stays open for reading while its compressed copy is written.
                ' Opening it also fails at once if the path does not exist.
                Using originalFile As IO.FileStream = m_oFile.OpenRead()

                    ' Not binds to the attribute comparison before And is applied. The block runs
                    ' only when the file is not hidden and its extension is not ".gz". The
                    ' extension test is case-sensitive, so ".GZ" still passes. When skipped, no
                    ' row is inserted and p_strFileId stays empty.
                    If Not (File.GetAttributes(m_oFile.FullName) And FileAttributes.Hidden) = FileAttributes.Hidden And m_oFile.Extension <> ".gz" Then

                        ' File.Create writes name + ".gz" next to the original and replaces any
                        ' file already there.
                        Using compressedFile As IO.FileStream = IO.File.Create(m_oFile.FullName + ".gz")

                            Using output As IO.Compression.GZipStream = New IO.Compression.GZipStream(compressedFile, IO.Compression.CompressionMode.Compress)

                                ' The whole original stream is copied through the GZip compressor.
                                ' The inner Using closes the GZip stream, which completes the
                                ' compressed data before the file stream closes.
                                originalFile.CopyTo(output)

                            End Using

                        End Using

                        '24770 - Part A - insert compressed file
                        Using readStream As IO.FileStream = File.OpenRead(m_oFile.FullName + ".gz")

                            ' Creates a byte array and reads data from the byte stream.
                            Dim byteArray(readStream.Length - 1) As Byte
                            ' The array is sized from the .gz file length. The full compressed
                            ' content is then read into it in one call.
                            readStream.Read(byteArray, 0, CType(readStream.Length, Int32))

                            ' {fn now()} is the ODBC escape for the database's current time, so
                            ' DATE_TIME_REC is stamped by the server. The list methods later sort
                            ' on this column. The ? markers are bound by position, in the order of
                            ' the Append calls below.
                            m_strSQLQuery.Append("INSERT INTO WMCAMT086FILE(VPNAME,VXNAME,VCNAME,PROTOCOLE,DATE_TIME_REC,REPORTID,GUID,ORIFILE) VALUES (?,?,?,?,{fn now()},?,?,?)")
                            p_oCmd.CommandText = m_strSQLQuery.ToString()
                            ' ADO type 129 is adChar, so VPNAME, VXNAME and VCNAME are bound as
                            ' fixed-length 8-character strings. Entity_Name gives the entity; the
                            ' partner and channel names come from the caller.
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VPNAME", 129, ParameterDirectionEnum.adParamInput, 8, Entity_Name))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VXNAME", 129, ParameterDirectionEnum.adParamInput, 8, p_strVxName))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("VCNAME", 129, ParameterDirectionEnum.adParamInput, 8, p_strVcName))
                            ' Type 131 is adNumeric. Precision and scale are set afterwards
                            ' through index 3, which is the position of PROTOCOLE in the list;
                            ' inserting a parameter before it would move that index.
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("PROTOCOLE", 131, ParameterDirectionEnum.adParamInput, , m_hashtablePtc(p_strPtc)))
                            p_oCmd.Parameters(3).NumericScale = 0
                            p_oCmd.Parameters(3).Precision = 16
                            ' Type 202 is adVarWChar with a 35-character limit for RptId. Type 130
                            ' (adWChar) is used for the GUID text.
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("REPORTID", 202, ParameterDirectionEnum.adParamInput, 35, ReportId))
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuid.ToString()))
                            ' The compressed bytes are stored as base64 text in a long character
                            ' parameter. Base64 grows the data by a third; for example 3,000
                            ' compressed bytes become 4,000 characters.
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ORIFILE", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, Convert.ToBase64String(byteArray)))

                            ' adExecuteNoRecords tells ADO that the INSERT returns no rows, so no
                            ' recordset is built.
                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                            ' Parameters are deleted from the last index down to 0 so the
                            ' remaining indexes stay valid. The command must be empty before its
                            ' next statement, because parameters bind by position.
                            For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                                p_oCmd.Parameters.Delete(cpt)
                            Next

                            ' Reads back the generated IDFILE using the GUID just inserted, inside
                            ' the same transaction.
                            m_strSQLQuery.Append("SELECT IDFILE FROM WMCAMT086FILE WHERE GUID = ?")
                            p_oCmd.CommandText = m_strSQLQuery.ToString()
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuid.ToString()))

                            m_oRdset = p_oCmd.Execute

                            For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                                p_oCmd.Parameters.Delete(cpt)
                            Next

                            ' If no row is found, p_strFileId keeps its incoming value, which is
                            ' empty in ImplImportFile. No statement is then imported.
                            If Not m_oRdset.EOF Then
                                p_strFileId = m_oRdset.Fields("IDFILE").Value.ToString
                            End If

                            m_oRdset.Close()
                            m_oRdset = Nothing

                        End Using

                        ' The temporary .gz file is removed only after the insert and read-back
                        ' succeed. An exception earlier leaves it on disk.
                        File.Delete(m_oFile.FullName + ".gz")

                    End If
                End Using

            End If

            Exit Sub

        Catch e As Exception
            ' Only the recordset is passed to FreeDbContext; the command and transaction belong to
            ' ImplImportFile. The error is raised with code 30003 and reaches ImplImportFile's
            ' Catch.
            FreeDbContext(m_oRdset, Nothing, Nothing)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30003]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30003]" & e.Message)
            End If
        Finally
            m_objNodeIter = Nothing
            m_strSQLQuery = Nothing
            nsmgr = Nothing
            m_strGuid = Nothing
            m_oFile = Nothing
        End Try

    End Sub

    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    'TITLE : PRIVATE FONCTION M_INSERTCAMT086FeesStmt

    'DESCRIPTION : récupère les infos du bloc BllgStmt et insere les donnees dans la table WMCAMT086STMTREFCCY et WMCAMT086FEESSTMT

    'PARAMS : - p_oCmd IN ADODB.Command
    '         - p_objNavXml IN XPathNavigator
    '         - p_strFileId IN STRING
    '         - p_strNameSpace IN STRING

    'RETURNS : VOID
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    Private Sub m_InsertCAMT086FeesStmt(ByRef p_oCmd As ADODB.Command, ByRef p_objNavXml As XPathNavigator, ByVal p_strFileId As String, ByVal p_strNameSpace As String)

        ' Stores one BllgStmtGrp block. Group-level sender, receiver and GrpId are read once. Each
        ' BllgStmt is then inserted into WMCAMT086FEESSTMT and its IDSTMT read back by GUID. After
        ' that come its CcyXchg rates, its Compstn totals, and its Svc services, each service
        ' followed by its MtdB or MtdD tax rows. Child rows use the ids read back from their
        ' parent.
        Dim m_objNodeIter As XPathNodeIterator = Nothing
        Dim m_strXmlCache As String = String.Empty
        Dim cpt As Integer
        Dim m_objNodeChildIter As XPathNodeIterator = Nothing
        Dim m_strSQLQuery As New StringBuilder("", 1024)
        Dim m_strGuid As System.Guid = New Guid()
        Dim m_strIdStmt As String = ""
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(p_objNavXml.NameTable)
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_strGrpId As String = ""
        Dim m_strSenderAnyBic As String = ""
        Dim m_strSenderNm As String = ""
        Dim m_strRcvrAnyBic As String = ""
        Dim m_strRcvrNm As String = ""
        Dim m_strBkSvrcId As String = ""
        Dim m_strGuidRate As System.Guid = New Guid()
        Dim m_strIdRate As String = ""
        Dim m_strGuidSvrc As System.Guid = New Guid()
        Dim m_strIdSvrc As String = ""
        Dim m_objNodeIterSvrc As XPathNodeIterator = Nothing
        Dim m_objNodeIterSvrcDetails As XPathNodeIterator = Nothing
        Dim m_strGuidCalMethodB As System.Guid = New Guid()
        Dim m_strIdCalMethodB As String = ""
        Dim m_objNodeIterCalMethodB As XPathNodeIterator = Nothing
        Dim m_objNodeIterCalMethodDetails As XPathNodeIterator = Nothing
        Dim m_strGuidCalMethodD As System.Guid = New Guid()
        Dim m_strIdCalMethodD As String = ""
        Dim m_objNodeIterCalMethodD As XPathNodeIterator = Nothing
        Dim m_strSign As String = ""
        ' The three dates start as DBNull so that a missing tag is stored as NULL rather than a
        ' default date.
        Dim m_objFromDate As Object = DBNull.Value
        Dim m_objToDate As Object = DBNull.Value
        Dim m_objCreDtTm As Object = DBNull.Value

        Try
            ' Registers the document's prefix for the camt.086.001.01 URN, as m_InsertCAMT086File
            ' does. Every relative path below relies on it.
            If Not String.IsNullOrEmpty(p_strNameSpace) Then
                nsmgr.AddNamespace(p_strNameSpace.Substring(0, p_strNameSpace.IndexOf(":")), _
                "urn:iso:std:iso:20022:tech:xsd:camt.086.001.01")
            End If

            ' Selects the group element under the synthetic root to read the values shared by all
            ' its statements.
            m_objNodeIter = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "BllgStmtGrp", nsmgr)

            If Not m_objNodeIter Is Nothing Then

                ' Only the first match is read. Each call receives a document wrapped around a
                ' single BllgStmtGrp block.
                m_objNodeIter.MoveNext()

                ' GetTagValue reads a path relative to the given node. An empty result is treated
                ' as absent by the fallbacks below.
                m_strGrpId = GetTagValue(p_strNameSpace & "GrpId", m_objNodeIter.Current, nsmgr)
                ' The sender id is AnyBIC under OrgId, or BICFI under FIId when that is empty. If
                ' both are empty, SENDERID is stored empty and the lists show SENDERNM instead.
                m_strSenderAnyBic = GetTagValue(p_strNameSpace & "Sndr/" & p_strNameSpace & "Id/" & p_strNameSpace & "OrgId/" & p_strNameSpace & "AnyBIC", m_objNodeIter.Current, nsmgr)
                If String.IsNullOrEmpty(m_strSenderAnyBic) Then
                    m_strSenderAnyBic = GetTagValue(p_strNameSpace & "Sndr/" & p_strNameSpace & "Id/" & p_strNameSpace & "FIId/" & p_strNameSpace & "BICFI", m_objNodeIter.Current, nsmgr)
                End If
                m_strSenderNm = GetTagValue(p_strNameSpace & "Sndr/" & p_strNameSpace & "Nm", m_objNodeIter.Current, nsmgr)
                ' The receiver id tries three paths in order: OrgId/AnyBIC, then FIId/BICFI, then
                ' OrgId/Othr/Id. The first non-empty one is stored as RECEIVERID.
                m_strRcvrAnyBic = GetTagValue(p_strNameSpace & "Rcvr/" & p_strNameSpace & "Id/" & p_strNameSpace & "OrgId/" & p_strNameSpace & "AnyBIC", m_objNodeIter.Current, nsmgr)
                If String.IsNullOrEmpty(m_strRcvrAnyBic) Then
                    m_strRcvrAnyBic = GetTagValue(p_strNameSpace & "Rcvr/" & p_strNameSpace & "Id/" & p_strNameSpace & "FIId/" & p_strNameSpace & "BICFI", m_objNodeIter.Current, nsmgr)
                    If String.IsNullOrEmpty(m_strRcvrAnyBic) Then
                        m_strRcvrAnyBic = GetTagValue(p_strNameSpace & "Rcvr/" & p_strNameSpace & "Id/" & p_strNameSpace & "OrgId/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", m_objNodeIter.Current, nsmgr)
                    End If
                End If
                m_strRcvrNm = GetTagValue(p_strNameSpace & "Rcvr/" & p_strNameSpace & "Nm", m_objNodeIter.Current, nsmgr)

            End If

            m_objNodeIter = Nothing
            ' Selects every BllgStmt in the group. Each one becomes a WMCAMT086FEESSTMT row with
            ' the group values repeated.
            m_objNodeIter = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "BllgStmtGrp/" & p_strNameSpace & "BllgStmt", nsmgr)

            While m_objNodeIter.MoveNext

                ' A new GUID per statement marks its row so that IDSTMT can be selected right
                ' after the insert.
                m_strGuid = Guid.NewGuid()

                ' The INSERT text is assembled in two parts around the date parsing. The first
                ' part carries 10 placeholders and the second 13, matching the 23 listed columns.
                m_strSQLQuery.Append("INSERT INTO WMCAMT086FEESSTMT (IDFILE, GROUPID, SENDERID, SENDERNM, RECEIVERID, RECEIVERNM, STATEMENTID, FROMDATE, TODATE, CREATIONDATETIME, STATUS, ACCTLEVEL, CASHACCTID, CASHACCTCCY, COMPMETHOD, DEBITACCTID, ACCTBALCCY, SETTLECCY, TAXCALCMTD, TAXRGN, TAXNONRESCTRY, ACCTSVRCT, GUID) VALUES (?,?,?,?,?,?,?,?,?,?")

                m_strXmlCache = GetTagValue(p_strNameSpace & "FrToDt/" & p_strNameSpace & "FrDt", m_objNodeIter.Current, nsmgr)
                If String.IsNullOrEmpty(m_strXmlCache) Then
                    m_objFromDate = DBNull.Value
                Else
                    ' FrDt is a date without time. " 00:00:00" is appended so that "YYYY-MM-DD"
                    ' parses under the invariant culture as midnight; ToDt below is handled the
                    ' same way. A value that does not parse throws, and the import fails with code
                    ' 30004.
                    m_objFromDate = DateTime.Parse(m_strXmlCache & " 00:00:00", CultureInfo.InvariantCulture)
                End If

                m_strXmlCache = GetTagValue(p_strNameSpace & "FrToDt/" & p_strNameSpace & "ToDt", m_objNodeIter.Current, nsmgr)
                If String.IsNullOrEmpty(m_strXmlCache) Then
                    m_objToDate = DBNull.Value
                Else
                    m_objToDate = DateTime.Parse(m_strXmlCache & " 00:00:00", CultureInfo.InvariantCulture)
                End If

                m_strXmlCache = GetTagValue(p_strNameSpace & "CreDtTm", m_objNodeIter.Current, nsmgr)
                If String.IsNullOrEmpty(m_strXmlCache) Then
                    m_objCreDtTm = DBNull.Value
                Else
                    ' CreDtTm has its "T" separator replaced by a space and a trailing "Z"
                    ' removed. The time is therefore stored as written, without UTC conversion.
                    ' Any other offset text is left for DateTime.Parse to interpret.
                    m_objCreDtTm = DateTime.Parse(m_strXmlCache.Replace("T", " ").Replace("Z", ""), CultureInfo.InvariantCulture)
                End If

                ' This closes the VALUES list. The parameters below must be appended in exactly
                ' the column order, because ADO binds the ? markers by position.
                m_strSQLQuery.Append(",?,?,?,?,?,?,?,?,?,?,?,?,?)")

                p_oCmd.CommandText = m_strSQLQuery.ToString()

                ' IDFILE arrives as text from the read-back and is bound as adNumeric with
                ' precision 16 and scale 0. Index 0 is this first parameter.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDFILE", 131, ParameterDirectionEnum.adParamInput, , p_strFileId))
                p_oCmd.Parameters(0).NumericScale = 0
                p_oCmd.Parameters(0).Precision = 16
                ' The group values are repeated on every statement row of the group, as Unicode
                ' strings limited to 35 or 140 characters.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GROUPID", 202, ParameterDirectionEnum.adParamInput, 35, m_strGrpId))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SENDERID", 202, ParameterDirectionEnum.adParamInput, 35, m_strSenderAnyBic))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SENDERNM", 202, ParameterDirectionEnum.adParamInput, 140, m_strSenderNm))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("RECEIVERID", 202, ParameterDirectionEnum.adParamInput, 35, m_strRcvrAnyBic))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("RECEIVERNM", 202, ParameterDirectionEnum.adParamInput, 140, m_strRcvrNm))

                m_strXmlCache = GetTagValue(p_strNameSpace & "StmtId", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STATEMENTID", 202, ParameterDirectionEnum.adParamInput, 35, m_strXmlCache))

                ' adDBTimeStamp parameters take either the parsed DateTime or DBNull.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FROMDATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, , m_objFromDate))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TODATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, , m_objToDate))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CREATIONDATETIME", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, , m_objCreDtTm))

                m_strXmlCache = GetTagValue(p_strNameSpace & "Sts", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STATUS", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "AcctLvl", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCTLEVEL", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                ' The cash account id is the IBAN when present, otherwise the Othr/Id value under
                ' the same Id element.
                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "CshAcct/" & p_strNameSpace & "Id/" & p_strNameSpace & "IBAN", m_objNodeIter.Current, nsmgr)
                If String.IsNullOrEmpty(m_strXmlCache) Then
                    m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "CshAcct/" & p_strNameSpace & "Id/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", m_objNodeIter.Current, nsmgr)
                End If
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CASHACCTID", 202, ParameterDirectionEnum.adParamInput, 34, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "CshAcct/" & p_strNameSpace & "Ccy", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CASHACCTCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "CompstnMtd", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPMETHOD", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                ' The debit account id also falls back from IBAN to Othr/Id. The lists show
                ' CASHACCTID wherever DEBITACCTID is empty.
                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "DbtAcct/" & p_strNameSpace & "IBAN", m_objNodeIter.Current, nsmgr)
                If String.IsNullOrEmpty(m_strXmlCache) Then
                    m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "DbtAcct/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", m_objNodeIter.Current, nsmgr)
                End If
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DEBITACCTID", 202, ParameterDirectionEnum.adParamInput, 34, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "AcctBalCcyCd", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCTBALCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "SttlmCcyCd", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SETTLECCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "Tax/" & p_strNameSpace & "ClctnMtd", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXCALCMTD", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "Tax/" & p_strNameSpace & "Rgn", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXRGN", 202, ParameterDirectionEnum.adParamInput, 140, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "Tax/" & p_strNameSpace & "NonResCtry/" & p_strNameSpace & "Ctry", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXNONRESCTRY", 202, ParameterDirectionEnum.adParamInput, 2, m_strXmlCache))

                m_strXmlCache = GetTagValue(p_strNameSpace & "AcctChrtcs/" & p_strNameSpace & "AcctSvcrCtct/" & p_strNameSpace & "Nm", m_objNodeIter.Current, nsmgr)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ACCTSVRCT", 202, ParameterDirectionEnum.adParamInput, 140, m_strXmlCache))

                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuid.ToString()))

                ' Inserts the statement row. Its child rows cannot be written until IDSTMT is read
                ' back below.
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                ' Clears all parameters before the read-back query, which binds only the GUID.
                For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                    p_oCmd.Parameters.Delete(cpt)
                Next

                ' The command text is taken from the builder before it is cleared, so the builder
                ' can be reused for the child INSERTs.
                m_strSQLQuery.Append("SELECT IDSTMT FROM WMCAMT086FEESSTMT WHERE GUID = ?")
                p_oCmd.CommandText = m_strSQLQuery.ToString()
                m_strSQLQuery.Remove(0, m_strSQLQuery.Length)
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuid.ToString()))

                m_oRdset = p_oCmd.Execute

                For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                    p_oCmd.Parameters.Delete(cpt)
                Next

                ' m_strIdStmt is set only when the GUID row is found. Every rate, total and
                ' service row below is linked to it.
                If Not m_oRdset.EOF Then
                    m_strIdStmt = m_oRdset.Fields("IDSTMT").Value.ToString
                End If

                m_oRdset.Close()
                m_oRdset = Nothing

                ' Each CcyXchg child of the statement becomes one WMCAMT086DETAILSRATE row. This
                ' is what m_GetDetailsRate later reads back.
                m_objNodeChildIter = m_objNodeIter.Current.Select(p_strNameSpace & "CcyXchg", nsmgr)

                While m_objNodeChildIter.MoveNext

                    m_strSQLQuery.Append("INSERT INTO WMCAMT086DETAILSRATE (IDSTMT, SRCCCY, TGTCCT, XCHGRATE, DESCRIPTION) VALUES (?,?,?,?,?)")

                    p_oCmd.CommandText = m_strSQLQuery.ToString()

                    ' The statement id is bound as adNumeric precision 16 scale 0, the same way as
                    ' IDFILE above.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDSTMT", 131, ParameterDirectionEnum.adParamInput, , m_strIdStmt))
                    p_oCmd.Parameters(0).NumericScale = 0
                    p_oCmd.Parameters(0).Precision = 16

                    m_strXmlCache = GetTagValue(p_strNameSpace & "SrcCcy", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SRCCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "TrgtCcy", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TGTCCT", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "XchgRate", m_objNodeChildIter.Current, nsmgr)
                    ' Commas become dots before invariant parsing, so "1,2345" is stored as
                    ' 1.2345. An empty rate is stored as 0. A value with both separators, such as
                    ' "1.234,5", turns into "1.234.5" and fails to convert. Precision 19 and scale
                    ' 5 are set through index 3, the XCHGRATE position.
                    m_strXmlCache = m_strXmlCache.Replace(",", ".")
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("XCHGRATE", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                    p_oCmd.Parameters(3).NumericScale = 5
                    p_oCmd.Parameters(3).Precision = 19

                    m_strXmlCache = GetTagValue(p_strNameSpace & "Desc", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("DESCRIPTION", 202, ParameterDirectionEnum.adParamInput, 140, m_strXmlCache))

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                    For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                        p_oCmd.Parameters.Delete(cpt)
                    Next

                End While

                m_objNodeChildIter = Nothing
                ' Each Compstn child becomes one WMCAMT086RECAPAMOUNT row. The statement list
                ' joins these rows by their type code, SCBT, TXTS or CTND.
                m_objNodeChildIter = m_objNodeIter.Current.Select(p_strNameSpace & "Compstn", nsmgr)

                While m_objNodeChildIter.MoveNext

                    m_strSQLQuery.Append("INSERT INTO WMCAMT086RECAPAMOUNT (IDSTMT, COMPTPCD, COMPVALAMT, COMPVALCCY, COMPCCYTP) VALUES (?,?,?,?,?)")

                    p_oCmd.CommandText = m_strSQLQuery.ToString()

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDSTMT", 131, ParameterDirectionEnum.adParamInput, , m_strIdStmt))
                    p_oCmd.Parameters(0).NumericScale = 0
                    p_oCmd.Parameters(0).Precision = 16

                    m_strXmlCache = GetTagValue(p_strNameSpace & "Tp/" & p_strNameSpace & "Cd", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPTPCD", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                    ' Sgn "false", compared case-insensitively, makes the amount negative by
                    ' prefixing "-". An Amt of "150.00" with Sgn false is stored as -150. A
                    ' missing Sgn or "true" leaves it positive. Every signed amount below follows
                    ' this rule.
                    m_strSign = GetTagValue(p_strNameSpace & "Val/" & p_strNameSpace & "Sgn", m_objNodeChildIter.Current, nsmgr)
                    m_strXmlCache = GetTagValue(p_strNameSpace & "Val/" & p_strNameSpace & "Amt", m_objNodeChildIter.Current, nsmgr)
                    If String.Compare(m_strSign, "false", True) = 0 Then
                        m_strXmlCache = "-" & m_strXmlCache
                    End If
                    m_strXmlCache = m_strXmlCache.Replace(",", ".")
                    ' This amount is bound as type 14 (adDecimal), unlike the adNumeric amounts
                    ' elsewhere. Precision and scale go through index 2, the COMPVALAMT position.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPVALAMT", 14, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                    p_oCmd.Parameters(2).NumericScale = 5
                    p_oCmd.Parameters(2).Precision = 19

                    ' The currency is read from the Ccy attribute of Amt via the @Ccy step.
                    m_strXmlCache = GetTagValue(p_strNameSpace & "Val/" & p_strNameSpace & "Amt/@Ccy", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPVALCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "CcyTp", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("COMPCCYTP", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                    For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                        p_oCmd.Parameters.Delete(cpt)
                    Next

                End While

                m_objNodeChildIter = Nothing
                ' Each Svc child of the statement becomes one WMCAMT086LSTSRVCFACT row. It may be
                ' followed by one tax-method row and that method's tax detail rows.
                m_objNodeChildIter = m_objNodeIter.Current.Select(p_strNameSpace & "Svc", nsmgr)

                While m_objNodeChildIter.MoveNext

                    ' A new GUID per service lets IDSRVC be read back for the tax-method rows.
                    m_strGuidSvrc = Guid.NewGuid()

                    ' 18 columns and 18 placeholders. The parameters below follow this order, and
                    ' the precision settings use their positions: 5, 7, 11 and 13.
                    m_strSQLQuery.Append("INSERT INTO WMCAMT086LSTSRVCFACT (IDSTMT, BKSVRCID, BKSVRCDESC, CMONSVRCID, CMONSVRCIDISSR, SVRCVOL, SVRCCCY, SVRCUNITPRICAMT, SVRCUNITPRICCCY, SVRCPRICMTD, PMTMTD, ORGCHGPRICAMT, ORGCHGPRICCCY, ORGCHGSTTLAMT, ORGCHGSTTLCCY, TAXDESIGNCD, TAXDESIGNRGN, GUID) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)")

                    p_oCmd.CommandText = m_strSQLQuery.ToString()

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDSTMT", 131, ParameterDirectionEnum.adParamInput, , m_strIdStmt))
                    p_oCmd.Parameters(0).NumericScale = 0
                    p_oCmd.Parameters(0).Precision = 16

                    ' The bank service id is kept in m_strBkSvrcId because it is repeated on the
                    ' service's method row and on each tax detail row.
                    m_strBkSvrcId = GetTagValue(p_strNameSpace & "SvcDtl/" & p_strNameSpace & "BkSvc/" & p_strNameSpace & "Id", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BKSVRCID", 202, ParameterDirectionEnum.adParamInput, 35, m_strBkSvrcId))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "SvcDtl/" & p_strNameSpace & "BkSvc/" & p_strNameSpace & "Desc", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BKSVRCDESC", 202, ParameterDirectionEnum.adParamInput, 70, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "SvcDtl/" & p_strNameSpace & "BkSvc/" & p_strNameSpace & "CmonCd/" & p_strNameSpace & "Id", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CMONSVRCID", 202, ParameterDirectionEnum.adParamInput, 8, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "SvcDtl/" & p_strNameSpace & "BkSvc/" & p_strNameSpace & "CmonCd/" & p_strNameSpace & "Issr", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CMONSVRCIDISSR", 202, ParameterDirectionEnum.adParamInput, 8, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "SvcDtl/" & p_strNameSpace & "Vol", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCVOL", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                    ' Index 5 is SVRCVOL. Like the later indexes 7, 11 and 13, it is fixed by the
                    ' order of the Appends above, so adding a parameter earlier shifts all of
                    ' them.
                    p_oCmd.Parameters(5).NumericScale = 5
                    p_oCmd.Parameters(5).Precision = 19

                    m_strXmlCache = GetTagValue(p_strNameSpace & "Pric/" & p_strNameSpace & "Ccy", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                    m_strSign = GetTagValue(p_strNameSpace & "Pric/" & p_strNameSpace & "UnitPric/" & p_strNameSpace & "Sgn", m_objNodeChildIter.Current, nsmgr)
                    m_strXmlCache = GetTagValue(p_strNameSpace & "Pric/" & p_strNameSpace & "UnitPric/" & p_strNameSpace & "Amt", m_objNodeChildIter.Current, nsmgr)
                    If String.Compare(m_strSign, "false", True) = 0 Then
                        m_strXmlCache = "-" & m_strXmlCache
                    End If
                    m_strXmlCache = m_strXmlCache.Replace(",", ".")
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCUNITPRICAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                    p_oCmd.Parameters(7).NumericScale = 5
                    p_oCmd.Parameters(7).Precision = 19

                    m_strXmlCache = GetTagValue(p_strNameSpace & "Pric/" & p_strNameSpace & "UnitPric/" & p_strNameSpace & "Amt/@Ccy", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCUNITPRICCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "Pric/" & p_strNameSpace & "Mtd", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCPRICMTD", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "PmtMtd", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("PMTMTD", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))

                    m_strSign = GetTagValue(p_strNameSpace & "OrgnlChrgPric/" & p_strNameSpace & "Sgn", m_objNodeChildIter.Current, nsmgr)
                    m_strXmlCache = GetTagValue(p_strNameSpace & "OrgnlChrgPric/" & p_strNameSpace & "Amt", m_objNodeChildIter.Current, nsmgr)
                    If String.Compare(m_strSign, "false", True) = 0 Then
                        m_strXmlCache = "-" & m_strXmlCache
                    End If
                    m_strXmlCache = m_strXmlCache.Replace(",", ".")
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ORGCHGPRICAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                    p_oCmd.Parameters(11).NumericScale = 5
                    p_oCmd.Parameters(11).Precision = 19

                    m_strXmlCache = GetTagValue(p_strNameSpace & "OrgnlChrgPric/" & p_strNameSpace & "Amt/@Ccy", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ORGCHGPRICCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                    m_strSign = GetTagValue(p_strNameSpace & "OrgnlChrgSttlmAmt/" & p_strNameSpace & "Sgn", m_objNodeChildIter.Current, nsmgr)
                    m_strXmlCache = GetTagValue(p_strNameSpace & "OrgnlChrgSttlmAmt/" & p_strNameSpace & "Amt", m_objNodeChildIter.Current, nsmgr)
                    If String.Compare(m_strSign, "false", True) = 0 Then
                        m_strXmlCache = "-" & m_strXmlCache
                    End If
                    m_strXmlCache = m_strXmlCache.Replace(",", ".")
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ORGCHGSTTLAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                    p_oCmd.Parameters(13).NumericScale = 5
                    p_oCmd.Parameters(13).Precision = 19

                    m_strXmlCache = GetTagValue(p_strNameSpace & "OrgnlChrgSttlmAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("ORGCHGSTTLCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                    m_strXmlCache = GetTagValue(p_strNameSpace & "TaxDsgnt/" & p_strNameSpace & "Cd", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXDESIGNCD", 202, ParameterDirectionEnum.adParamInput, 4, m_strXmlCache))


                    m_strXmlCache = GetTagValue(p_strNameSpace & "TaxDsgnt/" & p_strNameSpace & "Rgn", m_objNodeChildIter.Current, nsmgr)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXDESIGNRGN", 202, ParameterDirectionEnum.adParamInput, 35, m_strXmlCache))

                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuidSvrc.ToString()))

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                    For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                        p_oCmd.Parameters.Delete(cpt)
                    Next

                    ' Reads back IDSRVC by the service GUID. m_strIdSvrc links the method row
                    ' below to this service.
                    m_strSQLQuery.Append("SELECT IDSRVC FROM WMCAMT086LSTSRVCFACT WHERE GUID = ?")
                    p_oCmd.CommandText = m_strSQLQuery.ToString()
                    m_strSQLQuery.Remove(0, m_strSQLQuery.Length)
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuidSvrc.ToString()))

                    m_oRdset = p_oCmd.Execute

                    For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                        p_oCmd.Parameters.Delete(cpt)
                    Next

                    If Not m_oRdset.EOF Then
                        m_strIdSvrc = m_oRdset.Fields("IDSRVC").Value.ToString
                    End If

                    m_oRdset.Close()
                    m_oRdset = Nothing

                    ' MtdB is looked for first. MtdD is examined only in the Else branch, so a
                    ' service carrying both stores only its MtdB data. Only the first MtdB node is
                    ' used.
                    m_objNodeIterCalMethodB = m_objNodeChildIter.Current.Select(p_strNameSpace & "TaxClctn/" & p_strNameSpace & "MtdB", nsmgr)

                    ' Count >= 1 checks that the node exists before MoveNext positions the
                    ' iterator on it.
                    If Not m_objNodeIterCalMethodB Is Nothing AndAlso m_objNodeIterCalMethodB.Count >= 1 Then

                        m_strGuidCalMethodB = Guid.NewGuid()

                        m_objNodeIterCalMethodB.MoveNext()

                        ' Nine columns and nine placeholders. The three signed amounts take their
                        ' precision through indexes 2, 4 and 6.
                        m_strSQLQuery.Append("INSERT INTO WMCAMT086CALMETHODB (IDSRVC, BKSVRCID, SVRCCHGHSTAMT, SVRCCHGHSTCCY, SVRCTAXHSTAMT, SVRCTAXHSTCCY, SVRCTAXPRICAMT, SVRCTAXPRICCCY, GUID) VALUES (?,?,?,?,?,?,?,?,?)")

                        p_oCmd.CommandText = m_strSQLQuery.ToString()

                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDSRVC", 131, ParameterDirectionEnum.adParamInput, , m_strIdSvrc))
                        p_oCmd.Parameters(0).NumericScale = 0
                        p_oCmd.Parameters(0).Precision = 16

                        ' BKSVRCID is repeated from the service, so method rows and detail rows
                        ' can be read without joining back to the service.
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BKSVRCID", 202, ParameterDirectionEnum.adParamInput, 35, m_strBkSvrcId))

                        m_strSign = GetTagValue(p_strNameSpace & "SvcChrgHstAmt/" & p_strNameSpace & "Sgn", m_objNodeIterCalMethodB.Current, nsmgr)
                        m_strXmlCache = GetTagValue(p_strNameSpace & "SvcChrgHstAmt/" & p_strNameSpace & "Amt", m_objNodeIterCalMethodB.Current, nsmgr)
                        If String.Compare(m_strSign, "false", True) = 0 Then
                            m_strXmlCache = "-" & m_strXmlCache
                        End If
                        m_strXmlCache = m_strXmlCache.Replace(",", ".")
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCCHGHSTAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                        p_oCmd.Parameters(2).NumericScale = 5
                        p_oCmd.Parameters(2).Precision = 19

                        m_strXmlCache = GetTagValue(p_strNameSpace & "SvcChrgHstAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeIterCalMethodB.Current, nsmgr)
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCCHGHSTCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                        m_strSign = GetTagValue(p_strNameSpace & "SvcTax/" & p_strNameSpace & "HstAmt/" & p_strNameSpace & "Sgn", m_objNodeIterCalMethodB.Current, nsmgr)
                        m_strXmlCache = GetTagValue(p_strNameSpace & "SvcTax/" & p_strNameSpace & "HstAmt/" & p_strNameSpace & "Amt", m_objNodeIterCalMethodB.Current, nsmgr)
                        If String.Compare(m_strSign, "false", True) = 0 Then
                            m_strXmlCache = "-" & m_strXmlCache
                        End If
                        m_strXmlCache = m_strXmlCache.Replace(",", ".")
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCTAXHSTAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                        p_oCmd.Parameters(4).NumericScale = 5
                        p_oCmd.Parameters(4).Precision = 19

                        m_strXmlCache = GetTagValue(p_strNameSpace & "SvcTax/" & p_strNameSpace & "HstAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeIterCalMethodB.Current, nsmgr)
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCTAXHSTCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                        m_strSign = GetTagValue(p_strNameSpace & "SvcTax/" & p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Sgn", m_objNodeIterCalMethodB.Current, nsmgr)
                        m_strXmlCache = GetTagValue(p_strNameSpace & "SvcTax/" & p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Amt", m_objNodeIterCalMethodB.Current, nsmgr)
                        If String.Compare(m_strSign, "false", True) = 0 Then
                            m_strXmlCache = "-" & m_strXmlCache
                        End If
                        m_strXmlCache = m_strXmlCache.Replace(",", ".")
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCTAXPRICAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                        p_oCmd.Parameters(6).NumericScale = 5
                        p_oCmd.Parameters(6).Precision = 19

                        m_strXmlCache = GetTagValue(p_strNameSpace & "SvcTax/" & p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeIterCalMethodB.Current, nsmgr)
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCTAXPRICCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuidCalMethodB.ToString()))

                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                        For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                            p_oCmd.Parameters.Delete(cpt)
                        Next

                        m_strSQLQuery.Append("SELECT IDMETHODB FROM WMCAMT086CALMETHODB WHERE GUID = ?")
                        p_oCmd.CommandText = m_strSQLQuery.ToString()
                        m_strSQLQuery.Remove(0, m_strSQLQuery.Length)
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuidCalMethodB.ToString()))

                        m_oRdset = p_oCmd.Execute

                        For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                            p_oCmd.Parameters.Delete(cpt)
                        Next

                        If Not m_oRdset.EOF Then
                            m_strIdCalMethodB = m_oRdset.Fields("IDMETHODB").Value.ToString
                        End If

                        m_oRdset.Close()
                        m_oRdset = Nothing

                        ' Each TaxId under MtdB becomes a WMCAMT086CALMETHODBDETAILS row linked by
                        ' IDMETHODB. m_GetDetailsMethod later reads them for TAXCALCMTD "MTDB".
                        m_objNodeIterCalMethodDetails = m_objNodeIterCalMethodB.Current.Select(p_strNameSpace & "TaxId", nsmgr)

                        While m_objNodeIterCalMethodDetails.MoveNext

                            m_strSQLQuery.Append("INSERT INTO WMCAMT086CALMETHODBDETAILS (IDMETHODB, BKSVRCID, TAXID, TAXDESC, TAXRATE, TAXHSTAMT, TAXHSTCCY, TAXPRICAMT, TAXPRICCCY) VALUES (?,?,?,?,?,?,?,?,?)")

                            p_oCmd.CommandText = m_strSQLQuery.ToString()

                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDMETHODB", 131, ParameterDirectionEnum.adParamInput, , m_strIdCalMethodB))
                            p_oCmd.Parameters(0).NumericScale = 0
                            p_oCmd.Parameters(0).Precision = 16

                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BKSVRCID", 202, ParameterDirectionEnum.adParamInput, 35, m_strBkSvrcId))

                            m_strXmlCache = GetTagValue(p_strNameSpace & "Nb", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXID", 202, ParameterDirectionEnum.adParamInput, 35, m_strXmlCache))

                            m_strXmlCache = GetTagValue(p_strNameSpace & "Desc", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXDESC", 202, ParameterDirectionEnum.adParamInput, 140, m_strXmlCache))

                            m_strXmlCache = GetTagValue(p_strNameSpace & "Rate", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            m_strXmlCache = m_strXmlCache.Replace(",", ".")
                            ' The tax rate follows the same comma-to-dot and empty-to-0 rule as
                            ' the other numbers. Its precision is set through index 4, and the two
                            ' amounts after it through indexes 5 and 7.
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXRATE", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                            p_oCmd.Parameters(4).NumericScale = 5
                            p_oCmd.Parameters(4).Precision = 19

                            m_strSign = GetTagValue(p_strNameSpace & "HstAmt/" & p_strNameSpace & "Sgn", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            m_strXmlCache = GetTagValue(p_strNameSpace & "HstAmt/" & p_strNameSpace & "Amt", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            If String.Compare(m_strSign, "false", True) = 0 Then
                                m_strXmlCache = "-" & m_strXmlCache
                            End If
                            m_strXmlCache = m_strXmlCache.Replace(",", ".")
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXHSTAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                            p_oCmd.Parameters(5).NumericScale = 5
                            p_oCmd.Parameters(5).Precision = 19

                            m_strXmlCache = GetTagValue(p_strNameSpace & "HstAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXHSTCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                            m_strSign = GetTagValue(p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Sgn", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            m_strXmlCache = GetTagValue(p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Amt", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            If String.Compare(m_strSign, "false", True) = 0 Then
                                m_strXmlCache = "-" & m_strXmlCache
                            End If
                            m_strXmlCache = m_strXmlCache.Replace(",", ".")
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXPRICAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                            p_oCmd.Parameters(7).NumericScale = 5
                            p_oCmd.Parameters(7).Precision = 19

                            m_strXmlCache = GetTagValue(p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeIterCalMethodDetails.Current, nsmgr)
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXPRICCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                            For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                                p_oCmd.Parameters.Delete(cpt)
                            Next

                        End While

                        m_objNodeIterCalMethodDetails = Nothing
                        m_objNodeIterCalMethodB = Nothing

                    Else

                        ' MtdD carries only the tax pricing amount and its currency. Its TaxId
                        ' details omit the host amount columns that MtdB details have.
                        m_objNodeIterCalMethodD = m_objNodeChildIter.Current.Select(p_strNameSpace & "TaxClctn/" & p_strNameSpace & "MtdD", nsmgr)

                        If Not m_objNodeIterCalMethodD Is Nothing AndAlso m_objNodeIterCalMethodD.Count >= 1 Then

                            m_strGuidCalMethodD = Guid.NewGuid()

                            m_objNodeIterCalMethodD.MoveNext()

                            m_strSQLQuery.Append("INSERT INTO WMCAMT086CALMETHODD (IDSRVC, BKSVRCID, SVRCTAXPRICAMT, SVRCTAXPRICCCY, GUID) VALUES (?,?,?,?,?)")

                            p_oCmd.CommandText = m_strSQLQuery.ToString()

                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDSRVC", 131, ParameterDirectionEnum.adParamInput, , m_strIdSvrc))
                            p_oCmd.Parameters(0).NumericScale = 0
                            p_oCmd.Parameters(0).Precision = 16

                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BKSVRCID", 202, ParameterDirectionEnum.adParamInput, 35, m_strBkSvrcId))

                            m_strSign = GetTagValue(p_strNameSpace & "SvcTaxPricAmt/" & p_strNameSpace & "Sgn", m_objNodeIterCalMethodD.Current, nsmgr)
                            m_strXmlCache = GetTagValue(p_strNameSpace & "SvcTaxPricAmt/" & p_strNameSpace & "Amt", m_objNodeIterCalMethodD.Current, nsmgr)
                            If String.Compare(m_strSign, "false", True) = 0 Then
                                m_strXmlCache = "-" & m_strXmlCache
                            End If
                            m_strXmlCache = m_strXmlCache.Replace(",", ".")
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCTAXPRICAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                            p_oCmd.Parameters(2).NumericScale = 5
                            p_oCmd.Parameters(2).Precision = 19

                            m_strXmlCache = GetTagValue(p_strNameSpace & "SvcTaxPricAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeIterCalMethodD.Current, nsmgr)
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("SVRCTAXPRICCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuidCalMethodD.ToString()))

                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                            For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                                p_oCmd.Parameters.Delete(cpt)
                            Next

                            m_strSQLQuery.Append("SELECT IDMETHODD FROM WMCAMT086CALMETHODD WHERE GUID = ?")
                            p_oCmd.CommandText = m_strSQLQuery.ToString()
                            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("GUID", 130, ParameterDirectionEnum.adParamInput, 50, m_strGuidCalMethodD.ToString()))

                            m_oRdset = p_oCmd.Execute

                            For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                                p_oCmd.Parameters.Delete(cpt)
                            Next

                            If Not m_oRdset.EOF Then
                                m_strIdCalMethodD = m_oRdset.Fields("IDMETHODD").Value.ToString
                            End If

                            m_oRdset.Close()
                            m_oRdset = Nothing

                            ' Each TaxId under MtdD becomes a WMCAMT086CALMETHODDDETAILS row
                            ' linked by IDMETHODD. m_GetDetailsMethod reads these for "MTDD".
                            m_objNodeIterCalMethodDetails = m_objNodeIterCalMethodD.Current.Select(p_strNameSpace & "TaxId", nsmgr)

                            While m_objNodeIterCalMethodDetails.MoveNext

                                m_strSQLQuery.Append("INSERT INTO WMCAMT086CALMETHODDDETAILS (IDMETHODD, BKSVRCID, TAXID, TAXDESC, TAXRATE, TAXPRICAMT, TAXPRICCCY) VALUES (?,?,?,?,?,?,?)")

                                p_oCmd.CommandText = m_strSQLQuery.ToString()

                                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDMETHODD", 131, ParameterDirectionEnum.adParamInput, , m_strIdCalMethodD))
                                p_oCmd.Parameters(0).NumericScale = 0
                                p_oCmd.Parameters(0).Precision = 16

                                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("BKSVRCID", 202, ParameterDirectionEnum.adParamInput, 35, m_strBkSvrcId))

                                m_strXmlCache = GetTagValue(p_strNameSpace & "Nb", m_objNodeIterCalMethodDetails.Current, nsmgr)
                                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXID", 202, ParameterDirectionEnum.adParamInput, 35, m_strXmlCache))

                                m_strXmlCache = GetTagValue(p_strNameSpace & "Desc", m_objNodeIterCalMethodDetails.Current, nsmgr)
                                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXDESC", 202, ParameterDirectionEnum.adParamInput, 140, m_strXmlCache))

                                m_strXmlCache = GetTagValue(p_strNameSpace & "Rate", m_objNodeIterCalMethodDetails.Current, nsmgr)
                                m_strXmlCache = m_strXmlCache.Replace(",", ".")
                                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXRATE", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                                p_oCmd.Parameters(4).NumericScale = 5
                                p_oCmd.Parameters(4).Precision = 19

                                m_strSign = GetTagValue(p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Sgn", m_objNodeIterCalMethodDetails.Current, nsmgr)
                                m_strXmlCache = GetTagValue(p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Amt", m_objNodeIterCalMethodDetails.Current, nsmgr)
                                If String.Compare(m_strSign, "false", True) = 0 Then
                                    m_strXmlCache = "-" & m_strXmlCache
                                End If
                                m_strXmlCache = m_strXmlCache.Replace(",", ".")
                                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXPRICAMT", 131, ParameterDirectionEnum.adParamInput, , If(String.IsNullOrEmpty(m_strXmlCache), 0, Convert.ToDecimal(m_strXmlCache, NumberFormatInfo.InvariantInfo))))
                                p_oCmd.Parameters(5).NumericScale = 5
                                p_oCmd.Parameters(5).Precision = 19

                                m_strXmlCache = GetTagValue(p_strNameSpace & "PricgAmt/" & p_strNameSpace & "Amt/@Ccy", m_objNodeIterCalMethodDetails.Current, nsmgr)
                                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("TAXPRICCCY", 202, ParameterDirectionEnum.adParamInput, 3, m_strXmlCache))

                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                                m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                                For cpt = p_oCmd.Parameters.Count - 1 To 0 Step -1
                                    p_oCmd.Parameters.Delete(cpt)
                                Next

                            End While

                            m_objNodeIterCalMethodDetails = Nothing
                            m_objNodeIterCalMethodD = Nothing

                        End If

                    End If

                End While

                m_objNodeChildIter = Nothing

            End While

            m_objNodeIter = Nothing

            Exit Sub

        Catch e As Exception
            ' Only the read-back recordset is passed to FreeDbContext here; the command belongs to
            ' ImplImportFile. The error is raised with code 30004 and then passes through the
            ' caller's Catch.
            FreeDbContext(m_oRdset, Nothing, Nothing)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30004]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30004]" & e.Message)
            End If
        Finally
            m_objNodeIter = Nothing
            m_strSQLQuery = Nothing
            m_strXmlCache = Nothing
            nsmgr = Nothing
            m_strGrpId = Nothing
            m_strSenderAnyBic = Nothing
            m_strSenderNm = Nothing
            m_strRcvrAnyBic = Nothing
            m_strBkSvrcId = Nothing
            m_strRcvrNm = Nothing
            m_strGuidRate = Nothing
            m_strIdRate = Nothing
            m_strGuidSvrc = Nothing
            m_strIdSvrc = Nothing
            m_objNodeIterSvrc = Nothing
            m_objNodeIterSvrcDetails = Nothing
            m_strGuidCalMethodB = Nothing
            m_strIdCalMethodB = Nothing
            m_objNodeIterCalMethodB = Nothing
            m_objNodeIterCalMethodDetails = Nothing
            m_strGuidCalMethodD = Nothing
            m_strIdCalMethodD = Nothing
            m_objNodeIterCalMethodD = Nothing
        End Try

    End Sub
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    'TITLE : PRIVATE FONCTION M_UnGzipFile

    'DESCRIPTION : décompression de données gzippées

    'PARAMS : -p_strData IN VARCHAR2

    'RETURNS : VOID
    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$

    Private Sub m_UnGzip(ByVal p_strData As String)

        'TRANSFORMER vbbin > vbtext
        'Remplacer dans ORIFILE file par "file.gz" et le datatype par 130
        'et utiliser le code suivant

        Dim fileToDecompress As New FileInfo("c:   \TEST.gz")
        ' The base64 text is decoded and written to the .gz path, then decompressed into a file
        ' with the same name minus its extension. This reverses the storage done in
        ' m_InsertCAMT086File, where ORIFILE holds the base64 of the gzip bytes.
        Dim writeStream As FileStream = fileToDecompress.OpenWrite
        ' The input must be valid base64; anything else makes FromBase64String throw.
        Dim toGzip() As Byte = Convert.FromBase64String(p_strData)
        writeStream.Write(toGzip, 0, toGzip.GetLength(0))
        writeStream.Close()


        Using originalFileStream As FileStream = fileToDecompress.OpenRead()

            Dim currentFileName As String = fileToDecompress.FullName
            ' The extension is cut off the full name, so "TEST.gz" becomes "TEST". File.Create
            ' below replaces any file already at that path.
            Dim newFileName As String = currentFileName.Remove(currentFileName.Length - fileToDecompress.Extension.Length)

            Using decompressedFileStream As FileStream = File.Create(newFileName)

                Using decompressionStream As GZipStream = New GZipStream(originalFileStream, CompressionMode.Decompress)
                    ' The gzip stream reads from the compressed file and writes all decompressed
                    ' bytes to the new file. The nested Using blocks close the streams in reverse
                    ' order.
                    decompressionStream.CopyTo(decompressedFileStream)

                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Fills three outputs together: item label ids into p_strXml, column alias to label id pairs
    ''' into p_objField, and the SQL select list into p_strField. The order of items matches the
    ''' order of the select columns. Hashtable.Add throws on a duplicate key, so the same map cannot
    ''' be filled twice.
    ''' </summary>
    Private Sub m_GetField(ByRef p_objField As Hashtable, ByVal p_strDataType As String, ByVal p_strIdModel As String, ByRef p_strXml As StringBuilder, _
                            ByRef p_strField As StringBuilder, Optional ByRef p_oCmd As ADODB.Command = Nothing)

        ' Only the two data types CAMT086STMT and CAMT086SRVC add anything. Any other type leaves
        ' all three outputs untouched.
        If String.Compare(p_strDataType, "CAMT086STMT") = 0 Then

            ' The built-in set applies when the model id is Nothing or "0", or when no command is
            ' given. Any other model id adds nothing, since no other branch exists.
            If p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse p_oCmd Is Nothing Then

                'si renseigné dans Webtool/Utilisateurs/Localisation modifier les valeurs de l'attribut i  avec les valeurs de WMFIELD.IDLABEL 
                'puis retoucher le fichier de langue
                p_strXml.Append("<item i=""" & "6000" & """/>")
                ' Together with the line above, twelve item ids from 6000 to 6011 are written in
                ' the same order as the twelve columns of the select list below.
                p_strXml.Append("<item i=""" & "6001" & """/>")
                p_strXml.Append("<item i=""" & "6002" & """/>")
                p_strXml.Append("<item i=""" & "6003" & """/>")
                p_strXml.Append("<item i=""" & "6004" & """/>")
                p_strXml.Append("<item i=""" & "6005" & """/>")
                p_strXml.Append("<item i=""" & "6006" & """/>")
                p_strXml.Append("<item i=""" & "6007" & """/>")
                p_strXml.Append("<item i=""" & "6008" & """/>")
                p_strXml.Append("<item i=""" & "6009" & """/>")
                p_strXml.Append("<item i=""" & "6010" & """/>")
                p_strXml.Append("<item i=""" & "6011" & """/>")

                ' The keys must equal the column names the recordset returns. ImplLstStmt looks up
                ' labels by field name, so the aliases below and these keys change together.
                ' FROMDATE, TODATE and SETTLECCY carry no alias and come back under their plain
                ' column names.
                p_objField.Add("REPORTID_STATEMENTID", "6000")
                p_objField.Add("FROMDATE", "6001")
                p_objField.Add("TODATE", "6002")
                p_objField.Add("SENDERID", "6003")
                p_objField.Add("RECEIVERID", "6004")
                p_objField.Add("CASHACCTID_CASHACCTCCY", "6005")
                p_objField.Add("DEBITACCTID_CASHACCTID", "6006")
                p_objField.Add("SETTLECCY", "6007")
                p_objField.Add("SCBT_COMPVALAMT", "6008")
                p_objField.Add("TXTS_COMPVALAMT", "6009")
                p_objField.Add("CTND_COMPVALAMT", "6010")
                p_objField.Add("COMPCCYTP", "6011")

                ' The {fn concat} and {fn rtrim} ODBC escapes build display text in the query.
                ' Examples: REPORTID and STATEMENTID joined with " / "; the account followed by a
                ' space and its currency. Sender and receiver fall back to their names, and the
                ' debit account to the cash account, when empty or NULL. Each total is an amount
                ' cast to text, trimmed and followed by its currency, for example "<amount> EUR".
                ' COMPCCYTP takes HT's currency type if present, else the COMPTPCD code of TXS,
                ' else that of TTC.
                p_strField.Append("{fn concat({fn concat(WMCAMT086FILE.REPORTID, N' / ')},WMCAMT086FEESSTMT.STATEMENTID)} AS REPORTID_STATEMENTID," & _
                    "WMCAMT086FEESSTMT.FROMDATE," & _
                    "WMCAMT086FEESSTMT.TODATE," & _
                    "CASE WHEN WMCAMT086FEESSTMT.SENDERID = N'' OR WMCAMT086FEESSTMT.SENDERID IS NULL THEN WMCAMT086FEESSTMT.SENDERNM ELSE WMCAMT086FEESSTMT.SENDERID END AS SENDERID," & _
                    "CASE WHEN WMCAMT086FEESSTMT.RECEIVERID = N'' OR WMCAMT086FEESSTMT.RECEIVERID IS NULL THEN WMCAMT086FEESSTMT.RECEIVERNM ELSE WMCAMT086FEESSTMT.RECEIVERID END AS RECEIVERID," & _
                    "{fn concat({fn concat(WMCAMT086FEESSTMT.CASHACCTID,N' ')},WMCAMT086FEESSTMT.CASHACCTCCY)} AS CASHACCTID_CASHACCTCCY," & _
                    "CASE WHEN WMCAMT086FEESSTMT.DEBITACCTID = N'' OR WMCAMT086FEESSTMT.DEBITACCTID IS NULL THEN WMCAMT086FEESSTMT.CASHACCTID ELSE WMCAMT086FEESSTMT.DEBITACCTID END AS DEBITACCTID_CASHACCTID," & _
                    "WMCAMT086FEESSTMT.SETTLECCY," & _
                    "{fn concat({fn concat({fn rtrim(CAST(HT.COMPVALAMT AS NCHAR(20)))}, N' ')},HT.COMPVALCCY)}  AS SCBT_COMPVALAMT," & _
                    "{fn concat({fn concat({fn rtrim(CAST(TXS.COMPVALAMT AS NCHAR(20)))}, N' ')},TXS.COMPVALCCY)}  AS TXTS_COMPVALAMT," & _
                    "{fn concat({fn concat({fn rtrim(CAST(TTC.COMPVALAMT AS NCHAR(20)))}, N' ')},TTC.COMPVALCCY)}  AS CTND_COMPVALAMT," & _
                    "CASE WHEN HT.COMPCCYTP IS NOT NULL THEN HT.COMPCCYTP WHEN TXS.COMPTPCD IS NOT NULL THEN TXS.COMPTPCD ELSE TTC.COMPTPCD END AS COMPCCYTP")

            End If

        ElseIf String.Compare(p_strDataType, "CAMT086SRVC") = 0 Then

            ' The service list uses the same rule: built-in columns only for model "0", no model,
            ' or no command.
            If p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse p_oCmd Is Nothing Then

                'si renseigné dans Webtool/Utilisateurs/Localisation modifier les valeurs de l'attribut i  avec les valeurs de WMFIELD.IDLABEL 
                'puis retoucher le fichier de langue
                p_strXml.Append("<item i=""" & "6020" & """/>")
                p_strXml.Append("<item i=""" & "6021" & """/>")
                p_strXml.Append("<item i=""" & "6022" & """/>")
                p_strXml.Append("<item i=""" & "6023" & """/>")
                p_strXml.Append("<item i=""" & "6024" & """/>")
                p_strXml.Append("<item i=""" & "6025" & """/>")
                p_strXml.Append("<item i=""" & "6026" & """/>")
                p_strXml.Append("<item i=""" & "6027" & """/>")
                p_strXml.Append("<item i=""" & "6028" & """/>")
                p_strXml.Append("<item i=""" & "6029" & """/>")
                p_strXml.Append("<item i=""" & "6030" & """/>")

                ' Eleven keys paired with ids 6020 to 6030. They must match the column names and
                ' aliases in the service select list below.
                p_objField.Add("BKSVRCID", "6020")
                p_objField.Add("BKSVRCDESC", "6021")
                p_objField.Add("CMONSVRCIDISSR_CMONSVRCID", "6022")
                p_objField.Add("SVRCVOL", "6023")
                p_objField.Add("PRICAMT_PRICCCY", "6024")
                p_objField.Add("SVRCPRICMTD", "6025")
                p_objField.Add("PMTMTD", "6026")
                p_objField.Add("ORGCHGPRICAMT_ORGCHGPRICCCY", "6027")
                p_objField.Add("ORGCHGSTTLAMT_ORGCHGSTTLCCY", "6028")
                p_objField.Add("TAXDESIGNCD", "6029")
                p_objField.Add("TAXDESIGNRGN", "6030")

                ' The common code and issuer are joined with " / ". The unit price, original
                ' charge and settlement amounts are each cast to text and followed by their
                ' currency, the same way as the statement totals.
                p_strField.Append("WMCAMT086LSTSRVCFACT.BKSVRCID, WMCAMT086LSTSRVCFACT.BKSVRCDESC, " & _
                    "{fn concat({fn concat(WMCAMT086LSTSRVCFACT.CMONSVRCID,N' / ')},WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR)} AS CMONSVRCIDISSR_CMONSVRCID,WMCAMT086LSTSRVCFACT.SVRCVOL," & _
                    "{fn concat({fn concat({fn rtrim(CAST(WMCAMT086LSTSRVCFACT.SVRCUNITPRICAMT AS NCHAR(20)))}, N' ')},WMCAMT086LSTSRVCFACT.SVRCUNITPRICCCY)} AS PRICAMT_PRICCCY," & _
                    "WMCAMT086LSTSRVCFACT.SVRCPRICMTD,WMCAMT086LSTSRVCFACT.PMTMTD," & _
                    "{fn concat({fn concat({fn rtrim(CAST(WMCAMT086LSTSRVCFACT.ORGCHGPRICAMT AS NCHAR(20)))}, N' ')},WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY)} AS ORGCHGPRICAMT_ORGCHGPRICCCY," & _
                    "{fn concat({fn concat({fn rtrim(CAST(WMCAMT086LSTSRVCFACT.ORGCHGSTTLAMT AS NCHAR(20)))}, N' ')},WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY)} AS ORGCHGSTTLAMT_ORGCHGSTTLCCY," & _
                    "WMCAMT086LSTSRVCFACT.TAXDESIGNCD,WMCAMT086LSTSRVCFACT.TAXDESIGNRGN")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns a lst element whose i attribute is MTDB or MTDD, with one row per tax detail joined
    ''' to its method row for the given service. Any other method type, compared case-insensitively,
    ''' gives an empty string. It uses the caller's command, as ImplLstSrvcFact calls it once per
    ''' listed service.
    ''' </summary>
    Private Function m_GetDetailsMethod(ByVal p_strIdSrvc As String, ByVal p_strTypeMethod As String, ByRef p_oCmd As ADODB.Command) As String

        Dim m_vSQL As New StringBuilder("", 1024)
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vReturn As New StringBuilder("", 4096)
        m_GetDetailsMethod = ""

        Try

            ' The header amounts and the detail columns come from an inner join. A method row with
            ' no TaxId details returns nothing.
            If String.Compare(p_strTypeMethod, "MTDB", True) = 0 Then
                m_vSQL.Append("SELECT WMCAMT086CALMETHODB.SVRCCHGHSTAMT, WMCAMT086CALMETHODB.SVRCCHGHSTCCY,")
                m_vSQL.Append("WMCAMT086CALMETHODB.SVRCTAXHSTAMT, WMCAMT086CALMETHODB.SVRCTAXHSTCCY,")
                m_vSQL.Append("WMCAMT086CALMETHODB.SVRCTAXPRICAMT, WMCAMT086CALMETHODB.SVRCTAXPRICCCY,")
                m_vSQL.Append("WMCAMT086CALMETHODBDETAILS.TAXID,WMCAMT086CALMETHODBDETAILS.TAXDESC,")
                m_vSQL.Append("WMCAMT086CALMETHODBDETAILS.TAXRATE,WMCAMT086CALMETHODBDETAILS.TAXHSTAMT,WMCAMT086CALMETHODBDETAILS.TAXHSTCCY,WMCAMT086CALMETHODBDETAILS.TAXPRICAMT,WMCAMT086CALMETHODBDETAILS.TAXPRICCCY FROM WMCAMT086CALMETHODB, WMCAMT086CALMETHODBDETAILS WHERE ")
                m_vSQL.Append(" WMCAMT086CALMETHODB.IDMETHODB =  WMCAMT086CALMETHODBDETAILS.IDMETHODB ")
                m_vSQL.Append(" AND WMCAMT086CALMETHODB.IDSRVC = ")
                ' The service id is written into the SQL text as a bare numeric literal. It comes
                ' from the IDSRVC field of ImplLstSrvcFact's row.
                m_vSQL.Append(p_strIdSrvc)

                p_oCmd.CommandText = m_vSQL.ToString

                m_oRdset = p_oCmd.Execute

                If Not m_oRdset.EOF Then

                    m_vReturn.Append("<lst i=""MTDB"">")

                    While Not m_oRdset.EOF

                        m_vReturn.Append("<row>")

                        ' Every column is emitted under its own database name. There is no label
                        ' mapping here, unlike the list columns.
                        For m_intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                            m_vReturn.Append("<col i=""")
                            m_vReturn.Append(m_oRdset.Fields(m_intCpt).Name)

                            m_vReturn.Append("""><![CDATA[")

                            m_vReturn.Append(DbElmntBinding(m_oRdset, m_intCpt))

                            m_vReturn.Append("]]></col>")

                        Next

                        m_vReturn.Append("</row>")

                        m_oRdset.MoveNext()

                    End While

                    m_vReturn.Append("</lst>")

                End If

                m_oRdset.Close()
                m_oRdset = Nothing
            End If

            ' A second independent test. The two strings differ, so at most one branch runs, and
            ' the builder is never used twice.
            If String.Compare(p_strTypeMethod, "MTDD", True) = 0 Then
                m_vSQL.Append("SELECT WMCAMT086CALMETHODD.SVRCTAXPRICAMT, WMCAMT086CALMETHODD.SVRCTAXPRICCCY,")
                m_vSQL.Append("WMCAMT086CALMETHODDDETAILS.TAXID,WMCAMT086CALMETHODDDETAILS.TAXDESC,")
                m_vSQL.Append("WMCAMT086CALMETHODDDETAILS.TAXRATE,WMCAMT086CALMETHODDDETAILS.TAXPRICAMT,WMCAMT086CALMETHODDDETAILS.TAXPRICCCY FROM WMCAMT086CALMETHODD, WMCAMT086CALMETHODDDETAILS WHERE ")
                m_vSQL.Append(" WMCAMT086CALMETHODD.IDMETHODD =  WMCAMT086CALMETHODDDETAILS.IDMETHODD ")
                m_vSQL.Append(" AND WMCAMT086CALMETHODD.IDSRVC = ")
                m_vSQL.Append(p_strIdSrvc)

                p_oCmd.CommandText = m_vSQL.ToString

                m_oRdset = p_oCmd.Execute

                If Not m_oRdset.EOF Then

                    m_vReturn.Append("<lst i=""MTDD"">")

                    While Not m_oRdset.EOF

                        m_vReturn.Append("<row>")

                        For m_intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                            m_vReturn.Append("<col i=""")
                            m_vReturn.Append(m_oRdset.Fields(m_intCpt).Name)

                            m_vReturn.Append("""><![CDATA[")

                            m_vReturn.Append(DbElmntBinding(m_oRdset, m_intCpt))

                            m_vReturn.Append("]]></col>")

                        Next

                        m_vReturn.Append("</row>")

                        m_oRdset.MoveNext()

                    End While

                    m_vReturn.Append("</lst>")

                End If

                m_oRdset.Close()
                m_oRdset = Nothing
            End If

            ' An empty string is returned when neither branch matched or the matching query found
            ' no rows.
            m_GetDetailsMethod = m_vReturn.ToString

            Exit Function

        Catch e As Exception
            ' On failure the recordset and the caller's command are passed to FreeDbContext. The
            ' error is raised with code 30005.
            FreeDbContext(m_oRdset, p_oCmd, Nothing)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30005]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                RaiseComException("[30005]" + e.Message)
            End If
        Finally
            m_vSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns lstfield, pagination and a lstsrvc block of services the user may see. Each row also
    ''' holds the service's tax-method details. TAXCALCMTD is selected only to choose which detail
    ''' table m_GetDetailsMethod reads, and is never emitted as a col.
    ''' </summary>
    Public Function ImplLstSrvcFact(ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        Dim m_vReturn As New StringBuilder("", 4096)
        Dim MapField As New Hashtable(12)
        Dim m_strLstField As New StringBuilder("", 256)
        Dim m_strQuery As New StringBuilder("", 1024)
        Dim m_strSqlQuery As New StringBuilder("", 1024)

        Dim m_oCn As ADODB.Connection = New ADODB.Connection
        Dim m_oCmd As ADODB.Command = New ADODB.Command
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vSQL As New StringBuilder("", 512)

        ImplLstSrvcFact = ""

        Try

            'Initialisation des objets et récupération 
            'de la connexion à la base
            InitCommand(m_oCmd)

            m_oCn.CursorLocation = CursorLocationEnum.adUseClient
            m_oCn.Open(Dsn_Fi)

            InitConnection(m_oCn)

            'Association objet command et connexion
            m_oCmd.ActiveConnection = m_oCn

            'Construction de la Query COUNT
            '**********************************************************************
            m_strQuery.Append(" select count(*) AS NUMELMNT from WMCAMT086FILE,WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            ' Quotes in User_Name are doubled as in ImplLstStmt. The rights conditions match each
            ' file's four keys against WMRIGHTENTITY rows in mode 0 for that user.
            m_strQuery.Append(Replace(User_Name, "'", "''"))
            m_strQuery.Append("' ) T WHERE ")

            m_strQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            ' A service reaches its file, and so the rights check, through its statement: IDSTMT
            ' links service to statement, and IDFILE links statement to file.
            m_strQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")

            m_strQuery.Append(p_strSqlWhere)

            '**********************************************************************

            'Construction de la Query SELECT
            '**********************************************************************

            'Construction de la liste des champs 


            'On ajoute les champs en début de requete select
            m_vReturn.Append("<lstfield>")

            ' Fills MapField, the item ids and the select list for CAMT086SRVC. The query needs
            ' the select list, and the row loop needs MapField.
            m_GetField(MapField, "CAMT086SRVC", "0", m_vReturn, m_strLstField, m_oCmd)

            m_vReturn.Append("</lstfield>")

            'Construction de la  requete SELECT

            m_strSqlQuery.Append(" select WMCAMT086LSTSRVCFACT.IDSRVC,WMCAMT086FEESSTMT.TAXCALCMTD,")

            'On ajoute les champs spécifiques aux notifications
            m_strSqlQuery.Append(m_strLstField.ToString)

            ' The FROM and WHERE repeat the count query exactly, so the pagination totals describe
            ' the same rows as the page.
            m_strSqlQuery.Append("  from WMCAMT086FILE,WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T WHERE ")
            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")

            m_strSqlQuery.Append(p_strSqlWhere)

            ' Services are listed newest id first, independent of file date.
            m_strSqlQuery.Append(" ORDER BY  WMCAMT086LSTSRVCFACT.IDSRVC DESC ")

            '**********************************************************************

            m_vReturn.Append(GetPagination(p_strCurrentPage, p_strPageSize, m_strQuery.ToString, m_oCmd))


            ' Unlike ImplLstStmt, pagination is always added here, whatever the page size.
            ' LimitSql then limits the query to the requested page.
            m_oCmd.CommandText = LimitSql(m_strSqlQuery.ToString, p_strPageSize, p_strCurrentPage, Dsn_FiType)

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            ' If the page is empty, no lstsrvc element is written. lstfield and pagination are
            ' still returned.
            If Not m_oRdset.EOF Then

                m_vReturn.Append("<lstsrvc>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        ' SQLROWNUM, IDSRVC and TAXCALCMTD are left out of the cols. IDSRVC and
                        ' TAXCALCMTD are used only for the nested detail call.
                        If String.Compare(m_oRdset.Fields(intCpt).Name, "SQLROWNUM") <> 0 AndAlso
                    String.Compare(m_oRdset.Fields(intCpt).Name, "IDSRVC") <> 0 AndAlso
                    String.Compare(m_oRdset.Fields(intCpt).Name, "TAXCALCMTD") <> 0 Then

                            m_vReturn.Append("<col i=""")
                            m_vReturn.Append(MapField(m_oRdset.Fields(intCpt).Name))
                            m_vReturn.Append("""><![CDATA[")

                            m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                            m_vReturn.Append("]]></col>")

                        End If

                    Next

                    ' The statement's TAXCALCMTD value selects the detail table. Details appear
                    ' only when that value is "MTDB" or "MTDD" and names the table that holds this
                    ' service's tax rows. One extra query runs per listed service.
                    m_vReturn.Append(m_GetDetailsMethod(m_oRdset.Fields("IDSRVC").Value.ToString(), m_oRdset.Fields("TAXCALCMTD").Value.ToString, m_oCmd))

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</lstsrvc>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing
            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            ImplLstSrvcFact = m_vReturn.ToString()


        Catch e As Exception
            ' Any failure, including one inside m_GetDetailsMethod or GetPagination, ends here.
            ' The error is raised with code 30006.
            FreeDbContext(m_oRdset, m_oCmd, m_oCn)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30006]" + e.Message + "<!--" + e.StackTrace + "-->")
            Else
                RaiseComException("[30006]" + e.Message)
            End If
        Finally
            m_strQuery = Nothing
            m_strSqlQuery = Nothing
            MapField = Nothing
            m_strLstField = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Finds the namespace prefix of the root Document element by scanning the raw file text. It
    ''' returns, for example, "ns2:", or an empty string when the element has no prefix or is not
    ''' found.
    ''' </summary>
    Private Function m_GetNameSpace(ByVal p_strFilePath As String) As String

        m_GetNameSpace = ""

        Dim m_StreamReader As StreamReader = New StreamReader(p_strFilePath)
        Dim m_intIndex As Integer = 0
        Dim m_strLine As String
        Dim m_intPos As Integer = 0

        ' The StreamReader is created before the Try. A missing or unreadable file therefore
        ' throws from the constructor without the 30008 code.
        Try

            ' At most five lines are read. A line without "Document " increments the counter, and
            ' a matching line sets it to 5 to stop. Reaching end of file first makes ReadLine
            ' return Nothing; the IndexOf call then throws and the error is reported as 30008.
            While m_intIndex < 5

                m_strLine = m_StreamReader.ReadLine()

                ' The test needs "Document " at a position greater than 0, which holds whenever
                ' the element starts with "<". "Document" followed directly by ">" does not match,
                ' so the prefix stays empty.
                If m_strLine.IndexOf("Document ") > 0 Then

                    m_intIndex = 5
                    ' An unprefixed root such as <Document xmlns="…"> matches the test above but
                    ' has no ":Document ". The prefix then stays empty.
                    m_intPos = m_strLine.IndexOf(":Document ")

                    If m_intPos > 0 Then
                        ' Takes the text from just after the last "<" before the colon up to and
                        ' including the colon. For the line <ns2:Document …>, the colon is at 4
                        ' and "<" at 0, so Substring(1, 4) gives "ns2:".
                        m_GetNameSpace = m_strLine.Substring(m_strLine.LastIndexOf("<", m_intPos) + 1, m_intPos - m_strLine.LastIndexOf("<", m_intPos))

                    End If

                Else
                    m_intIndex = m_intIndex + 1
                End If

            End While

            Exit Function

        Catch e As Exception

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30008]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30008]" & e.Message)
            End If
        Finally

            ' The reader is closed in Finally, so the file is released whether or not a prefix was
            ' found.
            If Not m_StreamReader Is Nothing Then
                m_StreamReader.Close()
                m_StreamReader.Dispose()
                m_StreamReader = Nothing
            End If

        End Try

    End Function


    ' The services of the statements the user holds a right on, as the fee-type reports read them.
    Private Const m_RIGHTSRVC As String = " AND WMCAMT086LSTSRVCFACT.IDSTMT IN (SELECT WMCAMT086FEESSTMT.IDSTMT FROM WMCAMT086FEESSTMT, WMCAMT086FILE, WMRIGHTENTITY, WMRIGHTUSER WHERE WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE AND WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE AND WMRIGHTENTITY.CONTRACTMODE = 0 AND WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND WMRIGHTUSER.VUNAME = ?) "

    ''' <summary>
    ''' Counts the services with the given common code, issuer and pricing method (SVRCPRICMTD). The
    ''' result is returned as &lt;col i="method"&gt;count&lt;/col&gt;. With both optional arguments
    ''' given, the count is narrowed to one sender and one bank service id. m_RIGHTSRVC always
    ''' limits the count to statements the user holds a right on.
    ''' </summary>
    Public Function m_GetModeCalc(ByVal p_strCmonsvrcid As String, ByVal p_strCmonsvrcidissr As String, ByVal p_strMethod As String, ByRef p_oCmd As ADODB.Command, ByVal p_strWhere As String, Optional ByVal p_strSenderid As String = Nothing,
                                  Optional ByVal p_strBksvrcid As String = Nothing) As String

        Dim m_vSQL As New StringBuilder("", 1024)
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vReturn As New StringBuilder("", 4096)
        m_GetModeCalc = ""

        Try

            ' Both optional values present is the ImplTypeFeesCpte case. The statement table is
            ' joined so SENDERID can be compared. A NULL SENDERID from the caller's row arrives as
            ' "" and is compared as an empty literal.
            If p_strSenderid IsNot Nothing AndAlso p_strBksvrcid IsNot Nothing Then

                m_vSQL.Append("SELECT COUNT(*) AS CNT FROM WMCAMT086LSTSRVCFACT, WMCAMT086FEESSTMT WHERE ")
                m_vSQL.Append(" WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT AND WMCAMT086LSTSRVCFACT.CMONSVRCID = '")
                m_vSQL.Append(p_strCmonsvrcid.Replace("'", "''"))
                m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ='")
                m_vSQL.Append(p_strCmonsvrcidissr.Replace("'", "''"))
                m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.SVRCPRICMTD = '")
                m_vSQL.Append(Replace(p_strMethod, "'", "''"))
                m_vSQL.Append("' AND WMCAMT086FEESSTMT.SENDERID ='")
                m_vSQL.Append(p_strSenderid.Replace("'", "''"))
                m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.BKSVRCID = '")
                m_vSQL.Append(p_strBksvrcid.Replace("'", "''"))
                m_vSQL.Append("'")
                m_vSQL.Append(p_strWhere)

            Else

                ' Without a caller filter only the service table is needed. The rights subquery
                ' appended below still restricts the result to the user's statements.
                If String.IsNullOrEmpty(p_strWhere) Then

                    m_vSQL.Append("SELECT COUNT(*) AS CNT FROM WMCAMT086LSTSRVCFACT WHERE ")
                    m_vSQL.Append(" WMCAMT086LSTSRVCFACT.CMONSVRCID = '")
                    m_vSQL.Append(p_strCmonsvrcid.Replace("'", "''"))
                    m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ='")
                    m_vSQL.Append(p_strCmonsvrcidissr.Replace("'", "''"))
                    m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.SVRCPRICMTD = '")
                    m_vSQL.Append(Replace(p_strMethod, "'", "''"))
                    m_vSQL.Append("'")

                Else

                    ' With a caller filter, the statement table is joined so that p_strWhere can
                    ' name WMCAMT086FEESSTMT columns. The filter must start with AND.
                    m_vSQL.Append("SELECT COUNT(*) AS CNT FROM WMCAMT086LSTSRVCFACT, WMCAMT086FEESSTMT WHERE ")
                    m_vSQL.Append(" WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT AND WMCAMT086LSTSRVCFACT.CMONSVRCID = '")
                    m_vSQL.Append(p_strCmonsvrcid.Replace("'", "''"))
                    m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ='")
                    m_vSQL.Append(p_strCmonsvrcidissr.Replace("'", "''"))
                    m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.SVRCPRICMTD = '")
                    m_vSQL.Append(Replace(p_strMethod, "'", "''"))
                    m_vSQL.Append("'")
                    m_vSQL.Append(p_strWhere)

                End If

            End If

            ' m_RIGHTSRVC is appended last. It begins with AND and holds the only ? marker in the
            ' text.
            m_vSQL.Append(m_RIGHTSRVC)

            p_oCmd.CommandText = m_vSQL.ToString

            ' The parameter array binds User_Name to that single ? marker. The user name never
            ' goes into the SQL text here.
            m_oRdset = p_oCmd.Execute(, New Object() {User_Name})

            ' COUNT(*) always returns one row, so the col element is always present, with 0 when
            ' nothing matches.
            If Not m_oRdset.EOF Then

                m_vReturn.Append("<col i=""")
                m_vReturn.Append(p_strMethod)
                m_vReturn.Append(""">")

                m_vReturn.Append(m_oRdset.Fields("CNT").Value)

                m_vReturn.Append("</col>")
            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            m_GetModeCalc = m_vReturn.ToString

            Exit Function

        Catch e As Exception
            ' Only the recordset is passed to FreeDbContext, since the command belongs to the
            ' caller. The error is raised with code 30011.
            FreeDbContext(m_oRdset, Nothing, Nothing)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30011]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30011]" & e.Message)
            End If
        Finally
            m_vSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same construction as m_GetModeCalc, but the method is matched against the payment method
    ''' column PMTMTD instead of SVRCPRICMTD. Errors carry code 30012.
    ''' </summary>
    Public Function m_GetModePay(ByVal p_strCmonsvrcid As String, ByVal p_strCmonsvrcidissr As String, ByVal p_strMethod As String, ByRef p_oCmd As ADODB.Command, ByVal p_strWhere As String, Optional ByVal p_strSenderid As String = Nothing,
                                  Optional ByVal p_strBksvrcid As String = Nothing) As String

        Dim m_vSQL As New StringBuilder("", 1024)
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vReturn As New StringBuilder("", 4096)
        m_GetModePay = ""

        Try

            ' The narrowed form joins the statement table for SENDERID and BKSVRCID, as in
            ' m_GetModeCalc.
            If p_strSenderid IsNot Nothing AndAlso p_strBksvrcid IsNot Nothing Then

                m_vSQL.Append("SELECT COUNT(*) AS CNT FROM WMCAMT086LSTSRVCFACT, WMCAMT086FEESSTMT WHERE ")
                m_vSQL.Append(" WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT AND WMCAMT086LSTSRVCFACT.CMONSVRCID = '")
                m_vSQL.Append(p_strCmonsvrcid.Replace("'", "''"))
                m_vSQL.Append("' AND  WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ='")
                m_vSQL.Append(p_strCmonsvrcidissr.Replace("'", "''"))
                m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.PMTMTD = '")
                m_vSQL.Append(Replace(p_strMethod, "'", "''"))
                m_vSQL.Append("' AND WMCAMT086FEESSTMT.SENDERID ='")
                m_vSQL.Append(p_strSenderid.Replace("'", "''"))
                m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.BKSVRCID = '")
                m_vSQL.Append(p_strBksvrcid.Replace("'", "''"))
                m_vSQL.Append("'")
                m_vSQL.Append(p_strWhere)
            Else

                If String.IsNullOrEmpty(p_strWhere) Then

                    m_vSQL.Append("SELECT COUNT(*) AS CNT FROM WMCAMT086LSTSRVCFACT WHERE ")
                    m_vSQL.Append(" WMCAMT086LSTSRVCFACT.CMONSVRCID = '")
                    m_vSQL.Append(p_strCmonsvrcid.Replace("'", "''"))
                    m_vSQL.Append("' AND  WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ='")
                    m_vSQL.Append(p_strCmonsvrcidissr.Replace("'", "''"))
                    m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.PMTMTD = '")
                    m_vSQL.Append(Replace(p_strMethod, "'", "''"))
                    m_vSQL.Append("'")

                Else

                    m_vSQL.Append("SELECT COUNT(*) AS CNT FROM WMCAMT086LSTSRVCFACT, WMCAMT086FEESSTMT WHERE ")
                    m_vSQL.Append(" WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT AND WMCAMT086LSTSRVCFACT.CMONSVRCID = '")
                    m_vSQL.Append(p_strCmonsvrcid.Replace("'", "''"))
                    m_vSQL.Append("' AND  WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ='")
                    m_vSQL.Append(p_strCmonsvrcidissr.Replace("'", "''"))
                    m_vSQL.Append("' AND WMCAMT086LSTSRVCFACT.PMTMTD = '")
                    m_vSQL.Append(Replace(p_strMethod, "'", "''"))
                    m_vSQL.Append("'")
                    m_vSQL.Append(p_strWhere)

                End If

            End If

            ' The rights condition and its single User_Name parameter are added exactly as in
            ' m_GetModeCalc.
            m_vSQL.Append(m_RIGHTSRVC)

            p_oCmd.CommandText = m_vSQL.ToString

            m_oRdset = p_oCmd.Execute(, New Object() {User_Name})

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<col i=""")
                m_vReturn.Append(p_strMethod)
                m_vReturn.Append(""">")

                m_vReturn.Append(m_oRdset.Fields("CNT").Value)

                m_vReturn.Append("</col>")
            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            m_GetModePay = m_vReturn.ToString

            Exit Function

        Catch e As Exception
            ' Code 30012 is also used by m_GetCompte, so the code alone does not tell the two
            ' apart.
            FreeDbContext(m_oRdset, Nothing, Nothing)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30012]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30012]" & e.Message)
            End If
        Finally
            m_vSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counts the distinct cash accounts whose statements contain a service with this common code
    ''' and issuer, within the caller's filter and the user's rights. It always returns &lt;col
    ''' i="COMPTE"&gt;n&lt;/col&gt;, with n = 0 when nothing matches.
    ''' </summary>
    Public Function m_GetCompte(ByVal p_strCmonsvrcid As String, ByVal p_strCmonsvrcidissr As String, ByRef p_oCmd As ADODB.Command, ByVal p_strWhere As String) As String

        Dim m_vSQL As New StringBuilder("", 1024)
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vReturn As New StringBuilder("", 4096)
        Dim intCompte As Integer = 0
        m_GetCompte = ""

        Try

            ' The inner query groups by CASHACCTID, and the outer COUNT counts the groups. Three
            ' matching services on accounts A, A and B give two groups, so the count is 2.
            m_vSQL.Append("SELECT COUNT(*) AS CNT FROM (SELECT WMCAMT086FEESSTMT.CASHACCTID FROM WMCAMT086FEESSTMT, WMCAMT086LSTSRVCFACT WHERE ")
            m_vSQL.Append(" WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT AND WMCAMT086LSTSRVCFACT.CMONSVRCID = '")
            m_vSQL.Append(p_strCmonsvrcid.Replace("'", "''"))
            m_vSQL.Append("' AND  WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ='")
            m_vSQL.Append(p_strCmonsvrcidissr.Replace("'", "''"))
            m_vSQL.Append("' ")
            m_vSQL.Append(p_strWhere)
            m_vSQL.Append(m_RIGHTSRVC)
            ' The filter and the rights condition sit inside the subquery before its GROUP BY.
            ' p_strWhere must start with AND, and the rights text ends with a space so GROUP BY
            ' follows cleanly.
            m_vSQL.Append("GROUP BY WMCAMT086FEESSTMT.CASHACCTID) T")


            p_oCmd.CommandText = m_vSQL.ToString

            ' User_Name is bound to the ? marker inside m_RIGHTSRVC.
            m_oRdset = p_oCmd.Execute(, New Object() {User_Name})

            If Not m_oRdset.EOF Then
                While Not m_oRdset.EOF
                    intCompte += CInt(m_oRdset.Fields("CNT").Value)
                    m_oRdset.MoveNext()
                End While
            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            ' The col is written even when the query returns nothing, so callers always receive a
            ' COMPTE value.
            m_vReturn.Append("<col i=""COMPTE"">")

            m_vReturn.Append(intCompte)

            m_vReturn.Append("</col>")

            m_GetCompte = m_vReturn.ToString

            Exit Function

        Catch e As Exception
            ' The recordset is passed to FreeDbContext; the command belongs to ImplTypeFees. The
            ' error is raised with code 30012.
            FreeDbContext(m_oRdset, Nothing, Nothing)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30012]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30012]" & e.Message)
            End If
        Finally
            m_vSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the fee-type report in four queries on one connection. First, totals per common
    ''' service code and issuer, each row with FCHG and UPRC pricing counts, PVCH and WVED payment
    ''' counts, and the account count. Second, the entity's reference currency. Third, totals per
    ''' currency with empty currencies replaced by the reference. Fourth, one grand total per amount
    ''' converted to the reference currency.
    ''' </summary>
    Public Function ImplTypeFees(ByVal p_strSqlWhere As String) As String

        Dim m_vReturn As New StringBuilder("", 4096)
        Dim m_strSqlQuery As New StringBuilder("", 1024)
        Dim m_strDeviseRef As String = ""

        Dim m_oCn As ADODB.Connection = New ADODB.Connection
        Dim m_oCmd As ADODB.Command = New ADODB.Command
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vSQL As New StringBuilder("", 512)

        ImplTypeFees = ""

        Try

            'Initialisation des objets et récupération 
            'de la connexion à la base
            InitCommand(m_oCmd)

            m_oCn.CursorLocation = CursorLocationEnum.adUseClient
            m_oCn.Open(Dsn_Fi)

            InitConnection(m_oCn)

            'Association objet command et connexion
            m_oCmd.ActiveConnection = m_oCn

            '**********************************************************************

            'Construction de la  requete SELECT

            m_strSqlQuery.Append("SELECT WMCAMT086LSTSRVCFACT.CMONSVRCID,WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR,")
            ' Volumes and amounts are summed per group. SUM ignores NULLs, so services without a
            ' method row add nothing to the tax totals.
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.SVRCVOL) As TOT_SVRCVOL,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGPRICAMT) AS TOT_ORGCHGPRICAMT,WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGSTTLAMT) As TOT_ORGCHGSTTLAMT,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086CALMETHODB.SVRCTAXHSTAMT) AS TOT_SVRCTAXHSTAMT,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,")
            ' The tax pricing amount is taken from the MtdB row unless that is NULL or 0, in which
            ' case the MtdD row's amount is used. The import writes at most one of the two per
            ' service. The currency follows the same choice.
            m_strSqlQuery.Append("sum(CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICAMT IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICAMT = 0 THEN WMCAMT086CALMETHODD.SVRCTAXPRICAMT ELSE WMCAMT086CALMETHODB.SVRCTAXPRICAMT END) AS TOT_SVRCTAXPRICAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END AS SVRCTAXPRICCCY")

            m_strSqlQuery.Append(" FROM WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT")
            ' Outer joins keep services that have no tax-method row. Their tax columns are NULL in
            ' the sums and groupings.
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODB ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODB.IDSRVC")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODD ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODD.IDSRVC")
            m_strSqlQuery.Append(" WHERE ")

            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")

            m_strSqlQuery.Append(p_strSqlWhere)

            ' The GROUP BY repeats the CASE expression of the selected currency, because the
            ' database groups on the expression and not on its alias.
            m_strSqlQuery.Append(" GROUP BY WMCAMT086LSTSRVCFACT.CMONSVRCID,WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR,WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END")
            m_strSqlQuery.Append(" ORDER BY WMCAMT086LSTSRVCFACT.CMONSVRCID ASC, WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR ASC")

            '**********************************************************************

            m_vReturn.Append("<pagination><pagesize>20</pagesize><numelmt>0</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination>")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<lsttypefees>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        m_vReturn.Append("<col i=""")
                        m_vReturn.Append(m_oRdset.Fields(intCpt).Name)

                        m_vReturn.Append("""><![CDATA[")

                        m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                        m_vReturn.Append("]]></col>")

                    Next

                    ' The five count queries run only when both the common code and the issuer are
                    ' non-NULL and non-empty. Other rows carry only their totals.
                    If m_oRdset.Fields("CMONSVRCID").Value IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(m_oRdset.Fields("CMONSVRCID").Value.ToString) AndAlso
                        m_oRdset.Fields("CMONSVRCIDISSR").Value IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString) Then
                        ' Five extra queries run per row on the same command while this
                        ' client-side recordset is still being read. The caller's filter is passed
                        ' unchanged and inserted into each count.
                        m_vReturn.Append(m_GetModeCalc(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "FCHG", m_oCmd, p_strSqlWhere.ToString()))

                        m_vReturn.Append(m_GetModeCalc(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "UPRC", m_oCmd, p_strSqlWhere.ToString()))

                        m_vReturn.Append(m_GetModePay(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "PVCH", m_oCmd, p_strSqlWhere.ToString()))

                        m_vReturn.Append(m_GetModePay(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "WVED", m_oCmd, p_strSqlWhere.ToString()))

                        m_vReturn.Append(m_GetCompte(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, m_oCmd, p_strSqlWhere.ToString()))

                    End If


                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</lsttypefees>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            ' Reads the entity's reference currency. Its value is pasted as a literal into the
            ' next two queries.
            m_strSqlQuery.Append("SELECT DEVISE FROM DEVISE_REF_WEB WHERE VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)
            m_oRdset = m_oCmd.Execute

            ' When the entity has no row, the devref element is written empty and m_strDeviseRef
            ' keeps its initial value.
            m_vReturn.Append("<devref>")

            If Not m_oRdset.EOF Then
                m_strDeviseRef = m_oRdset.Fields("DEVISE").Value.ToString

                m_vReturn.Append(m_strDeviseRef)
            End If

            m_vReturn.Append("</devref>")
            m_oRdset.Close()


            ' Totals are grouped by currency, with a NULL or empty currency replaced by the
            ' reference currency. For example, with reference EUR, a charge with no currency is
            ' added to the EUR total.
            m_strSqlQuery.Append("SELECT ")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGPRICAMT) AS TOT_ORGCHGPRICAMT,CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY END AS ORGCHGPRICCCY,") '12887
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGSTTLAMT) As TOT_ORGCHGSTTLAMT,CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY END AS ORGCHGSTTLCCY,") '12887
            m_strSqlQuery.Append("sum(WMCAMT086CALMETHODB.SVRCTAXHSTAMT) AS TOT_SVRCTAXHSTAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXHSTCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXHSTCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODB.SVRCTAXHSTCCY END AS SVRCTAXHSTCCY,") '12887
            m_strSqlQuery.Append("sum(CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICAMT IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICAMT = 0 THEN WMCAMT086CALMETHODD.SVRCTAXPRICAMT ELSE WMCAMT086CALMETHODB.SVRCTAXPRICAMT END) AS TOT_SVRCTAXPRICAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN CASE WHEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODD.SVRCTAXPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODD.SVRCTAXPRICCCY END ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END AS SVRCTAXPRICCCY")

            m_strSqlQuery.Append(" FROM WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODB ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODB.IDSRVC")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODD ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODD.IDSRVC")
            m_strSqlQuery.Append(" WHERE ")

            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")
            m_strSqlQuery.Append(p_strSqlWhere)

            ' The GROUP BY repeats each replacing CASE, including the literal, so rows are grouped
            ' by the replaced currency and not the stored one.
            m_strSqlQuery.Append(" GROUP BY CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY END,CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY END,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXHSTCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXHSTCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODB.SVRCTAXHSTCCY END,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN CASE WHEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODD.SVRCTAXPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODD.SVRCTAXPRICCCY END ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<totbyccy>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        m_vReturn.Append("<col i=""")
                        m_vReturn.Append(m_oRdset.Fields(intCpt).Name)

                        m_vReturn.Append("""><![CDATA[")

                        m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                        m_vReturn.Append("]]></col>")

                    Next

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</totbyccy>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            ' The outer query converts each per-currency total into the reference currency. With
            ' no rate, a total already in the reference currency is kept, and a total in any other
            ' currency counts as 0. With a rate, the total is divided by COURS; for example 100
            ' with a rate of 1.25 gives 80.
            m_strSqlQuery.Append("SELECT sum(CASE")
            m_strSqlQuery.Append("		 	WHEN C1.COURS IS NULL AND T.ORGCHGPRICCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_ORGCHGPRICAMT")
            m_strSqlQuery.Append("			WHEN C1.COURS IS NULL AND T.ORGCHGPRICCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            ' A total whose currency is NULL matches neither WHEN and is divided by a NULL rate.
            ' The result is NULL, and SUM skips it.
            m_strSqlQuery.Append("		 	ELSE T.TOT_ORGCHGPRICAMT / C1.COURS")
            m_strSqlQuery.Append(" END) AS TOTREF_ORGCHGPRICAMT,sum(CASE") '12887
            m_strSqlQuery.Append("		 	WHEN C2.COURS IS NULL AND T.ORGCHGSTTLCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_ORGCHGSTTLAMT")
            m_strSqlQuery.Append("			WHEN C2.COURS IS NULL AND T.ORGCHGSTTLCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            m_strSqlQuery.Append("		 	ELSE T.TOT_ORGCHGSTTLAMT / C2.COURS")
            m_strSqlQuery.Append(" END) AS TOTREF_ORGCHGSTTLAMT,sum(CASE")
            m_strSqlQuery.Append("		 	WHEN C3.COURS IS NULL AND T.SVRCTAXHSTCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_SVRCTAXHSTAMT")
            m_strSqlQuery.Append("			WHEN C3.COURS IS NULL AND T.SVRCTAXHSTCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            m_strSqlQuery.Append("		 	ELSE T.TOT_SVRCTAXHSTAMT / C3.COURS")
            m_strSqlQuery.Append(" END) AS TOTREF_SVRCTAXHSTAMT,sum(CASE")
            m_strSqlQuery.Append("		 	WHEN C4.COURS IS NULL AND T.SVRCTAXPRICCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_SVRCTAXPRICAMT")
            m_strSqlQuery.Append("			WHEN C4.COURS IS NULL AND T.SVRCTAXPRICCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            m_strSqlQuery.Append("		 	ELSE T.TOT_SVRCTAXPRICAMT / C4.COURS")
            ' The inner query T groups by the stored currencies, without the reference-currency
            ' replacement, so the rate joins see the raw currency codes.
            m_strSqlQuery.Append(" END) AS TOTREF_SVRCTAXPRICAMT FROM  (SELECT ")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGPRICAMT) AS TOT_ORGCHGPRICAMT,WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGSTTLAMT) As TOT_ORGCHGSTTLAMT,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086CALMETHODB.SVRCTAXHSTAMT) AS TOT_SVRCTAXHSTAMT,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,")
            m_strSqlQuery.Append("sum(CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICAMT IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICAMT = 0 THEN WMCAMT086CALMETHODD.SVRCTAXPRICAMT ELSE WMCAMT086CALMETHODB.SVRCTAXPRICAMT END) AS TOT_SVRCTAXPRICAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END AS SVRCTAXPRICCCY")

            m_strSqlQuery.Append(" FROM WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODB ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODB.IDSRVC")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODD ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODD.IDSRVC")
            m_strSqlQuery.Append(" WHERE ")

            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")

            m_strSqlQuery.Append(p_strSqlWhere)

            m_strSqlQuery.Append(" GROUP BY WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END) T")
            ' Each of the four currency columns gets its own outer join to COURS_DEVISE_WEB,
            ' limited to this entity's rates. A missing rate leaves COURS NULL for the CASE above.
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C1 ON C1.DEVISE = T.ORGCHGPRICCCY AND C1.VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C2 ON C2.DEVISE = T.ORGCHGSTTLCCY AND C2.VPNAME = '")  '12887
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C3 ON C3.DEVISE = T.SVRCTAXHSTCCY AND C3.VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C4 ON C4.DEVISE = T.SVRCTAXPRICCCY AND C4.VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            ' With no GROUP BY on the outer query, exactly one row comes back, even when no
            ' service matches. In that case the four sums are NULL.
            m_oRdset = m_oCmd.Execute

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<reftot>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        m_vReturn.Append("<col i=""")
                        m_vReturn.Append(m_oRdset.Fields(intCpt).Name)

                        m_vReturn.Append("""><![CDATA[")

                        m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                        m_vReturn.Append("]]></col>")

                    Next

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</reftot>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing
            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            ImplTypeFees = m_vReturn.ToString()


        Catch e As Exception
            ' Any failure in the four queries or in the nested count helpers ends here. The error
            ' is raised with code 30010.
            FreeDbContext(m_oRdset, m_oCmd, m_oCn)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30010]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30010]" & e.Message)
            End If
        Finally
            m_strSqlQuery = Nothing
            m_strDeviseRef = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The same four-part report as ImplTypeFees, broken down by sender and bank service id. A
    ''' first query lists the distinct sender and service pairs. The detail rows also carry the cash
    ''' account. The conversion totals come back per sender and service pair.
    ''' </summary>
    Public Function ImplTypeFeesCpte(ByVal p_strSqlWhere As String) As String

        Dim m_vReturn As New StringBuilder("", 4096)
        Dim m_strSqlQuery As New StringBuilder("", 1024)
        Dim m_strDeviseRef As String = ""

        Dim m_oCn As ADODB.Connection = New ADODB.Connection
        Dim m_oCmd As ADODB.Command = New ADODB.Command
        Dim m_oRdset As ADODB.Recordset = Nothing
        Dim m_vSQL As New StringBuilder("", 512)

        ImplTypeFeesCpte = ""

        Try

            'Initialisation des objets et récupération 
            'de la connexion à la base
            InitCommand(m_oCmd)

            m_oCn.CursorLocation = CursorLocationEnum.adUseClient
            m_oCn.Open(Dsn_Fi)

            InitConnection(m_oCn)

            'Association objet command et connexion
            m_oCmd.ActiveConnection = m_oCn

            '**********************************************************************

            'Construction de la  requete SELECT
            m_strSqlQuery.Append("SELECT WMCAMT086FEESSTMT.SENDERID,WMCAMT086LSTSRVCFACT.BKSVRCID")

            ' This query lists each sender and bank service id pair once, through GROUP BY, for
            ' the listtab block. It has the same rights joins as the queries below.
            m_strSqlQuery.Append(" FROM WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT")
            m_strSqlQuery.Append(" WHERE ")

            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")
            m_strSqlQuery.Append(p_strSqlWhere)
            m_strSqlQuery.Append(" GROUP BY WMCAMT086FEESSTMT.SENDERID, WMCAMT086LSTSRVCFACT.BKSVRCID")

            '**********************************************************************


            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<listtab>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        m_vReturn.Append("<col i=""")
                        m_vReturn.Append(m_oRdset.Fields(intCpt).Name)

                        m_vReturn.Append("""><![CDATA[")

                        m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                        m_vReturn.Append("]]></col>")

                    Next

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</listtab>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            ' Detail rows are grouped by service id, common code, issuer, cash account, sender and
            ' the four currencies. Each combination becomes one row of lsttypefeescpte.
            m_strSqlQuery.Append("SELECT WMCAMT086LSTSRVCFACT.BKSVRCID,WMCAMT086LSTSRVCFACT.CMONSVRCID,WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR,WMCAMT086FEESSTMT.CASHACCTID,WMCAMT086FEESSTMT.SENDERID,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.SVRCVOL) As TOT_SVRCVOL,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGPRICAMT) AS TOT_ORGCHGPRICAMT,WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGSTTLAMT) As TOT_ORGCHGSTTLAMT,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086CALMETHODB.SVRCTAXHSTAMT) AS TOT_SVRCTAXHSTAMT,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,")
            m_strSqlQuery.Append("sum(CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICAMT IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICAMT = 0 THEN WMCAMT086CALMETHODD.SVRCTAXPRICAMT ELSE WMCAMT086CALMETHODB.SVRCTAXPRICAMT END) AS TOT_SVRCTAXPRICAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END AS SVRCTAXPRICCCY")

            m_strSqlQuery.Append(" FROM WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODB ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODB.IDSRVC")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODD ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODD.IDSRVC")
            m_strSqlQuery.Append(" WHERE ")

            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")

            m_strSqlQuery.Append(p_strSqlWhere)

            m_strSqlQuery.Append(" GROUP BY WMCAMT086LSTSRVCFACT.BKSVRCID,WMCAMT086LSTSRVCFACT.CMONSVRCID,WMCAMT086LSTSRVCFACT.CMONSVRCIDISSR,WMCAMT086FEESSTMT.CASHACCTID,WMCAMT086FEESSTMT.SENDERID,WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END")
            ' Ordered by sender, then bank service id, then account, so rows for one pair are
            ' adjacent.
            m_strSqlQuery.Append(" ORDER BY WMCAMT086FEESSTMT.SENDERID ASC, WMCAMT086LSTSRVCFACT.BKSVRCID ASC, WMCAMT086FEESSTMT.CASHACCTID ASC")

            '**********************************************************************

            m_vReturn.Append("<pagination><pagesize>20</pagesize><numelmt>0</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination>")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<lsttypefeescpte>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        m_vReturn.Append("<col i=""")
                        m_vReturn.Append(m_oRdset.Fields(intCpt).Name)

                        m_vReturn.Append("""><![CDATA[")

                        m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                        m_vReturn.Append("]]></col>")

                    Next

                    ' Only the four method counts are added here, with no COMPTE col. They run
                    ' only when the common code and issuer are non-empty.
                    If m_oRdset.Fields("CMONSVRCID").Value IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(m_oRdset.Fields("CMONSVRCID").Value.ToString) AndAlso
                        m_oRdset.Fields("CMONSVRCIDISSR").Value IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString) Then
                        ' The sender and bank service id are passed, so each count is narrowed to
                        ' this pair. A NULL SENDERID becomes "" via ToString and is still passed,
                        ' which selects the narrowed branch of m_GetModeCalc.
                        m_vReturn.Append(m_GetModeCalc(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "FCHG", m_oCmd, p_strSqlWhere.ToString(), m_oRdset.Fields("SENDERID").Value.ToString(), m_oRdset.Fields("BKSVRCID").Value.ToString))

                        m_vReturn.Append(m_GetModeCalc(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "UPRC", m_oCmd, p_strSqlWhere.ToString(), m_oRdset.Fields("SENDERID").Value.ToString(), m_oRdset.Fields("BKSVRCID").Value.ToString))

                        m_vReturn.Append(m_GetModePay(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "PVCH", m_oCmd, p_strSqlWhere.ToString(), m_oRdset.Fields("SENDERID").Value.ToString(), m_oRdset.Fields("BKSVRCID").Value.ToString))

                        m_vReturn.Append(m_GetModePay(m_oRdset.Fields("CMONSVRCID").Value.ToString, m_oRdset.Fields("CMONSVRCIDISSR").Value.ToString, "WVED", m_oCmd, p_strSqlWhere.ToString(), m_oRdset.Fields("SENDERID").Value.ToString(), m_oRdset.Fields("BKSVRCID").Value.ToString))

                    End If


                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</lsttypefeescpte>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            m_strSqlQuery.Append("SELECT DEVISE FROM DEVISE_REF_WEB WHERE VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)
            m_oRdset = m_oCmd.Execute

            m_vReturn.Append("<devref>")

            If Not m_oRdset.EOF Then
                m_strDeviseRef = m_oRdset.Fields("DEVISE").Value.ToString

                m_vReturn.Append(m_strDeviseRef)
            End If

            m_vReturn.Append("</devref>")
            m_oRdset.Close()


            ' The per-currency totals are also split by sender and bank service id. Empty
            ' currencies are replaced by the reference currency, as in ImplTypeFees.
            m_strSqlQuery.Append("SELECT WMCAMT086FEESSTMT.SENDERID,WMCAMT086LSTSRVCFACT.BKSVRCID,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGPRICAMT) AS TOT_ORGCHGPRICAMT,CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY END AS ORGCHGPRICCCY,")  '12887
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGSTTLAMT) As TOT_ORGCHGSTTLAMT,CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY END AS ORGCHGSTTLCCY,")  '12887
            m_strSqlQuery.Append("sum(WMCAMT086CALMETHODB.SVRCTAXHSTAMT) AS TOT_SVRCTAXHSTAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXHSTCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXHSTCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODB.SVRCTAXHSTCCY END AS SVRCTAXHSTCCY,")  '12887
            m_strSqlQuery.Append("sum(CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICAMT IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICAMT = 0 THEN WMCAMT086CALMETHODD.SVRCTAXPRICAMT ELSE WMCAMT086CALMETHODB.SVRCTAXPRICAMT END) AS TOT_SVRCTAXPRICAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN CASE WHEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODD.SVRCTAXPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODD.SVRCTAXPRICCCY END ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END AS SVRCTAXPRICCCY")

            m_strSqlQuery.Append(" FROM WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODB ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODB.IDSRVC")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODD ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODD.IDSRVC")
            m_strSqlQuery.Append(" WHERE ")

            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")
            m_strSqlQuery.Append(p_strSqlWhere)

            m_strSqlQuery.Append(" GROUP BY WMCAMT086FEESSTMT.SENDERID,WMCAMT086LSTSRVCFACT.BKSVRCID,CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY END,CASE WHEN WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY IS NULL OR WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY END,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXHSTCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXHSTCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODB.SVRCTAXHSTCCY END,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN CASE WHEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODD.SVRCTAXPRICCCY = N'' THEN N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' ELSE WMCAMT086CALMETHODD.SVRCTAXPRICCCY END ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<totbyccy>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        m_vReturn.Append("<col i=""")
                        m_vReturn.Append(m_oRdset.Fields(intCpt).Name)

                        m_vReturn.Append("""><![CDATA[")

                        m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                        m_vReturn.Append("]]></col>")

                    Next

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</totbyccy>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing

            ' The conversion rules match ImplTypeFees. The inner query here also carries SENDERID
            ' and BKSVRCID, so the converted totals can be regrouped per pair.
            m_strSqlQuery.Append("SELECT sum(CASE")
            m_strSqlQuery.Append("		 	WHEN C1.COURS IS NULL AND T.ORGCHGPRICCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_ORGCHGPRICAMT")
            m_strSqlQuery.Append("			WHEN C1.COURS IS NULL AND T.ORGCHGPRICCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            m_strSqlQuery.Append("		 	ELSE T.TOT_ORGCHGPRICAMT / C1.COURS")
            m_strSqlQuery.Append(" END) AS TOTREF_ORGCHGPRICAMT,sum(CASE") '12887
            m_strSqlQuery.Append("		 	WHEN C2.COURS IS NULL AND T.ORGCHGSTTLCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_ORGCHGSTTLAMT")
            m_strSqlQuery.Append("			WHEN C2.COURS IS NULL AND T.ORGCHGSTTLCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            m_strSqlQuery.Append("		 	ELSE T.TOT_ORGCHGSTTLAMT / C2.COURS")
            m_strSqlQuery.Append(" END) AS TOTREF_ORGCHGSTTLAMT,sum(CASE")
            m_strSqlQuery.Append("		 	WHEN C3.COURS IS NULL AND T.SVRCTAXHSTCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_SVRCTAXHSTAMT")
            m_strSqlQuery.Append("			WHEN C3.COURS IS NULL AND T.SVRCTAXHSTCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            m_strSqlQuery.Append("		 	ELSE T.TOT_SVRCTAXHSTAMT / C3.COURS")
            m_strSqlQuery.Append(" END) AS TOTREF_SVRCTAXHSTAMT,sum(CASE")
            m_strSqlQuery.Append("		 	WHEN C4.COURS IS NULL AND T.SVRCTAXPRICCCY = N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN T.TOT_SVRCTAXPRICAMT")
            m_strSqlQuery.Append("			WHEN C4.COURS IS NULL AND T.SVRCTAXPRICCCY <> N'")
            m_strSqlQuery.Append(m_strDeviseRef)
            m_strSqlQuery.Append("' THEN 0")
            m_strSqlQuery.Append("		 	ELSE T.TOT_SVRCTAXPRICAMT / C4.COURS")
            ' SENDERID and BKSVRCID pass through from T. The final GROUP BY on them yields one
            ' reftot row per pair, instead of the single row in ImplTypeFees.
            m_strSqlQuery.Append(" END) AS TOTREF_SVRCTAXPRICAMT, T.SENDERID, T.BKSVRCID FROM  (SELECT WMCAMT086FEESSTMT.SENDERID,WMCAMT086LSTSRVCFACT.BKSVRCID,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGPRICAMT) AS TOT_ORGCHGPRICAMT,WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086LSTSRVCFACT.ORGCHGSTTLAMT) As TOT_ORGCHGSTTLAMT,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,")
            m_strSqlQuery.Append("sum(WMCAMT086CALMETHODB.SVRCTAXHSTAMT) AS TOT_SVRCTAXHSTAMT,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,")
            m_strSqlQuery.Append("sum(CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICAMT IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICAMT = 0 THEN WMCAMT086CALMETHODD.SVRCTAXPRICAMT ELSE WMCAMT086CALMETHODB.SVRCTAXPRICAMT END) AS TOT_SVRCTAXPRICAMT,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END AS SVRCTAXPRICCCY")

            m_strSqlQuery.Append(" FROM WMCAMT086FILE, WMRIGHTENTITY, ( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = '")
            m_strSqlQuery.Append(Replace(User_Name, "'", "''"))
            m_strSqlQuery.Append("' ) T, WMCAMT086FEESSTMT,WMCAMT086LSTSRVCFACT")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODB ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODB.IDSRVC")
            m_strSqlQuery.Append(" LEFT OUTER JOIN WMCAMT086CALMETHODD ON WMCAMT086LSTSRVCFACT.IDSRVC = WMCAMT086CALMETHODD.IDSRVC")
            m_strSqlQuery.Append(" WHERE ")

            m_strSqlQuery.Append(" WMRIGHTENTITY.VPNAME = WMCAMT086FILE.VPNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMCAMT086FILE.VXNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMCAMT086FILE.VCNAME")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMCAMT086FILE.PROTOCOLE")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSqlQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDFILE = WMCAMT086FILE.IDFILE")
            m_strSqlQuery.Append(" AND WMCAMT086FEESSTMT.IDSTMT = WMCAMT086LSTSRVCFACT.IDSTMT")
            m_strSqlQuery.Append(p_strSqlWhere)

            m_strSqlQuery.Append(" GROUP BY WMCAMT086FEESSTMT.SENDERID,WMCAMT086LSTSRVCFACT.BKSVRCID,WMCAMT086LSTSRVCFACT.ORGCHGPRICCCY,WMCAMT086LSTSRVCFACT.ORGCHGSTTLCCY,WMCAMT086CALMETHODB.SVRCTAXHSTCCY,CASE WHEN WMCAMT086CALMETHODB.SVRCTAXPRICCCY IS NULL OR WMCAMT086CALMETHODB.SVRCTAXPRICCCY = N'' THEN WMCAMT086CALMETHODD.SVRCTAXPRICCCY ELSE WMCAMT086CALMETHODB.SVRCTAXPRICCCY END) T")
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C1 ON C1.DEVISE = T.ORGCHGPRICCCY AND C1.VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C2 ON C2.DEVISE = T.ORGCHGSTTLCCY AND C2.VPNAME = '")  '12887
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C3 ON C3.DEVISE = T.SVRCTAXHSTCCY AND C3.VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            m_strSqlQuery.Append("'")
            m_strSqlQuery.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB C4 ON C4.DEVISE = T.SVRCTAXPRICCCY AND C4.VPNAME = '")
            m_strSqlQuery.Append(Replace(Entity_Name, "'", "''"))
            ' The GROUP BY is appended straight after the closing quote of the last rate join. It
            ' groups the converted sums by T.SENDERID and T.BKSVRCID.
            m_strSqlQuery.Append("' GROUP BY T.SENDERID, T.BKSVRCID")

            m_oCmd.CommandText = m_strSqlQuery.ToString

            m_strSqlQuery.Remove(0, m_strSqlQuery.Length)

            m_oRdset = m_oCmd.Execute

            If Not m_oRdset.EOF Then

                m_vReturn.Append("<reftot>")

                While Not m_oRdset.EOF

                    m_vReturn.Append("<row>")

                    For intCpt As Integer = 0 To m_oRdset.Fields.Count - 1

                        m_vReturn.Append("<col i=""")
                        m_vReturn.Append(m_oRdset.Fields(intCpt).Name)

                        m_vReturn.Append("""><![CDATA[")

                        m_vReturn.Append(DbElmntBinding(m_oRdset, intCpt))

                        m_vReturn.Append("]]></col>")

                    Next

                    m_vReturn.Append("</row>")

                    m_oRdset.MoveNext()

                End While

                m_vReturn.Append("</reftot>")

            End If

            m_oRdset.Close()
            m_oRdset = Nothing
            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            ImplTypeFeesCpte = m_vReturn.ToString()


        Catch e As Exception
            ' Any failure in this method or its nested count helpers ends here. The error is
            ' raised with code 30013.
            FreeDbContext(m_oRdset, m_oCmd, m_oCn)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30013]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[30013]" & e.Message)
            End If
        Finally
            m_strSqlQuery = Nothing
            m_strDeviseRef = Nothing
        End Try

    End Function


#End Region
End Class
