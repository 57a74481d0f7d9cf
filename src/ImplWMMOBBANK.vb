Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.IO
Imports ADODB
Imports SERVERCOMLib
Imports System.Runtime.InteropServices
Imports System.Text
Imports SERVEROBRLib
Imports System.IO.Compression
Imports System.Text.UTF8Encoding


''' <summary>
''' Implements the account-switching report feature on top of BASE. ImplImportFile loads one XML
''' report file into WMASISRFILE, WMASISRMODIF and WMASISRTRN inside a single transaction. The
''' ImplLst* functions page through those tables, and BENEF_ASISR, and return XML fragments whose
''' columns are tagged with numeric ids chosen by m_GetField. All database work goes through ADODB
''' on the Dsn_Fi connection. Every public method reports failure through RaiseComException,
''' prefixing the message with its own bracketed error code.
''' </summary>
Public Class ImplWMMOBBANK
    Inherits BASE


    ''' <summary>
    ''' Win32 call that returns the locale id of the calling thread. The list functions compare it
    ''' with 1033 to choose between month-first and day-first date output. The format choice
    ''' therefore follows the Windows thread locale, while the Date.Parse call before it uses the
    ''' current .NET culture.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function GetThreadLocale() As Integer
    End Function
    ' ************************************************************************************************
    ' Méthodes Publiques
    ' ************************************************************************************************
    Public Function ImplLstFile(ByVal p_strSqlWhere As String, _
                                ByVal p_strCurrentPage As String, _
                                ByVal p_strPageSize As String) As String

        ' ImplLstFile builds its whole result in this builder. The result holds a <lstfield> block
        ' of column ids and the pagination block from GetPagination, which is skipped when the
        ' page size is "1". It then holds a <lstfile> block with the rows of the requested page
        ' and, again only when the page size is not "1", a <config> block listing the user's
        ' entities. These fragments are concatenated without a common root element.
        Dim m_strXml As StringBuilder = New StringBuilder("", 4096)
        ' Maps each selected column name to the numeric id written in the i attribute of every
        ' <col>. It is filled by m_GetField with Hashtable.Add, so it must start empty.
        Dim m_objField As Hashtable = New Hashtable(12)
        ' Receives the comma-separated column list from m_GetField, which becomes the select list
        ' of the main query.
        Dim m_strField As StringBuilder = New StringBuilder("", 256)
        ' Count query handed to GetPagination. It uses exactly the same tables, joins and caller
        ' filter as the main query, so the total matches the rows that can be paged.
        Dim m_strSQLCount As New StringBuilder("", 1024)
        Dim m_strSQLQuery As New StringBuilder("", 1024)
        Dim m_oCn As New ADODB.Connection()
        Dim m_oCmd As New ADODB.Command()
        Dim m_oRs As ADODB.Recordset = Nothing
        Dim m_strTest As StringBuilder = New StringBuilder("", 512)

        ' The result stays empty unless every step succeeds, because the XML is only assigned
        ' after both queries have run and the connection is closed.
        ImplLstFile = ""

        Try

            ' Initialisations
            InitCommand(m_oCmd, True)

            ' Ouverture avec la premiere connexion
            m_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseServer

            ' InitConnection runs right after Open and before the command is bound to the
            ' connection, so whatever it applies to the connection is in place for every query
            ' below.
            m_oCn.Open(Dsn_Fi)
            InitConnection(m_oCn)

            m_oCmd.ActiveConnection = m_oCn

            '------------------------------------------------------------------PAGINATION------------------------------------------------------------------
            m_strSQLCount.Append(" select count(*) AS NUMELMNT from WMASISRFILE,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = ")
            m_strSQLCount.Append("'")
            ' The user name is embedded as a quoted literal. A Nothing user becomes an empty
            ' string, and each single quote is doubled, so ab'c is written as ab''c inside the
            ' literal.
            m_strSQLCount.Append(If(User_Name, "").Replace("'", "''"))
            ' The derived table T holds every rights-group id of the user. Joining WMRIGHTENTITY
            ' on it keeps only files whose VPNAME, VXNAME, VCNAME and PROTOCOLE match an entity
            ' granted to one of those groups with CONTRACTMODE 0.
            m_strSQLCount.Append("' ) T WHERE ")
            m_strSQLCount.Append(" WMRIGHTENTITY.VPNAME = WMASISRFILE.VPNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.VXNAME = WMASISRFILE.VXNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.VCNAME = WMASISRFILE.VCNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMASISRFILE.PROTOCOLE")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")

            ' The caller's filter is appended verbatim after the join conditions, so it must be
            ' empty or begin with AND. The same text is placed at the same spot in the main query,
            ' so count and page agree.
            m_strSQLCount.Append(p_strSqlWhere)
            ' m_GetField fills the items inside <lstfield>, the id map and the select list in a
            ' single call. It must run before the main query is assembled, because that query's
            ' select list is read from m_strField.
            m_strXml.Append("<lstfield>")

            ' Méthode qui retourne les champs a copier 
            m_GetField(m_objField, "RCDFILE", "0", m_strXml, m_strField, m_oCmd)
            m_strXml.Append("</lstfield>")
            '------------------------------------------------------------------FIN PAGINATION----------------------------------------------------------------

            '------------------------------------------------------------------DEBUT DE LA GRANDE REQUETE -------------------------------------------
            m_strSQLQuery.Append(" select ")
            'ajout du texte récuperer par le type de message model
            m_strSQLQuery.Append(m_strField.ToString())
            m_strSQLQuery.Append("  from WMASISRFILE,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = ")
            m_strSQLQuery.Append("'")
            m_strSQLQuery.Append(If(User_Name, "").Replace("'", "''"))
            m_strSQLQuery.Append("' ) T WHERE ")
            m_strSQLQuery.Append(" WMRIGHTENTITY.VPNAME = WMASISRFILE.VPNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMASISRFILE.VXNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMASISRFILE.VCNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMASISRFILE.PROTOCOLE")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")

            m_strSQLQuery.Append(p_strSqlWhere)
            ' Newest receptions come first. The ORDER BY is part of the text given to LimitSql, so
            ' each page is cut from this ordering.
            m_strSQLQuery.Append(" ORDER BY  WMASISRFILE.DATE_TIME_REC DESC ")

            '--------------------------------------------------------Calcul de la requete pagination-----------------------------------------
            If String.Compare(p_strPageSize, "1") <> 0 Then
                ' A page size of "1" skips this pagination block and the <config> block further
                ' down, leaving only the field list and the rows.
                m_strXml.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, m_strSQLCount.ToString(), m_oCmd, ""))
            End If

            '-------------------------------------------------------recuperation du count de la requete principale ----------------------------------------

            ' Etape 4 : Traitement de la requête principale
            m_oCmd.CommandText = Me.LimitSql(m_strSQLQuery.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

            'Reinitialisation du chaine
            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

            ' Runs the paged SQL that LimitSql built from the full ordered query, the page
            ' arguments and Dsn_FiType. The query builder was emptied just before, so it can be
            ' reused for the config query.
            m_oRs = m_oCmd.Execute()

            Dim i As Integer
            'Ajouter l'enregistrement auquel le pointeur est positionné dans numpageN

            If (Not m_oRs.EOF) Then

                ' When the page has no rows, no <lstfile> element is written at all, not even an
                ' empty one, so consumers must treat its absence as an empty page.
                m_strXml.Append("<lstfile>")

                While Not m_oRs.EOF

                    m_strXml.Append("<row>")
                    ' Columns are written in recordset order, each tagged with its id from
                    ' m_objField. A column name missing from the map gives an empty i attribute,
                    ' because the Hashtable lookup yields Nothing and appending Nothing adds no
                    ' text.
                    For i = 0 To m_oRs.Fields.Count - 1
                        ' DATE_TIME_REC is reformatted. SQLROWNUM is not in the select list from
                        ' m_GetField, so it can only come from the paged SQL returned by LimitSql,
                        ' and it is left out of the output.
                        If String.Compare(m_oRs.Fields(i).Name, "DATE_TIME_REC") = 0 Then

                            ' A NULL reception date still produces a <col> with an empty CDATA
                            ' section, so every row keeps the same set of columns.
                            If (m_oRs.Fields(i).Value Is DBNull.Value) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append("]]></col>")
                            ElseIf (GetThreadLocale() = 1033) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                ' The stored value is turned to text, re-parsed by Date.Parse
                                ' under the current .NET culture, and written month first with a
                                ' 24-hour clock in the form MM/dd/yyyy HH:mm:ss.
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            Else
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                ' Any thread locale other than 1033 gets day first, in the form
                                ' dd/MM/yyyy HH:mm:ss.
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            End If
                        ElseIf String.Compare(m_oRs.Fields(i).Name, "SQLROWNUM") <> 0 Then
                            m_strXml.Append("<col i=""")
                            m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                            m_strXml.Append("""><![CDATA[")
                            ' Other columns are written with ToString. DBNull.ToString returns an
                            ' empty string, so NULL values come out as empty CDATA sections.
                            m_strXml.Append(m_oRs.Fields(i).Value.ToString())
                            m_strXml.Append("]]></col>")
                        End If
                    Next i

                    m_strXml.Append("</row>")

                    m_oRs.MoveNext()
                End While

                '------------------------------------------------------------------------------------------------------------------------                
                m_strXml.Append("</lstfile>")
            End If

            ' The first recordset is closed before the config query reuses the same command and
            ' connection.
            m_oRs.Close()
            m_oRs = Nothing
            If String.Compare(p_strPageSize, "1") <> 0 Then

                m_strXml.Append("<config>")

                ' Lists every entity linked to any rights group of the user. Unlike the file
                ' queries, this join has no CONTRACTMODE condition, so the config can name
                ' entities whose files are not in the list.
                m_strSQLQuery.Append("SELECT WMRIGHTENTITY.VPNAME,WMRIGHTENTITY.VXNAME,WMRIGHTENTITY.PROTOCOLE,WMRIGHTENTITY.VCNAME FROM WMRIGHTUSER, WMRIGHTENTITY WHERE WMRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID  AND WMRIGHTUSER.VUNAME = '")
                m_strSQLQuery.Append(If(User_Name, "").Replace("'", "''"))
                m_strSQLQuery.Append("'")
                m_oCmd.CommandText = m_strSQLQuery.ToString()
                m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

                m_oRs = m_oCmd.Execute()

                While Not m_oRs.EOF
                    m_strXml.Append("<vpname><![CDATA[")
                    ' Each entity is written as four consecutive sibling elements with no wrapper:
                    ' vpname, vxname, protocole, vcname. Consumers must read them in groups of
                    ' four; protocole is the only one written without CDATA.
                    m_strXml.Append(m_oRs.Fields("VPNAME").Value)
                    m_strXml.Append("]]></vpname>")

                    m_strXml.Append("<vxname><![CDATA[")
                    m_strXml.Append(m_oRs.Fields("VXNAME").Value)
                    m_strXml.Append("]]></vxname>")
                    m_strXml.Append("<protocole>")
                    m_strXml.Append(m_oRs.Fields("PROTOCOLE").Value)
                    m_strXml.Append("</protocole>")
                    m_strXml.Append("<vcname><![CDATA[")
                    m_strXml.Append(m_oRs.Fields("VCNAME").Value)
                    m_strXml.Append("]]></vcname>")

                    m_oRs.MoveNext()
                End While


                m_oRs.Close()
                m_oRs = Nothing

                m_strXml.Append("</config>")
            End If

            '------------------------------------------------------------------FIN DE LA GRANDE REQUETE----------------------------------------------

            m_oCmd = Nothing
            ' The command reference is dropped before the connection is closed. The result is
            ' assigned only after Close, so a failure in Close still goes through the catch.
            m_oCn.Close()
            m_oCn = Nothing

            ImplLstFile = m_strXml.ToString()

        Catch ErrComObj As System.Exception


            ' FreeDbContext receives whatever database objects exist at the point of failure, plus
            ' 0 because this method never opens a transaction.
            FreeDbContext(m_oRs, m_oCmd, m_oCn, 0)

            ' WriteStackTrace is a flag from BASE. Only a report raised while it is False carries
            ' the stack trace inside an XML comment. Setting it to True keeps later reports, such
            ' as a caller's catch re-raising the same failure, down to the message alone.
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                ' The message is prefixed with [29001] so callers can tell which method failed.
                ' ImplImportFile uses the same code.
                RaiseComException("[" & CStr(29001) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29001) & "]" & ErrComObj.Message)
            End If

        Finally
            ' The builders and the map are dropped on both paths. The connection objects are
            ' released in the Try or by FreeDbContext instead.
            m_strSQLCount = Nothing
            m_strSQLQuery = Nothing
            m_objField = Nothing
            m_strField = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Imports one report file. It opens the file with FastXmlFile and reads the namespace prefix,
    ''' then inserts a WMASISRFILE row from the first Assgnmt element. For each Mod element it
    ''' writes a WMASISRMODIF row and its WMASISRTRN rows. Finally it stores a gzip-compressed,
    ''' Base64 copy of the file together with the modification count. All writes share one
    ''' connection and one transaction, committed only at the end. p_strPtc must be a key of the
    ''' protocol table in m_InsertRCDFile.
    ''' </summary>
    Public Sub ImplImportFile(ByVal p_strFilePath As String, ByVal p_strVxName As String, ByVal p_strVcName As String, ByVal p_strPtc As String)

        Dim m_objFastXmlFile As FastXmlFile = Nothing


        ' Holds the nesting level returned by BeginTrans. It stays 0 when the failure happens
        ' before the transaction starts, and that value is what FreeDbContext receives in the
        ' catch.
        Dim m_lngBeginTrans As Integer = 0
        Dim m_oCn As New ADODB.Connection()
        Dim m_oCmd As New ADODB.Command()
        Dim m_strSql As New System.Text.StringBuilder("", 1024)
        Dim m_objXmlDoc As Object = Nothing
        ' Holds one wrapped XML fragment at a time. It is cleared after each parse so the Mod loop
        ' can reuse it.
        Dim m_strXmlUni As New System.Text.StringBuilder("", 8192)
        Dim m_xpNavXml As XPathNavigator = Nothing
        Dim m_objXmlStream As IO.MemoryStream = Nothing
        Dim m_objUTF8Encoding As New System.Text.UTF8Encoding()
        ' Filled by m_InsertRCDFile through ByRef. Together with m_strNumCpte it keys every
        ' modification and transaction row, and it decides whether Mods are imported and whether
        ' the file is compressed.
        Dim m_strIdMess As String = ""
        Dim m_strNumCpte As String = ""
        ' Counts the Mod elements imported; the final UPDATE writes it to NBRMODIF.
        Dim m_intNbrMod As Integer = 0
        Dim m_strNameSpace As String = ""

        Try

            ' The COM reader from the referenced server library. Its document is released with
            ' CloseDoc on both the success path and the error path.
            m_objFastXmlFile = New FastXmlFileClass()
            m_objFastXmlFile.SetDoc(p_strFilePath)

            ' The prefix, colon included (for example "ns:"), is read from the first lines of the
            ' file by m_GetNameSpace. An empty string means unprefixed tags. Every tag name below
            ' is built as prefix followed by the local name.
            m_strNameSpace = m_GetNameSpace(p_strFilePath)

            m_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseServer
            m_oCn.Open(Dsn_Fi)

            InitConnection(m_oCn)

            'Début transactionnel
            m_lngBeginTrans = m_oCn.BeginTrans()

            ' Binding the command after BeginTrans keeps every INSERT and UPDATE below on this
            ' connection, inside the single transaction.
            m_oCmd.ActiveConnection = m_oCn

            ' m_RCDXmlLevelOk calls FirstXMLValue itself, so the first Assgnmt is looked up twice:
            ' once to check that it exists and is non-empty, and once on the next line to fetch
            ' it.
            If (Me.m_RCDXmlLevelOk(m_objFastXmlFile, m_strNameSpace & "Assgnmt")) Then
                m_objXmlDoc = m_objFastXmlFile.FirstXMLValue(m_strNameSpace & "Assgnmt")

                If (Not String.IsNullOrEmpty(m_objXmlDoc.ToString())) Then

                    ' The fragment from FastXmlFile is wrapped in a synthetic prefixed Document
                    ' root with an XML declaration. This gives XPathDocument a well-formed
                    ' document, and lets the helpers select /Document/Assgnmt from the root.
                    m_strXmlUni.Append("<?xml version=" & """" & "1.0" & """" & " encoding=" & """" & "UTF-8" & """" & "?>")
                    m_strXmlUni.Append("<")
                    m_strXmlUni.Append(m_strNameSpace)
                    m_strXmlUni.Append("Document")
                    ' With a prefix, the root also declares it, bound to the ISO 20022 URN that
                    ' the XPath helpers register. The prefix name is the text before the first
                    ' colon, so "ns:" gives xmlns:ns. Without a prefix no namespace is declared.
                    m_strXmlUni.Append(If(String.IsNullOrEmpty(m_strNameSpace), "", " xmlns:" & m_strNameSpace.Substring(0, m_strNameSpace.IndexOf(":")) & "=" & ControlChars.Quote & "urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report" & ControlChars.Quote))
                    m_strXmlUni.Append(">")
                    m_strXmlUni.Append(m_objXmlDoc.ToString())
                    '----------------------------------------------
                    m_strXmlUni.Append("</")
                    m_strXmlUni.Append(m_strNameSpace)
                    m_strXmlUni.Append("Document>")
                    ' The text is encoded to UTF-8 bytes, matching the encoding named in the
                    ' declaration, before XPathDocument reads it.
                    m_objXmlStream = New System.IO.MemoryStream(m_objUTF8Encoding.GetBytes(m_strXmlUni.ToString()), True)

                    m_xpNavXml = New XPathDocument(m_objXmlStream).CreateNavigator()

                    ' Inserts the file row and returns the MsgId and the account id through the
                    ' two ByRef strings. Both stay empty when no Assgnmt node is selected.
                    m_InsertRCDFile(m_oCmd, m_xpNavXml, m_strIdMess, m_strNumCpte, p_strVxName, p_strVcName, p_strPtc, m_strNameSpace)

                    m_strXmlUni.Remove(0, m_strXmlUni.Length)
                    m_objXmlDoc = Nothing
                    ' XPathDocument has already loaded the whole stream into memory, so disposing
                    ' the stream here does not affect the navigator.
                    m_objXmlStream.Dispose()
                    m_objXmlStream = Nothing
                    m_xpNavXml = Nothing

                    'Traitement des modifications et transaction
                    'Si l'on un IDMESS et un NUMCPTE
                    If ((Not String.IsNullOrEmpty(m_strIdMess)) AndAlso (Not String.IsNullOrEmpty(m_strNumCpte))) Then

                        ' Modifications are read only once both keys exist, because every
                        ' WMASISRMODIF and WMASISRTRN row is keyed on them.
                        If (Me.m_RCDXmlLevelOk(m_objFastXmlFile, m_strNameSpace & "Mod")) Then

                            m_objXmlDoc = m_objFastXmlFile.FirstXMLValue(m_strNameSpace & "Mod")
                            ' Each pass wraps and parses one Mod element. NextXMLValue supplies
                            ' the next one, and an empty string ends the loop.
                            Do While (Not String.IsNullOrEmpty(m_objXmlDoc.ToString()))

                                m_strXmlUni.Append("<?xml version=" & """" & "1.0" & """" & " encoding=" & """" & "UTF-8" & """" & "?>")
                                m_strXmlUni.Append("<")
                                m_strXmlUni.Append(m_strNameSpace)
                                m_strXmlUni.Append("Document")
                                m_strXmlUni.Append(If(String.IsNullOrEmpty(m_strNameSpace), "", " xmlns:" & m_strNameSpace.Substring(0, m_strNameSpace.IndexOf(":")) & "=" & ControlChars.Quote & "urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report" & ControlChars.Quote))
                                m_strXmlUni.Append(">")
                                m_strXmlUni.Append(m_objXmlDoc.ToString())
                                m_strXmlUni.Append("</")
                                m_strXmlUni.Append(m_strNameSpace)

                                '----------------------------------------------
                                m_strXmlUni.Append("Document>")
                                m_objXmlStream = New System.IO.MemoryStream(m_objUTF8Encoding.GetBytes(m_strXmlUni.ToString()), True)

                                m_xpNavXml = New XPathDocument(m_objXmlStream).CreateNavigator()

                                ' Each Mod gets its own wrapped document, so inside
                                ' m_InsertRCDModAndTrn the path /Document/Mod selects exactly this
                                ' element and its transactions.
                                m_InsertRCDModAndTrn(m_oCmd, m_xpNavXml, m_strIdMess, m_strNumCpte, m_strNameSpace)
                                m_intNbrMod += 1
                                m_strXmlUni.Remove(0, m_strXmlUni.Length)
                                m_objXmlDoc = Nothing
                                m_objXmlStream.Dispose()
                                m_objXmlStream = Nothing
                                m_xpNavXml = Nothing
                                m_objXmlDoc = m_objFastXmlFile.NextXMLValue()

                            Loop

                        End If
                    End If
                End If
            End If

            ' The XML reader is closed before the same file is reopened below for compression.
            m_objFastXmlFile.CloseDoc()

            'compression du fichier original si on a retrouvé un IDMESS et un NumCompte
            If ((Not String.IsNullOrEmpty(m_strIdMess)) AndAlso (Not String.IsNullOrEmpty(m_strNumCpte))) Then
                'compression du fichier original
                Dim m_objfi As System.IO.FileInfo = New System.IO.FileInfo(p_strFilePath)

                ' The original file stays open for reading while its compressed copy is written
                ' next to it as the same name plus .gz.
                Using m_objfiIn As System.IO.FileStream = m_objfi.OpenRead()

                    ' Hidden files and names already ending in .gz are not compressed; the
                    ' extension test is case-sensitive. Such files get no UPDATE, so their row
                    ' keeps NBRMODIF 0 and ORIFILE 'TO_UPDATE' from the insert.
                    If ((Not ((System.IO.File.GetAttributes(m_objfi.FullName) And System.IO.FileAttributes.Hidden) = System.IO.FileAttributes.Hidden)) And (m_objfi.Extension <> ".gz")) Then
                        ' Create the compressed file.
                        Using m_objfiOut As System.IO.FileStream = System.IO.File.Create(m_objfi.FullName & ".gz")
                            ' The gzip stream and the output file are both closed by their Using
                            ' blocks before the .gz is read back. Disposing the gzip stream is
                            ' what completes the compressed data.
                            Using m_objfiGzipStream As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(m_objfiOut, System.IO.Compression.CompressionMode.Compress)

                                m_objfiIn.CopyTo(m_objfiGzipStream)

                            End Using
                        End Using

                        Using objReadStream As System.IO.FileStream = System.IO.File.OpenRead(m_objfi.FullName & ".gz")
                            ' The buffer covers the whole compressed file; for example a
                            ' 1,500-byte archive gives indexes 0 to 1499, read with a single Read
                            ' call.
                            Dim abytBuffer(objReadStream.Length - 1) As Byte
                            objReadStream.Read(abytBuffer, 0, CInt(objReadStream.Length))
                            ' This UPDATE writes the Mod count and the archive onto the row
                            ' created by m_InsertRCDFile, found by IDMESS and NUMCPTE with their
                            ' quotes doubled.
                            m_strSql.Append("UPDATE WMASISRFILE Set NBRMODIF = ")
                            m_strSql.Append(m_intNbrMod)
                            m_strSql.Append(" , ORIFILE = '")
                            ' Base64 turns each group of 3 bytes into 4 characters, so a
                            ' 1,500-byte archive becomes a 2,000-character literal stored in
                            ' ORIFILE.
                            m_strSql.Append(System.Convert.ToBase64String(abytBuffer))
                            m_strSql.Append("' WHERE ")
                            m_strSql.Append("IDMESS = '")
                            m_strSql.Append(m_strIdMess.Replace("'", "''"))
                            m_strSql.Append("' ")
                            m_strSql.Append(" AND NUMCPTE = '")
                            m_strSql.Append(m_strNumCpte.Replace("'", "''"))
                            m_strSql.Append("' ")

                            m_oCmd.CommandText = m_strSql.ToString()
                            m_strSql.Remove(0, m_strSql.Length)
                            m_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        End Using

                        ' The temporary .gz is deleted once its content is in the UPDATE; the
                        ' original file is left in place.
                        IO.File.Delete(m_objfi.FullName & ".gz")
                    End If
                End Using

            End If

            ' Committing only here makes the file row, every modification and transaction row, and
            ' the archive UPDATE succeed or fail together.
            m_oCn.CommitTrans()

            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

        Catch ErrComObj As System.Exception

            ' Closes the XML reader if it was created, then hands the transaction level to
            ' FreeDbContext. The recordset argument is Nothing because this method opens no
            ' recordset.
            If m_objFastXmlFile IsNot Nothing Then m_objFastXmlFile.CloseDoc()
            FreeDbContext(Nothing, m_oCmd, m_oCn, m_lngBeginTrans)

            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[" & CStr(29001) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29001) & "]" & ErrComObj.Message)
            End If
        Finally
            m_strSql = Nothing
            m_objFastXmlFile = Nothing
            m_objXmlDoc = Nothing
            m_strXmlUni = Nothing
            m_xpNavXml = Nothing
            m_objXmlStream = Nothing
            m_objUTF8Encoding = Nothing
            m_strIdMess = Nothing
            m_strNumCpte = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Reports whether the reader finds a non-empty value for the tag; Nothing or an empty string
    ''' gives False. Because it calls FirstXMLValue itself, a caller that wants the value must fetch
    ''' it again.
    ''' </summary>
    Private Function m_RCDXmlLevelOk(ByRef p_objXmltDoc As FastXmlFile _
                                     , ByVal p_strXmlTag As String) As Boolean

        Dim m_blnResult As Boolean = True
        Dim m_objXmlOK As Object = Nothing

        m_objXmlOK = p_objXmltDoc.FirstXMLValue(p_strXmlTag)

        If (m_objXmlOK Is Nothing OrElse String.IsNullOrEmpty(m_objXmlOK.ToString())) Then
            m_blnResult = False
        End If

        m_objXmlOK = Nothing

        Return m_blnResult
    End Function
    ''' <summary>
    ''' Reads the first Assgnmt of the wrapped document and returns its MsgId and account id through
    ''' p_strIdMess and p_strNumCpte. It then inserts the matching WMASISRFILE row using
    ''' Entity_Name, p_strVxName, p_strVcName and the numeric protocol code. The new row starts with
    ''' NBRMODIF 0 and ORIFILE 'TO_UPDATE' until ImplImportFile updates it.
    ''' </summary>
    Private Sub m_InsertRCDFile(ByRef p_oCmd As ADODB.Command _
                                , ByRef p_objNavXml As XPathNavigator _
                                , ByRef p_strIdMess As String _
                                , ByRef p_strNumCpte As String _
                                , ByVal p_strVxName As String _
                                , ByVal p_strVcName As String _
                                , ByVal p_strPtc As String _
                                , ByVal p_strNameSpace As String)

        Dim m_xpNodes As XPathNodeIterator = Nothing
        Dim m_hsPtc As New Hashtable(30)
        Dim m_strSQLTemp As New StringBuilder("", 1024)
        ' The namespace manager is built on the navigator's own name table, which XPath prefix
        ' lookups need.
        Dim m_xmlNss As XmlNamespaceManager = New XmlNamespaceManager(p_objNavXml.NameTable)

        Try

            ' Protocol names map to power-of-two codes stored in PROTOCOLE, and several aliases
            ' share one code: "PSTD" and "PST D" both give 2, "EMAIL" and "SMTPPOP3" both give
            ' 256. The table is rebuilt on every call, and Hashtable.Add would throw on a repeated
            ' key.
            m_hsPtc.Add("PSTD", "2")
            m_hsPtc.Add("PST D", "2")
            m_hsPtc.Add("PSTE", "4")
            m_hsPtc.Add("PST E", "4")
            m_hsPtc.Add("ETB3", "32")
            m_hsPtc.Add("ETB 3", "32")
            m_hsPtc.Add("EDI3", "32")
            m_hsPtc.Add("EDI 3", "32")
            m_hsPtc.Add("ETB5", "64")
            m_hsPtc.Add("ETB 5", "64")
            m_hsPtc.Add("EDI5", "64")
            m_hsPtc.Add("EDI 5", "64")
            m_hsPtc.Add("FTP", "128")
            m_hsPtc.Add("SMTPPOP3", "256")
            m_hsPtc.Add("EMAIL", "256")
            m_hsPtc.Add("MSEXCH", "512")
            m_hsPtc.Add("IBMLN", "1024")
            m_hsPtc.Add("AFTP", "2048")
            m_hsPtc.Add("FTAM", "4096")
            m_hsPtc.Add("XMODEM", "8192")
            m_hsPtc.Add("XMD", "8192")
            m_hsPtc.Add("KERMIT", "16384")
            m_hsPtc.Add("KMT", "16384")
            m_hsPtc.Add("ASC", "32768")
            m_hsPtc.Add("FEDWIRES", "65536")
            m_hsPtc.Add("FDW", "65536")
            m_hsPtc.Add("HTTP", "131072")
            m_hsPtc.Add("X400", "262144")
            m_hsPtc.Add("MOM", "524288")
            m_hsPtc.Add("EXTERNAL", "1048576")
            m_hsPtc.Add("EXT", "1048576")
            m_hsPtc.Add("BOLERO", "2097152")
            m_hsPtc.Add("BOL", "2097152")
            m_hsPtc.Add("COPYFILE", "4194304")
            m_hsPtc.Add("CPF", "4194304")
            m_hsPtc.Add("UBSXCH", "8388608")
            m_hsPtc.Add("UBS", "8388608")
            m_hsPtc.Add("ODFTP", "16777216")
            m_hsPtc.Add("OFTP", "16777216")
            m_hsPtc.Add("SOAP", "33554432")
            m_hsPtc.Add("SWIFTNET", "67108864")
            m_hsPtc.Add("SWIFT", "67108864")
            m_hsPtc.Add("AS2", "134217728")
            m_hsPtc.Add("EBICS", "268435456")
            m_hsPtc.Add("SFTP", "536870912")
            ' The largest code, 1073741824, is 2 to the power 30 and still fits a 32-bit signed
            ' integer.
            m_hsPtc.Add("PADEF", "1073741824")

            If (Not String.IsNullOrEmpty(p_strNameSpace)) Then
                ' Only the text before the colon is registered as the prefix. The XPath strings
                ' below carry the full prefix with its colon, for example "ns:Assgnmt".
                m_xmlNss.AddNamespace(p_strNameSpace.Substring(0, p_strNameSpace.IndexOf(":")), "urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report")
            End If

            ' Selection des protocole des comptes clients
            m_xpNodes = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "Assgnmt", m_xmlNss)

            ' MoveNext moves to the first Assgnmt under the synthetic root; only that element is
            ' used.
            If (m_xpNodes Is Nothing = False) Then
                m_xpNodes.MoveNext()
                ' Valeurs
                p_strIdMess = m_xpNodes.Current.SelectSingleNode(p_strNameSpace & "MsgId", m_xmlNss).Value
                ' MsgId on the line above is read with SelectSingleNode(...).Value, so a report
                ' without MsgId fails there and is reported with code 29003. The account id is
                ' read with GetTagValue from the path Assgne/Pty/Id/OrgId/Othr/Id, relative to the
                ' Assgnmt node.
                p_strNumCpte = Me.GetTagValue(p_strNameSpace & "Assgne/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Id/" & p_strNameSpace & "OrgId/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", m_xpNodes.Current, m_xmlNss)

                If (String.IsNullOrEmpty(p_strNumCpte)) Then
                    Dim m_rndNumCpte As New Random()
                    ' With no account id, a value made of a leading space followed by a random
                    ' number is used instead. NUMCPTE is then non-empty, and ImplImportFile goes
                    ' on to import the modifications.
                    p_strNumCpte = " " & m_rndNumCpte.Next(m_rndNumCpte.GetHashCode()).ToString()
                    m_rndNumCpte = Nothing
                End If

                ' on insere le RCD
                m_strSQLTemp.Append("INSERT INTO WMASISRFILE (VPNAME,VXNAME,VCNAME,PROTOCOLE,DATE_TIME_REC,IDMESS,NUMCPTE,NBRMODIF,ORIFILE) VALUES (")
                m_strSQLTemp.Append("'")
                ' VPNAME is the current Entity_Name, not a value from the file. Together with the
                ' caller's names and protocol, it must match a WMRIGHTENTITY row for the file to
                ' appear in ImplLstFile.
                m_strSQLTemp.Append(Entity_Name.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(p_strVxName.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(p_strVcName.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                ' The protocol code is appended unquoted, as a number. p_strPtc is matched
                ' case-sensitively against the table keys.
                m_strSQLTemp.Append(m_hsPtc(p_strPtc))
                m_strSQLTemp.Append(",")
                ' {fn now()} is the ODBC escape for the current timestamp, so DATE_TIME_REC comes
                ' from the database clock. ImplLstFile sorts on this column.
                m_strSQLTemp.Append("{fn now()}")
                m_strSQLTemp.Append(",")
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(p_strIdMess.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(p_strNumCpte.Replace("'", "''"))
                ' NBRMODIF 0 and the 'TO_UPDATE' marker are placeholders. The final UPDATE in
                ' ImplImportFile replaces them when it compresses the file.
                m_strSQLTemp.Append("',0, 'TO_UPDATE')")

                p_oCmd.CommandText = m_strSQLTemp.ToString()
                m_strSQLTemp.Remove(0, m_strSQLTemp.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            End If

        Catch ErrComObj As System.Exception


            ' Code 29003 marks this step. When this report reaches the catch in ImplImportFile,
            ' the flag is already set, so that method's 29001 report carries no second stack
            ' trace.
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[" & CStr(29003) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29003) & "]" & ErrComObj.Message)
            End If
        Finally
            m_xpNodes = Nothing
            m_hsPtc = Nothing
            m_strSQLTemp = Nothing
            m_xmlNss = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one modification from a wrapped Mod document. It first inserts a WMASISRMODIF row
    ''' with NBRTRN 0, then one WMASISRTRN row per TxDtls under Mod/TxRprt, then an UPDATE setting
    ''' NBRTRN to the number of rows inserted. Every row carries the parent file's IDMESS and
    ''' NUMCPTE plus the trimmed Mod Id.
    ''' </summary>
    Private Sub m_InsertRCDModAndTrn(ByRef p_oCmd As ADODB.Command _
                                    , ByRef p_objNavXml As XPathNavigator _
                                    , ByVal p_strIdMess As String _
                                    , ByVal p_strNumCpte As String _
                                    , ByVal p_strNameSpace As String)

        Dim m_xpNodes As XPathNodeIterator = Nothing
        ' Counts the TRN inserts for the final UPDATE: three TxDtls give NBRTRN 3, and none give
        ' 0.
        Dim m_intNbrTrn As Integer = 0
        Dim m_strValueOfXmlTag As String = ""
        Dim m_strSQLTemp As New System.Text.StringBuilder("", 1024)
        Dim m_strIdModif As String = ""
        Dim m_DateSignTmp As String = ""
        Dim m_xmlNss As XmlNamespaceManager = New XmlNamespaceManager(p_objNavXml.NameTable)

        Try

            If (Not String.IsNullOrEmpty(p_strNameSpace)) Then
                m_xmlNss.AddNamespace(p_strNameSpace.Substring(0, p_strNameSpace.IndexOf(":")), "urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report")
            End If
            ' Selection des protocole des comptes clients
            m_xpNodes = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "Mod", m_xmlNss)

            If (m_xpNodes Is Nothing = False) Then
                ' Only the first Mod of the document is read, which is the one ImplImportFile
                ' wrapped. Its Id is trimmed before use as IDMODIF, and a Mod without an Id fails
                ' with code 29004.
                m_xpNodes.MoveNext()
                'Recuperation du IDMODIF 
                m_strIdModif = m_xpNodes.Current.SelectSingleNode(p_strNameSpace & "Id", m_xmlNss).Value.Trim()
                ' on insere le RCDMODIF
                m_strSQLTemp.Append("INSERT INTO WMASISRMODIF (IDMESS, NUMCPTE, IDMODIF, ORINAME, ORIBIC, ORIIBAN, MODNAME, MODBIC, MODIBAN, REFMANDAT, NBRTRN, DATESIGN) VALUES (")

                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(p_strIdMess.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(p_strNumCpte.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(m_strIdModif.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                m_strSQLTemp.Append("'")
                ' The column list of the INSERT is fixed, so every value below must be appended in
                ' the same order as the columns it names.
                m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Nm", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                m_strSQLTemp.Append("',")

                m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Agt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BICFI", m_xpNodes.Current, m_xmlNss)

                ' The agent BIC may be carried as BICFI or as BIC. BICFI is tried first, and BIC
                ' only when that is empty; the updated agent below uses the same fallback.
                If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                    m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Agt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BIC", m_xpNodes.Current, m_xmlNss)
                End If

                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(m_strValueOfXmlTag.Replace("'", "''"))
                m_strSQLTemp.Append("',")
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Acct/" & p_strNameSpace & "IBAN", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                m_strSQLTemp.Append("',")

                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Nm", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                m_strSQLTemp.Append("',")


                '----------------------------------------

                m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Agt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BICFI", m_xpNodes.Current, m_xmlNss)

                If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                    m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Agt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BIC", m_xpNodes.Current, m_xmlNss)
                End If

                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(m_strValueOfXmlTag.Replace("'", "''"))
                m_strSQLTemp.Append("',")

                '----------------------------------------

                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Acct/" & p_strNameSpace & "IBAN", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                m_strSQLTemp.Append("',")
                '-------------------------------------------------
                m_strSQLTemp.Append("'")
                m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "AcctSwtchngRef/" & p_strNameSpace & "AcctSwtchngId", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                m_strSQLTemp.Append("',")
                ' NBRTRN is inserted as 0 and corrected after the TRN loop, because the count is
                ' only known once every TxDtls has been inserted.
                m_strSQLTemp.Append("0,")

                m_DateSignTmp = Me.GetTagValue(p_strNameSpace & "AcctSwtchngRef/" & p_strNameSpace & "DtOfSgntr", m_xpNodes.Current, m_xmlNss)

                ' A missing signature date stores SQL NULL. Otherwise the text is placed in an
                ' ODBC timestamp escape with midnight appended, so a date string D becomes {ts 'D
                ' 00:00:00'}, and the file must give the date in the year-month-day form that
                ' escape expects.
                If (String.IsNullOrEmpty(m_DateSignTmp)) Then
                    m_strSQLTemp.Append("null")
                Else
                    m_strSQLTemp.Append("{ts '")
                    m_strSQLTemp.Append(m_DateSignTmp.Replace("'", "''"))
                    m_strSQLTemp.Append(" 00:00:00'}")
                End If

                m_strSQLTemp.Append(")")

                p_oCmd.CommandText = m_strSQLTemp.ToString()
                m_strSQLTemp.Remove(0, m_strSQLTemp.Length)

                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                m_xpNodes = Nothing
                'on insere les TRN
                m_xpNodes = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "Mod/" & p_strNameSpace & "TxRprt/" & p_strNameSpace & "TxDtls", m_xmlNss)

                ' Transactions are selected by absolute path from the synthetic root. MoveNext
                ' returns False when there are none, so a Mod without TxRprt still gets its row,
                ' with NBRTRN 0.
                Do While m_xpNodes.MoveNext()
                    '----------------------------------------
                    m_strSQLTemp.Append("INSERT INTO WMASISRTRN (IDMESS, NUMCPTE, IDMODIF, TRNTYPE, TRNREF, TRNNAME, TRNIDICS, TRNIBAN, TRNBIC, TRNMOTIF, TRNREFMANDAT) VALUES (")

                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(p_strIdMess.Replace("'", "''"))
                    m_strSQLTemp.Append("',")
                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(p_strNumCpte.Replace("'", "''"))
                    m_strSQLTemp.Append("',")
                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(m_strIdModif.Replace("'", "''"))
                    m_strSQLTemp.Append("',")
                    m_strSQLTemp.Append("'")
                    ' TRNTYPE takes the SubFmlyCd of the bank transaction code, and TRNREF takes
                    ' the EndToEndId.
                    m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "BkTxCd/" & p_strNameSpace & "Domn/" & p_strNameSpace & "Fmly/" & p_strNameSpace & "SubFmlyCd", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                    m_strSQLTemp.Append("',")
                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "Refs/" & p_strNameSpace & "EndToEndId", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                    m_strSQLTemp.Append("',")

                    m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "Dbtr/" & p_strNameSpace & "Nm", m_xpNodes.Current, m_xmlNss)

                    ' The name comes from the debtor when present, otherwise from the creditor.
                    If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                        m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "Cdtr/" & p_strNameSpace & "Nm", m_xpNodes.Current, m_xmlNss)
                    End If

                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(m_strValueOfXmlTag.Replace("'", "''"))
                    m_strSQLTemp.Append("',")

                    m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "Dbtr/" & p_strNameSpace & "Id/" & p_strNameSpace & "OrgId/" & p_strNameSpace & "AnyBIC", m_xpNodes.Current, m_xmlNss)

                    ' The identifier is the first non-empty value in this order: debtor AnyBIC,
                    ' then debtor OrgId Othr Id, then creditor PrvtId Othr Id.
                    If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                        m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "Dbtr/" & p_strNameSpace & "Id/" & p_strNameSpace & "OrgId/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", m_xpNodes.Current, m_xmlNss)
                    End If

                    If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                        m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "Cdtr/" & p_strNameSpace & "Id/" & p_strNameSpace & "PrvtId/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", m_xpNodes.Current, m_xmlNss)
                    End If

                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(m_strValueOfXmlTag.Replace("'", "''"))
                    m_strSQLTemp.Append("',")
                    'On formate une IBAN

                    m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "DbtrAcct/" & p_strNameSpace & "Id/" & p_strNameSpace & "IBAN", m_xpNodes.Current, m_xmlNss)

                    ' The account is the first non-empty value in this order: debtor IBAN, then
                    ' debtor account Othr Id, then creditor IBAN.
                    If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                        m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "DbtrAcct/" & p_strNameSpace & "Id/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", m_xpNodes.Current, m_xmlNss)
                    End If

                    If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                        m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdPties/" & p_strNameSpace & "CdtrAcct/" & p_strNameSpace & "Id/" & p_strNameSpace & "IBAN", m_xpNodes.Current, m_xmlNss)
                    End If

                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(m_strValueOfXmlTag.Replace("'", "''"))
                    m_strSQLTemp.Append("',")

                    m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdAgts/" & p_strNameSpace & "DbtrAgt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BICFI", m_xpNodes.Current, m_xmlNss)

                    ' The BIC comes from the debtor agent's BICFI first, otherwise from the
                    ' creditor agent's BICFI.
                    If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                        m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RltdAgts/" & p_strNameSpace & "CdtrAgt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BICFI", m_xpNodes.Current, m_xmlNss)
                    End If

                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(m_strValueOfXmlTag.Replace("'", "''"))
                    m_strSQLTemp.Append("',")

                    m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RmtInf/" & p_strNameSpace & "Ustrd", m_xpNodes.Current, m_xmlNss)

                    ' The reason text is the unstructured remittance first, otherwise the
                    ' structured creditor reference.
                    If (String.IsNullOrEmpty(m_strValueOfXmlTag)) Then
                        m_strValueOfXmlTag = Me.GetTagValue(p_strNameSpace & "RmtInf/" & p_strNameSpace & "Strd/" & p_strNameSpace & "CdtrRefInf/" & p_strNameSpace & "Ref", m_xpNodes.Current, m_xmlNss)
                    End If

                    m_strSQLTemp.Append("'")
                    m_strSQLTemp.Append(m_strValueOfXmlTag.Replace("'", "''"))
                    m_strSQLTemp.Append("',")
                    m_strSQLTemp.Append("'")
                    ' The mandate id from Refs/MndtId closes the value list; unlike most columns
                    ' above, it has no fallback.
                    m_strSQLTemp.Append(Me.GetTagValue(p_strNameSpace & "Refs/" & p_strNameSpace & "MndtId", m_xpNodes.Current, m_xmlNss).Replace("'", "''"))
                    m_strSQLTemp.Append("')")

                    p_oCmd.CommandText = m_strSQLTemp.ToString()
                    m_strSQLTemp.Remove(0, m_strSQLTemp.Length)

                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    'incrémentation du nombre du trn
                    m_intNbrTrn = m_intNbrTrn + 1
                    '----------------------------------------

                Loop

                'On fait un update avec le nbr TRN
                m_strSQLTemp.Append("UPDATE WMASISRMODIF SET NBRTRN = ")
                ' The UPDATE targets the modification row by all three keys, so two Mods with
                ' different Ids under the same file keep separate counts.
                m_strSQLTemp.Append(m_intNbrTrn)
                m_strSQLTemp.Append(" WHERE ")
                m_strSQLTemp.Append("IDMESS = '")
                m_strSQLTemp.Append(p_strIdMess.Replace("'", "''"))
                m_strSQLTemp.Append("' ")
                m_strSQLTemp.Append(" AND NUMCPTE = '")
                m_strSQLTemp.Append(p_strNumCpte.Replace("'", "''"))
                m_strSQLTemp.Append("' ")
                m_strSQLTemp.Append(" AND IDMODIF = '")
                m_strSQLTemp.Append(m_strIdModif.Replace("'", "''"))
                m_strSQLTemp.Append("' ")

                p_oCmd.CommandText = m_strSQLTemp.ToString()
                m_strSQLTemp.Remove(0, m_strSQLTemp.Length)

                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


                m_xpNodes = Nothing

            End If

        Catch ErrComObj As System.Exception


            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                ' Code 29004 marks failures while writing a modification or its transactions.
                RaiseComException("[" & CStr(29004) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29004) & "]" & ErrComObj.Message)
            End If
        Finally
            m_xpNodes = Nothing
            m_strSQLTemp = Nothing
            m_strIdModif = Nothing
            m_DateSignTmp = Nothing
            m_strValueOfXmlTag = Nothing
            m_xmlNss = Nothing
        End Try
    End Sub
    'UnGzip du fichier
    Private Sub m_UnGzip(ByVal p_strData As String)
        Dim m_objfi As System.IO.FileInfo = New FileInfo("c:\TEST.gz")

        Dim m_objFilestream As FileStream = m_objfi.OpenWrite

        Dim toDecompressAsStream As Byte() = System.Convert.FromBase64String(p_strData)

        m_objFilestream.Write(toDecompressAsStream, 0, toDecompressAsStream.GetLength(0))

        m_objFilestream.Close()

        ' decompression du fichier original (version compresser)
        Using m_objfiInp As System.IO.FileStream = m_objfi.OpenRead

            Dim fn As String = m_objfi.FullName
            Dim m_strOutPutFile As String = fn.Remove(fn.Length - m_objfi.Extension.Length)

            Using m_objfiOut As System.IO.FileStream = System.IO.File.Create(m_strOutPutFile)

                Using m_objfiGzipStreamDecompress As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(m_objfiInp, System.IO.Compression.CompressionMode.Decompress)
                    m_objfiGzipStreamDecompress.CopyTo(m_objfiOut)

                End Using
            End Using
        End Using

    End Sub
    ' Méthode qui retourne les champs a copier
    ' ************************************************************************************************
    Private Sub m_GetField(ByRef p_objField As Hashtable _
                           , ByVal p_strDataType As String _
                           , ByVal p_strIdModel As String _
                           , ByRef p_strXml As StringBuilder _
                           , ByRef p_strField As StringBuilder _
                           , Optional ByRef p_oCmd As ADODB.Command = Nothing)
        ' ---------------------------------------------------------------------------------------

        ' -----------------------------------------------------------------------------------
        ' type de message
        ' -----------------------------------------------------------------------------------

        If (String.Compare(p_strDataType, "RCDFILE") = 0) Then

            ' For the given data type, m_GetField appends one <item i=id/> per column to p_strXml,
            ' adds column-name-to-id pairs to p_objField, and appends the matching select list to
            ' p_strField. Output is produced only when p_strIdModel is Nothing or "0", or when no
            ' command is given; any other model adds nothing. Each list function passes "0" and
            ' its command.
            If (p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse (p_oCmd Is Nothing)) Then

                ' The items announce the column order to the client, which differs from the select
                ' order below. Every <col> in a row carries its id, so consumers match columns by
                ' id rather than by position.
                p_strXml.Append("<item i=""5005""/>")
                p_strXml.Append("<item i=""5000""/>")
                p_strXml.Append("<item i=""5003""/>")
                p_strXml.Append("<item i=""5001""/>")
                p_strXml.Append("<item i=""5002""/>")

                p_strXml.Append("<item i=""5006""/>")
                p_strXml.Append("<item i=""5004""/>")
                p_strXml.Append("<item i=""5007""/>")

                '----------------------------------------------------------------------------------------------------------------------

                p_objField.Add("IDMESS", "5005")
                ' Hashtable.Add throws on a repeated key, so each call needs an empty map; each
                ' list function passes a new one.
                p_objField.Add("VPNAME", "5000")
                p_objField.Add("PROTOCOLE", "5003")
                p_objField.Add("VXNAME", "5001")
                p_objField.Add("VCNAME", "5002")

                p_objField.Add("NUMCPTE", "5006")
                ' This key must match the selected column name exactly, because the list loop
                ' looks up the id by that name.
                p_objField.Add("DATE_TIME_REC", "5004")
                p_objField.Add("NBRMODIF", "5007")

                '----------------------------------------------------------------------------------------------------------------------

                p_strField.Append("WMASISRFILE.VPNAME,WMASISRFILE.VXNAME,WMASISRFILE.VCNAME,WMASISRFILE.PROTOCOLE,WMASISRFILE.DATE_TIME_REC,WMASISRFILE.IDMESS,WMASISRFILE.NUMCPTE,WMASISRFILE.NBRMODIF")

            End If

        ElseIf (String.Compare(p_strDataType, "RCDMODIF") = 0) Then
            ' Modification fields, shown by ImplLstMod, which joins WMASISRMODIF to its file row.
            If (p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse (p_oCmd Is Nothing)) Then

                p_strXml.Append("<item i=""5008""/>")
                p_strXml.Append("<item i=""5009""/>")
                p_strXml.Append("<item i=""5010""/>")
                p_strXml.Append("<item i=""5011""/>")
                p_strXml.Append("<item i=""5012""/>")
                p_strXml.Append("<item i=""5013""/>")
                p_strXml.Append("<item i=""5014""/>")
                p_strXml.Append("<item i=""5015""/>")
                p_strXml.Append("<item i=""5017""/>")
                p_strXml.Append("<item i=""5016""/>")


                p_objField.Add("IDMODIF", "5008")
                p_objField.Add("ORINAME", "5009")
                p_objField.Add("ORIBIC", "5010")
                p_objField.Add("ORIIBAN", "5011")
                p_objField.Add("MODNAME", "5012")
                p_objField.Add("MODBIC", "5013")
                p_objField.Add("MODIBAN", "5014")
                p_objField.Add("REFMANDAT", "5015")
                ' DATESIGN is announced before NBRTRN here while the select list has NBRTRN first,
                ' so only the ids tie each column to its header.
                p_objField.Add("DATESIGN", "5017")
                p_objField.Add("NBRTRN", "5016")

                p_strField.Append(" WMASISRMODIF.IDMODIF, WMASISRMODIF.ORINAME, WMASISRMODIF.ORIBIC, WMASISRMODIF.ORIIBAN, WMASISRMODIF.MODNAME, WMASISRMODIF.MODBIC, WMASISRMODIF.MODIBAN, WMASISRMODIF.REFMANDAT, WMASISRMODIF.NBRTRN, WMASISRMODIF.DATESIGN ")

            End If
        ElseIf (String.Compare(p_strDataType, "RCDTRN") = 0) Then
            If (p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse (p_oCmd Is Nothing)) Then

                p_strXml.Append("<item i=""5018""/>")
                p_strXml.Append("<item i=""5019""/>")
                p_strXml.Append("<item i=""5020""/>")
                p_strXml.Append("<item i=""5021""/>")
                p_strXml.Append("<item i=""5022""/>")
                p_strXml.Append("<item i=""5023""/>")
                p_strXml.Append("<item i=""5024""/>")
                p_strXml.Append("<item i=""5026""/>")
                p_strXml.Append("<item i=""5025""/>")

                ' IDMODIF reuses a column name from the RCDMODIF branch with a different id. Only
                ' one branch runs per call, so the map never holds both.
                p_objField.Add("IDMODIF", "5018")
                p_objField.Add("TRNTYPE", "5019")
                p_objField.Add("TRNREF", "5020")
                p_objField.Add("TRNNAME", "5021")
                p_objField.Add("TRNIDICS", "5022")
                p_objField.Add("TRNIBAN", "5023")
                p_objField.Add("TRNBIC", "5024")
                p_objField.Add("TRNMOTIF", "5026")
                p_objField.Add("TRNREFMANDAT", "5025")

                ' TRNREFMANDAT comes before TRNMOTIF in this select list, the reverse of the item
                ' order above.
                p_strField.Append(" WMASISRTRN.IDMODIF, WMASISRTRN.TRNTYPE, WMASISRTRN.TRNREF, WMASISRTRN.TRNNAME, WMASISRTRN.TRNIDICS, WMASISRTRN.TRNIBAN, WMASISRTRN.TRNBIC, WMASISRTRN.TRNREFMANDAT, WMASISRTRN.TRNMOTIF ")

            End If
            '-------------------------------Les nouveaux champs pour les prelevements des beneficiaires-------------------------------------------------------
        ElseIf (String.Compare(p_strDataType, "RCDMODIFBENEF") = 0) Then
            If (p_strIdModel Is Nothing OrElse String.Compare(p_strIdModel, "0") = 0 OrElse (p_oCmd Is Nothing)) Then

                p_strXml.Append("<item i=""5218""/>")
                p_strXml.Append("<item i=""5216""/>")
                p_strXml.Append("<item i=""5208""/>")
                p_strXml.Append("<item i=""5209""/>")
                p_strXml.Append("<item i=""5210""/>")
                p_strXml.Append("<item i=""5211""/>")
                p_strXml.Append("<item i=""5212""/>")
                p_strXml.Append("<item i=""5213""/>")
                p_strXml.Append("<item i=""5214""/>")
                p_strXml.Append("<item i=""5215""/>")
                p_strXml.Append("<item i=""5217""/>")

                ' This set adds IDMESS and DATE_TIME_REC and has no NBRTRN. ImplLstModBenef
                ' reformats both DATE_TIME_REC and DATESIGN.
                p_objField.Add("IDMESS", "5218")
                p_objField.Add("DATE_TIME_REC", "5216")
                p_objField.Add("IDMODIF", "5208")
                p_objField.Add("ORINAME", "5209")
                p_objField.Add("ORIBIC", "5210")
                p_objField.Add("ORIIBAN", "5211")
                p_objField.Add("MODNAME", "5212")
                p_objField.Add("MODBIC", "5213")
                p_objField.Add("MODIBAN", "5214")
                p_objField.Add("REFMANDAT", "5215")
                p_objField.Add("DATESIGN", "5217")

                ' Columns come from BENEF_ASISR alone; neither this branch nor ImplLstModBenef
                ' joins the rights tables.
                p_strField.Append(" BENEF_ASISR.IDMESS, BENEF_ASISR.DATE_TIME_REC, BENEF_ASISR.IDMODIF, BENEF_ASISR.ORINAME, BENEF_ASISR.ORIBIC, BENEF_ASISR.ORIIBAN, BENEF_ASISR.MODNAME, BENEF_ASISR.MODBIC, BENEF_ASISR.MODIBAN, BENEF_ASISR.REFMANDAT, BENEF_ASISR.DATESIGN ")

            End If

        End If
    End Sub

    ' ************************************************************************************************
    ' Nom	    : ImplLstMod
    ' Objet	    : Méthode permettant de récuperer la liste des modifications
    ' Entrées	: 
    ' Sorties	      :
    ' ************************************************************************************************
    Public Function ImplLstMod(ByVal p_strSqlWhere As String, _
                                ByVal p_strCurrentPage As String, _
                                ByVal p_strPageSize As String) As String


        ' Dim variables techniques
        Dim m_strXml As StringBuilder = New StringBuilder("", 4096)
        Dim m_objField As Hashtable = New Hashtable(12)
        Dim m_strField As StringBuilder = New StringBuilder("", 256)
        Dim m_strSQLCount As New StringBuilder("", 1024)
        Dim m_strSQLQuery As New StringBuilder("", 1024)
        Dim m_oCn As New ADODB.Connection()
        Dim m_oCmd As New ADODB.Command()
        Dim m_oRs As ADODB.Recordset = Nothing
        Dim m_strTest As StringBuilder = New StringBuilder("", 512)

        ' ImplLstMod follows the same steps as ImplLstFile but joins WMASISRMODIF to its file row
        ' on IDMESS and NUMCPTE. It returns rows in <lstmod>, reformats DATESIGN instead of
        ' DATE_TIME_REC, orders by IDMODIF descending, and never adds a <config> block.
        ImplLstMod = ""

        Try

            ' Initialisations
            InitCommand(m_oCmd, True)

            ' Ouverture avec la premiere connexion
            m_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseServer
            m_oCn.Open(Dsn_Fi)
            InitConnection(m_oCn)

            m_oCmd.ActiveConnection = m_oCn

            '----------------------------------------------------------------------------------------------------------

            '------------------------------------------------------------------PAGINATION------------------------------------------------------------------
            m_strSQLCount.Append(" select count(*) AS NUMELMNT from WMASISRFILE,WMASISRMODIF,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = ")
            m_strSQLCount.Append("'")
            m_strSQLCount.Append(If(User_Name, "").Replace("'", "''"))
            m_strSQLCount.Append("' ) T WHERE ")
            m_strSQLCount.Append(" WMRIGHTENTITY.VPNAME = WMASISRFILE.VPNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.VXNAME = WMASISRFILE.VXNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.VCNAME = WMASISRFILE.VCNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMASISRFILE.PROTOCOLE")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            ' Modifications are visible only through their parent file, so the rights filter on
            ' WMASISRFILE applies to them too. p_strSqlWhere follows this condition and again must
            ' be empty or begin with AND.
            m_strSQLCount.Append(" AND WMASISRFILE.IDMESS = WMASISRMODIF.IDMESS AND WMASISRFILE.NUMCPTE = WMASISRMODIF.NUMCPTE")

            m_strSQLCount.Append(p_strSqlWhere)
            m_strXml.Append("<lstfield>")

            ' Méthode qui retourne les champs a copier 
            m_GetField(m_objField, "RCDMODIF", "0", m_strXml, m_strField, m_oCmd)
            m_strXml.Append("</lstfield>")
            '------------------------------------------------------------------FIN PAGINATION----------------------------------------------------------------

            '------------------------------------------------------------------DEBUT DE LA GRANDE REQUETE -------------------------------------------
            m_strSQLQuery.Append(" select ")
            'ajout du texte récuperer par le type de message model
            m_strSQLQuery.Append(m_strField.ToString())
            m_strSQLQuery.Append("  from WMASISRFILE,WMASISRMODIF,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = ")
            m_strSQLQuery.Append("'")
            m_strSQLQuery.Append(If(User_Name, "").Replace("'", "''"))
            m_strSQLQuery.Append("' ) T WHERE ")
            m_strSQLQuery.Append(" WMRIGHTENTITY.VPNAME = WMASISRFILE.VPNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMASISRFILE.VXNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMASISRFILE.VCNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMASISRFILE.PROTOCOLE")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSQLQuery.Append(" AND WMASISRFILE.IDMESS = WMASISRMODIF.IDMESS AND WMASISRFILE.NUMCPTE = WMASISRMODIF.NUMCPTE")


            m_strSQLQuery.Append(p_strSqlWhere)
            m_strSQLQuery.Append(" ORDER BY  WMASISRMODIF.IDMODIF DESC ")

            '--------------------------------------------------------Calcul de la requete pagination-----------------------------------------
            If String.Compare(p_strPageSize, "1") <> 0 Then
                ' As in ImplLstFile, a page size of "1" drops the pagination block.
                m_strXml.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, m_strSQLCount.ToString(), m_oCmd, ""))
            End If
            '-------------------------------------------------------recuperation du count de la requete principale ----------------------------------------

            ' Etape 4 : Traitement de la requête principale
            m_oCmd.CommandText = Me.LimitSql(m_strSQLQuery.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

            'Reinitialisation du chaine
            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

            ' Runs the paged query from LimitSql; the loop below skips the SQLROWNUM column again.
            m_oRs = m_oCmd.Execute()

            Dim i As Integer
            'Ajouter l'enregistrement auquel le pointeur est positionné dans numpageN

            If (Not m_oRs.EOF) Then

                m_strXml.Append("<lstmod>")

                While Not m_oRs.EOF

                    m_strXml.Append("<row>")
                    For i = 0 To m_oRs.Fields.Count - 1


                        'mettre la date dans le format requis en fonction de la locale machine
                        If String.Compare(m_oRs.Fields(i).Name, "DATESIGN") = 0 Then
                            ' A NULL signature date, which the import stores when the file has no
                            ' DtOfSgntr, yields an empty column.
                            If (m_oRs.Fields(i).Value Is DBNull.Value) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append("]]></col>")
                            ElseIf (GetThreadLocale() = 1033) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            Else
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            End If
                        ElseIf String.Compare(m_oRs.Fields(i).Name, "SQLROWNUM") <> 0 Then

                            m_strXml.Append("<col i=""")
                            m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                            m_strXml.Append("""><![CDATA[")
                            m_strXml.Append(m_oRs.Fields(i).Value.ToString())
                            m_strXml.Append("]]></col>")

                        End If

                    Next i

                    m_strXml.Append("</row>")

                    m_oRs.MoveNext()
                End While

                '------------------------------------------------------------------------------------------------------------------------                
                m_strXml.Append("</lstmod>")
            End If

            m_oRs.Close()
            m_oRs = Nothing

            '------------------------------------------------------------------FIN DE LA GRANDE REQUETE----------------------------------------------

            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            ImplLstMod = m_strXml.ToString()

        Catch ErrComObj As System.Exception


            FreeDbContext(m_oRs, m_oCmd, m_oCn, 0)

            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                ' Code 29005 marks failures of the modification list.
                RaiseComException("[" & CStr(29005) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29005) & "]" & ErrComObj.Message)
            End If

        Finally
            m_strSQLCount = Nothing
            m_strSQLQuery = Nothing
            m_objField = Nothing
            m_strField = Nothing
        End Try
    End Function

    Public Function ImplLstTrn(ByVal p_strSqlWhere As String, _
                                ByVal p_strCurrentPage As String, _
                                ByVal p_strPageSize As String) As String


        ' Dim variables techniques
        Dim m_strXml As StringBuilder = New StringBuilder("", 4096)
        Dim m_objField As Hashtable = New Hashtable(12)
        Dim m_strField As StringBuilder = New StringBuilder("", 256)
        Dim m_strSQLCount As New StringBuilder("", 1024)
        Dim m_strSQLQuery As New StringBuilder("", 1024)
        Dim m_oCn As New ADODB.Connection()
        Dim m_oCmd As New ADODB.Command()
        Dim m_oRs As ADODB.Recordset = Nothing
        Dim m_strTest As StringBuilder = New StringBuilder("", 512)

        ' ImplLstTrn lists WMASISRTRN rows joined to their file row, wraps them in <lsttrn>, and
        ' orders them by IDMODIF descending. Unlike ImplLstFile and ImplLstMod, it always writes
        ' the pagination block, even for a page size of "1".
        ImplLstTrn = ""

        Try

            ' Initialisations
            InitCommand(m_oCmd, True)

            ' Ouverture avec la premiere connexion
            m_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseServer

            m_oCn.Open(Dsn_Fi)
            InitConnection(m_oCn)

            m_oCmd.ActiveConnection = m_oCn

            '------------------------------------------------------------------PAGINATION------------------------------------------------------------------
            m_strSQLCount.Append(" select count(*) AS NUMELMNT from WMASISRFILE,WMASISRTRN,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = ")
            m_strSQLCount.Append("'")
            m_strSQLCount.Append(If(User_Name, "").Replace("'", "''"))
            m_strSQLCount.Append("' ) T WHERE ")
            m_strSQLCount.Append(" WMRIGHTENTITY.VPNAME = WMASISRFILE.VPNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.VXNAME = WMASISRFILE.VXNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.VCNAME = WMASISRFILE.VCNAME")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMASISRFILE.PROTOCOLE")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSQLCount.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            ' Transactions are tied to their file only by IDMESS and NUMCPTE, so the rights filter
            ' on the parent file decides which transactions are shown.
            m_strSQLCount.Append(" AND WMASISRFILE.IDMESS = WMASISRTRN.IDMESS AND WMASISRFILE.NUMCPTE = WMASISRTRN.NUMCPTE")
            m_strSQLCount.Append(p_strSqlWhere)
            m_strXml.Append("<lstfield>")

            ' Méthode qui retourne les champs a copier 
            m_GetField(m_objField, "RCDTRN", "0", m_strXml, m_strField, m_oCmd)
            m_strXml.Append("</lstfield>")
            '------------------------------------------------------------------FIN PAGINATION----------------------------------------------------------------

            '------------------------------------------------------------------DEBUT DE LA GRANDE REQUETE -------------------------------------------
            m_strSQLQuery.Append(" select ")
            'ajout du texte récuperer par le type de message model
            m_strSQLQuery.Append(m_strField.ToString())
            m_strSQLQuery.Append("  from WMASISRFILE,WMASISRTRN,WMRIGHTENTITY,( SELECT WMREID FROM WMRIGHTUSER WHERE VUNAME = ")
            m_strSQLQuery.Append("'")
            m_strSQLQuery.Append(If(User_Name, "").Replace("'", "''"))
            m_strSQLQuery.Append("' ) T WHERE ")
            m_strSQLQuery.Append(" WMRIGHTENTITY.VPNAME = WMASISRFILE.VPNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.VXNAME = WMASISRFILE.VXNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.VCNAME = WMASISRFILE.VCNAME")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.PROTOCOLE = WMASISRFILE.PROTOCOLE")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.CONTRACTMODE = 0")
            m_strSQLQuery.Append(" AND WMRIGHTENTITY.WMREID = T.WMREID ")
            m_strSQLQuery.Append(" AND WMASISRFILE.IDMESS = WMASISRTRN.IDMESS AND WMASISRFILE.NUMCPTE = WMASISRTRN.NUMCPTE")

            m_strSQLQuery.Append(p_strSqlWhere)
            m_strSQLQuery.Append(" ORDER BY  WMASISRTRN.IDMODIF DESC ")

            '--------------------------------------------------------Calcul de la requete pagination-----------------------------------------
            m_strXml.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, m_strSQLCount.ToString(), m_oCmd, ""))
            '-------------------------------------------------------recuperation du count de la requete principale ----------------------------------------

            ' Etape 4 : Traitement de la requête principale
            m_oCmd.CommandText = Me.LimitSql(m_strSQLQuery.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

            'Reinitialisation du chaine
            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

            m_oRs = m_oCmd.Execute()

            Dim i As Integer
            'Ajouter l'enregistrement auquel le pointeur est positionné dans numpageN

            If (Not m_oRs.EOF) Then

                m_strXml.Append("<lsttrn>")

                While Not m_oRs.EOF

                    m_strXml.Append("<row>")


                    For i = 0 To m_oRs.Fields.Count - 1

                        'mettre la date dans le format requis en fonction de la locale machine
                        If String.Compare(m_oRs.Fields(i).Name, "DATESIGN") = 0 Then

                            If (m_oRs.Fields(i).Value Is DBNull.Value) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append("]]></col>")
                            ElseIf (GetThreadLocale() = 1033) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            Else
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            End If
                        ElseIf String.Compare(m_oRs.Fields(i).Name, "SQLROWNUM") <> 0 Then
                            m_strXml.Append("<col i=""")
                            m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                            m_strXml.Append("""><![CDATA[")
                            m_strXml.Append(m_oRs.Fields(i).Value.ToString())
                            m_strXml.Append("]]></col>")
                        End If

                    Next i

                    m_strXml.Append("</row>")

                    m_oRs.MoveNext()
                End While

                '------------------------------------------------------------------------------------------------------------------------                
                m_strXml.Append("</lsttrn>")
            End If

            m_oRs.Close()
            m_oRs = Nothing


            '------------------------------------------------------------------FIN DE LA GRANDE REQUETE----------------------------------------------

            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            ImplLstTrn = m_strXml.ToString()

        Catch ErrComObj As System.Exception


            FreeDbContext(m_oRs, m_oCmd, m_oCn, 0)

            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                ' Code 29006 marks failures of the transaction list.
                RaiseComException("[" & CStr(29006) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29006) & "]" & ErrComObj.Message)
            End If

        Finally
            m_strSQLCount = Nothing
            m_strSQLQuery = Nothing
            m_objField = Nothing
            m_strField = Nothing
        End Try
    End Function

    '=================================================================================================================================
    Public Function ImplLstModBenef(ByVal p_strSqlWhere As String, _
                                ByVal p_strCurrentPage As String, _
                                ByVal p_strPageSize As String) As String


        ' Dim variables techniques
        Dim m_strXml As StringBuilder = New StringBuilder("", 4096)
        Dim m_objField As Hashtable = New Hashtable(12)
        Dim m_strField As StringBuilder = New StringBuilder("", 256)
        Dim m_strSQLCount As New StringBuilder("", 1024)
        Dim m_strSQLQuery As New StringBuilder("", 1024)
        Dim m_oCn As New ADODB.Connection()
        Dim m_oCmd As New ADODB.Command()
        Dim m_oRs As ADODB.Recordset = Nothing
        Dim m_strTest As StringBuilder = New StringBuilder("", 512)

        ' ImplLstModBenef reads BENEF_ASISR alone, with no rights join. It wraps rows in <lstmod>
        ' like ImplLstMod, orders them by IDMESS descending, and always writes the pagination
        ' block.
        ImplLstModBenef = ""

        Try

            ' Initialisations
            InitCommand(m_oCmd, True)

            ' Ouverture avec la premiere connexion
            m_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseServer

            m_oCn.Open(Dsn_Fi)
            InitConnection(m_oCn)

            m_oCmd.ActiveConnection = m_oCn

            '------------------------------------------------------------------PAGINATION------------------------------------------------------------------
            m_strSQLCount.Append(" select count(*) AS NUMELMNT FROM BENEF_ASISR WHERE ")
            ' Here the caller's filter follows WHERE directly, so it must be a complete condition
            ' with no leading AND; an empty filter leaves WHERE with nothing after it. The same
            ' text goes into the main query, so count and page agree.
            m_strSQLCount.Append(p_strSqlWhere)
            m_strXml.Append("<lstfield>")

            ' Méthode qui retourne les champs a copier 
            m_GetField(m_objField, "RCDMODIFBENEF", "0", m_strXml, m_strField, m_oCmd)
            m_strXml.Append("</lstfield>")
            '------------------------------------------------------------------FIN PAGINATION----------------------------------------------------------------

            '------------------------------------------------------------------DEBUT DE LA GRANDE REQUETE -------------------------------------------
            m_strSQLQuery.Append(" select ")
            'ajout du texte récuperer par le type de message model
            m_strSQLQuery.Append(m_strField.ToString())
            m_strSQLQuery.Append("  FROM BENEF_ASISR WHERE ")
            m_strSQLQuery.Append(p_strSqlWhere)
            m_strSQLQuery.Append(" ORDER BY BENEF_ASISR.IDMESS DESC ")

            '--------------------------------------------------------Calcul de la requete pagination-----------------------------------------
            m_strXml.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, m_strSQLCount.ToString(), m_oCmd, ""))
            '-------------------------------------------------------recuperation du count de la requete principale ----------------------------------------

            ' Etape 4 : Traitement de la requête principale
            m_oCmd.CommandText = Me.LimitSql(m_strSQLQuery.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

            'Reinitialisation du chaine
            m_strSQLQuery.Remove(0, m_strSQLQuery.Length)

            m_oRs = m_oCmd.Execute()

            Dim i As Integer
            'Ajouter l'enregistrement auquel le pointeur est positionné dans numpageN

            If (Not m_oRs.EOF) Then

                m_strXml.Append("<lstmod>")

                While Not m_oRs.EOF

                    m_strXml.Append("<row>")
                    For i = 0 To m_oRs.Fields.Count - 1


                        'mettre la date dans le format requis en fonction de la locale machine
                        If String.Compare(m_oRs.Fields(i).Name, "DATESIGN") = 0 Then
                            If (m_oRs.Fields(i).Value Is DBNull.Value) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append("]]></col>")
                            ElseIf (GetThreadLocale() = 1033) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            Else
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            End If
                        ElseIf String.Compare(m_oRs.Fields(i).Name, "DATE_TIME_REC") = 0 Then
                            If (m_oRs.Fields(i).Value Is DBNull.Value) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append("]]></col>")
                            ElseIf (GetThreadLocale() = 1033) Then
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("MM/dd/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            Else
                                m_strXml.Append("<col i=""")
                                m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                                m_strXml.Append("""><![CDATA[")
                                m_strXml.Append(Date.Parse(m_oRs.Fields(i).Value.ToString()).ToString("dd/MM/yyyy HH:mm:ss"))
                                m_strXml.Append("]]></col>")
                            End If
                        ElseIf String.Compare(m_oRs.Fields(i).Name, "SQLROWNUM") <> 0 Then

                            m_strXml.Append("<col i=""")
                            m_strXml.Append(m_objField(m_oRs.Fields(i).Name))
                            m_strXml.Append("""><![CDATA[")
                            m_strXml.Append(m_oRs.Fields(i).Value.ToString())
                            m_strXml.Append("]]></col>")

                        End If

                    Next i

                    m_strXml.Append("</row>")

                    m_oRs.MoveNext()
                End While

                '------------------------------------------------------------------------------------------------------------------------                
                m_strXml.Append("</lstmod>")
            End If

            m_oRs.Close()
            m_oRs = Nothing

            '------------------------------------------------------------------FIN DE LA GRANDE REQUETE----------------------------------------------

            m_oCmd = Nothing
            m_oCn.Close()
            m_oCn = Nothing

            ImplLstModBenef = m_strXml.ToString()

        Catch ErrComObj As System.Exception


            FreeDbContext(m_oRs, m_oCmd, m_oCn, 0)

            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                ' Code 29007 marks failures of the beneficiary list.
                RaiseComException("[" & CStr(29007) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29007) & "]" & ErrComObj.Message)
            End If

        Finally
            m_strSQLCount = Nothing
            m_strSQLQuery = Nothing
            m_objField = Nothing
            m_strField = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the element prefix of the root Document tag, colon included, by reading the file as
    ''' plain text. At most the first five lines are examined. The result is "" when the tag is
    ''' unprefixed or not found in those lines.
    ''' </summary>
    Private Function m_GetNameSpace(ByVal p_strFilePath As String) As String
        Dim m_strReturn As String = ""
        Dim m_strReadLine As String
        ' The reader is created before the Try, so a failure to open the file is not wrapped with
        ' 29008 and reaches the caller's catch directly.
        Dim m_objReader As StreamReader = New StreamReader(p_strFilePath)
        Dim m_inti As Integer = 0
        Dim m_intIndexNameSpace As Integer = 0

        Try

            While m_inti < 5

                ' ReadLine returns Nothing at end of file. A file with fewer than five lines and
                ' no match then fails on IndexOf and is reported with code 29008.
                m_strReadLine = m_objReader.ReadLine()

                ' The line must contain "Document " with a trailing space, at a position after 0.
                ' Once such a line is found, the loop stops whether or not a prefix is present.
                If (m_strReadLine.IndexOf("Document ") > 0) Then

                    m_inti = 5
                    ' Only a prefixed root contains ":Document "; without it the result stays
                    ' empty.
                    m_intIndexNameSpace = m_strReadLine.IndexOf(":Document ")

                    If (m_intIndexNameSpace > 0) Then
                        ' Takes the text from just after the last "<" before the match up to and
                        ' including the colon. For a line starting "<ns:Document xmlns:ns=", the
                        ' match is at 2 and the "<" at 0, so Substring(1, 2) returns "ns:".
                        m_strReturn = m_strReadLine.Substring(m_strReadLine.LastIndexOf("<", m_intIndexNameSpace) + 1, m_intIndexNameSpace - m_strReadLine.LastIndexOf("<", m_intIndexNameSpace))
                    End If
                Else
                    m_inti = m_inti + 1
                End If
            End While

        Catch ErrComObj As System.Exception

            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[" & CStr(29008) & "]" & ErrComObj.Message & "<!--" & ErrComObj.StackTrace & "-->")
            Else
                RaiseComException("[" & CStr(29008) & "]" & ErrComObj.Message)
            End If
        Finally
            If (Not m_objReader Is Nothing) Then
                m_objReader.Close()
                m_objReader.Dispose()
                m_objReader = Nothing
            End If
        End Try

        ' The prefix is returned after the Finally has closed the reader.
        Return m_strReturn

    End Function

End Class
