' Builds XML fragments for a login screen's popup links and a key-figure count by querying a
' database through ADODB. Each of the four functions opens its own connection to Dsn_Fi and runs
' one SQL statement built from the current Entity_Name, and for two of them also User_Name. The
' three link builders share one output shape: a row carrying the link name, a popup marker and a
' choice list with one row per result. The count function returns a single val element instead.
' All four release their database objects on success, hand them to FreeDbContext on failure, and
' report errors through RaiseComException with a numeric code and the shared WriteStackTrace flag.
Imports System.Text

Imports ADODB

Partial Public Class ImplWMRPT
    Inherits BASE


    '---------------------------------------------------------------------------
    '
    ' PURPOSE : Build the popup link of transaction categories at login
    '           Each category of the entity is listed with its search service
    '           link, its id and its label
    ' IN      : p_strLinkName : link
    ' OUT     : Xml string
    ' MOD     : 
    '---------------------------------------------------------------------------
    Private Function m_SearchTrnLink(ByVal p_strLinkName As String) As String

        ' Local variables
        Dim m_strXML As New StringBuilder(4096)
        Dim m_strSQL As New StringBuilder(1024)
        Dim m_cnnDB As New ADODB.Connection
        Dim m_cmdDB As New ADODB.Command
        ' Stays Nothing until Execute returns, so if the failure comes earlier, Nothing is what
        ' the Catch block passes to FreeDbContext for the recordset.
        Dim m_rstDB As ADODB.Recordset = Nothing
        '---
        m_SearchTrnLink = ""
        ' The result is assigned only at the end of the Try, so any failure before that leaves it
        ' as the empty string set above.
        Try

            ' Initializing db objects
            '------------------------
            Call InitCommand(m_cmdDB, True)
            ' Set before Open so the connection uses client-side cursors, which then apply to the
            ' recordset Execute returns.
            m_cnnDB.CursorLocation = CursorLocationEnum.adUseClient
            m_cnnDB.Open(Dsn_Fi)
            Call InitConnection(m_cnnDB)
            ' The command is bound only after the connection is open and has gone through
            ' InitConnection, so it executes on that prepared connection.
            m_cmdDB.ActiveConnection = m_cnnDB

            ' Create xml with informations
            '-----------------------------
            m_strXML.Append("<row i=""")
            ' The link name is written into the i attribute exactly as the caller passes it.
            m_strXML.Append(p_strLinkName)
            m_strXML.Append(""">")
            ' Every link builder in this file emits the same popup marker before its choice list.
            m_strXML.Append("<link>popup</link>")

            '---------------------------------------------------------------
            ' Get Transactions
            '---------------------------------------------------------------------

            m_strXML.Append("<choice>")
            'Récupération des catégories de transactions
            m_strSQL.Append("select IDCAT AS ID, LIBELLE AS NAME, CASE WHEN TYPETRANS = 1 THEN '../cgi/isapi.dll/HVCPCPFRQ?tabnum=2&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 2 THEN '../cgi/isapi.dll/HVDOMFRQ?tabnum=2&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 3 THEN '../cgi/isapi.dll/HVINTFRQ?tabnum=2&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 4 THEN '../cgi/isapi.dll/HVCOMFRQ?tabnum=2&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 5 THEN '../cgi/isapi.dll/HCHQFRQ?tabnum=2&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 6 THEN '../cgi/isapi.dll/HPPRELFRQ?tabnum=2&searchtype=SEARCHQUICKONLY&filter=' ELSE '' END AS SRVC from CAT_TRANS_PAY ")
            ' Any single quote in Entity_Name is doubled so the value stays inside the SQL string
            ' literal; for example A'B is sent as A''B.
            m_strSQL.Append(" WHERE VPNAME = '")
            m_strSQL.Append(Replace(Me.Entity_Name, "'", "''"))
            ' Only types 1 to 6 are kept, so each row matches one WHEN branch of the CASE and the
            ' ELSE empty link is not reached.
            m_strSQL.Append("' AND TYPETRANS IN (1,2,3,4,5,6)")
            ' Ordering by the NAME alias sorts the choices by label, which is the order they
            ' appear in the XML.
            m_strSQL.Append(" order by NAME ASC")
            m_cmdDB.CommandText = m_strSQL.ToString
            ' The command already holds its own copy of the text, so emptying the builder here
            ' does not affect the query.
            m_strSQL.Remove(0, m_strSQL.Length)

            ' Execute query and collect results
            '-----------------------------------
            m_rstDB = m_cmdDB.Execute()

            ' An empty recordset skips the loop and leaves an empty choice element, so the caller
            ' still gets a complete row.
            If m_rstDB.EOF = False Then
                Do While m_rstDB.EOF = False
                    m_strXML.Append("<row>")
                    ' The link and label are wrapped in CDATA so characters such as the ampersands
                    ' in the query strings pass through without escaping; the id is written bare.
                    m_strXML.Append("<srvc><![CDATA[")
                    ' Value is an Object, so Append writes its string form; a database NULL
                    ' produces an empty string.
                    m_strXML.Append(m_rstDB("SRVC").Value)
                    m_strXML.Append("]]></srvc>")
                    m_strXML.Append("<id>")
                    ' For a category with IDCAT 12, LIBELLE Cash and TYPETRANS 3, the loop emits a
                    ' row whose srvc holds the HVINTFRQ link ending in filter=, whose id is 12 and
                    ' whose label is Cash.
                    m_strXML.Append(m_rstDB("ID").Value)
                    m_strXML.Append("</id>")
                    m_strXML.Append("<label><![CDATA[")
                    m_strXML.Append(m_rstDB("NAME").Value)
                    m_strXML.Append("]]></label>")
                    m_strXML.Append("</row>")
                    ' MoveNext advances toward EOF; without it the loop would repeat the first row
                    ' forever.
                    m_rstDB.MoveNext()
                Loop

            End If

            ' The closing tags follow the loop so they match the opening row and choice elements
            ' in both the empty and non-empty cases.
            m_strXML.Append("</choice>")
            m_strXML.Append("</row>")

            ' Cleaning db variables
            '----------------------
            m_rstDB.Close()
            ' Released in the order recordset, command, connection, and only after the XML is
            ' complete, so no field is read from a closed recordset.
            m_rstDB = Nothing
            m_cmdDB = Nothing
            m_cnnDB.Close()
            m_cnnDB = Nothing

            ' Return values
            '--------------
            m_SearchTrnLink = m_strXML.ToString

        Catch ex As Exception

            ' Cleaning of db variables
            '------------------------
            Me.FreeDbContext(m_rstDB, m_cmdDB, m_cnnDB, 0)

            ' Raise error
            '-------------
            If WriteStackTrace = False Then
                ' The first error raised while WriteStackTrace is False carries the stack trace
                ' inside an XML comment and sets the flag, so later errors reported through it
                ' carry only the message.
                WriteStackTrace = True
                Me.RaiseComException("[28022]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                ' Code 28022 identifies this function in the raised message; the other functions
                ' in this file use 28023, 28024 and 28025.
                Me.RaiseComException("[28022]" & ex.Message)
            End If

            '---

        Finally

            ' Runs on both paths; only the builders are cleared here because the database objects
            ' were already handled in the Try or the Catch.
            m_strXML = Nothing
            m_strSQL = Nothing
            '---
        End Try
    End Function


    '---------------------------------------------------------------------------
    ' PURPOSE : Build the popup link of request categories at login
    '           Each category of the entity is listed with its search service
    '           link, its id and its label
    '
    ' IN      : p_strLinkName : link
    ' OUT     : Xml string
    ' MOD     : 
    '---------------------------------------------------------------------------
    Private Function m_SearchRmLink(ByVal p_strLinkName As String) As String
        ' Local variables
        Dim m_strXML As New StringBuilder(4096)
        Dim m_strSQL As New StringBuilder(1024)
        Dim m_cnnDB As New ADODB.Connection
        Dim m_cmdDB As New ADODB.Command
        Dim m_rstDB As ADODB.Recordset = Nothing
        '--

        m_SearchRmLink = ""
        Try

            ' Initializing db objects
            '------------------------
            Call Me.InitCommand(m_cmdDB, True)
            m_cnnDB.CursorLocation = CursorLocationEnum.adUseClient
            m_cnnDB.Open(Dsn_Fi)
            Call Me.InitConnection(m_cnnDB)
            m_cmdDB.ActiveConnection = m_cnnDB

            ' Create xml with informations
            '-----------------------------
            m_strXML.Append("<row i=""")
            m_strXML.Append(p_strLinkName)
            m_strXML.Append(""">")
            m_strXML.Append("<link>popup</link>")

            '---------------------------------------------------------------
            ' Get Requests
            '---------------------------------------------------------------------

            m_strXML.Append("<choice>")
            'Récupération des catégories de requests
            m_strSQL.Append("select IDCAT AS ID, LIBELLE AS NAME, CASE WHEN TYPETRANS = 1 THEN '../cgi/isapi.dll/HVCPCPFRQ?tabnum=1&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 2 THEN '../cgi/isapi.dll/HVDOMFRQ?tabnum=1&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 3 THEN '../cgi/isapi.dll/HVINTFRQ?tabnum=1&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 4 THEN '../cgi/isapi.dll/HVCOMFRQ?tabnum=1&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 5 THEN '../cgi/isapi.dll/HCHQFRQ?tabnum=1&searchtype=SEARCHQUICKONLY&filter=' WHEN TYPETRANS = 6 THEN '../cgi/isapi.dll/HPPRELFRQ?tabnum=1&searchtype=SEARCHQUICKONLY&filter=' ELSE '' END AS SRVC from CAT_TRANS_PAY ")
            ' The query is the same as in m_SearchTrnLink except that every link uses tabnum=1
            ' instead of tabnum=2; the entity filter, type range and ordering are identical.
            m_strSQL.Append(" WHERE VPNAME = '")
            m_strSQL.Append(Replace(Me.Entity_Name, "'", "''"))
            m_strSQL.Append("' AND TYPETRANS IN (1,2,3,4,5,6)")
            m_strSQL.Append(" order by NAME ASC")
            m_cmdDB.CommandText = m_strSQL.ToString
            m_strSQL.Remove(0, m_strSQL.Length)

            ' Execute query and collect results
            '-----------------------------------
            m_rstDB = m_cmdDB.Execute()

            ' Rows have the same shape as in m_SearchTrnLink, with srvc, id and label per
            ' category, so one consumer can read both lists.
            If m_rstDB.EOF = False Then

                Do While m_rstDB.EOF = False

                    m_strXML.Append("<row>")
                    m_strXML.Append("<srvc><![CDATA[")
                    m_strXML.Append(m_rstDB("SRVC").Value)
                    m_strXML.Append("]]></srvc>")
                    m_strXML.Append("<id>")
                    m_strXML.Append(m_rstDB("ID").Value)
                    m_strXML.Append("</id>")
                    m_strXML.Append("<label><![CDATA[")
                    m_strXML.Append(m_rstDB("NAME").Value)
                    m_strXML.Append("]]></label>")
                    m_strXML.Append("</row>")
                    m_rstDB.MoveNext()

                Loop

            End If

            m_strXML.Append("</choice>")
            m_strXML.Append("</row>")

            ' Cleaning db variables
            '----------------------
            m_rstDB.Close()
            m_rstDB = Nothing
            m_cmdDB = Nothing
            m_cnnDB.Close()
            m_cnnDB = Nothing

            ' Return values
            '--------------
            m_SearchRmLink = m_strXML.ToString

        Catch ex As Exception

            ' Cleaning of db variables
            '------------------------
            Me.FreeDbContext(m_rstDB, m_cmdDB, m_cnnDB, 0)

            ' Raise error
            '-------------
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' Code 28023 marks failures from this function; the first one also carries the
                ' stack trace if WriteStackTrace was still False.
                Me.RaiseComException("[28023]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[28023]" & ex.Message)
            End If

            '---

        Finally

            m_strXML = Nothing
            m_strSQL = Nothing
            '---
        End Try
    End Function

    '---------------------------------------------------------------------------
    ' PURPOSE : Build the popup link of the user's filters at login
    '           Each filter of the user and entity is listed with its search
    '           service link, its id and its label
    '
    ' IN      : p_strLinkName : link 
    ' OUT     : Xml string
    ' MOD     : 
    '---------------------------------------------------------------------------
    Private Function m_SearchMdteLink(ByVal p_strLinkName As String) As String

        ' Local variables
        Dim m_strXML As New StringBuilder(4096)
        Dim m_strSQL As New StringBuilder(1024)
        Dim m_cnnDB As New ADODB.Connection
        Dim m_cmdDB As New ADODB.Command
        Dim m_rstDB As ADODB.Recordset = Nothing
        '--

        m_SearchMdteLink = ""
        Try

            ' Initializing db objects
            '------------------------
            Call Me.InitCommand(m_cmdDB, True)
            m_cnnDB.CursorLocation = CursorLocationEnum.adUseClient
            m_cnnDB.Open(Dsn_Fi)
            Call Me.InitConnection(m_cnnDB)
            m_cmdDB.ActiveConnection = m_cnnDB

            ' Create xml with informations
            '-----------------------------
            m_strXML.Append("<row i=""")
            m_strXML.Append(p_strLinkName)
            m_strXML.Append(""">")
            m_strXML.Append("<link>popup</link>")

            '---------------------------------------------------------------
            ' Get MDTEs
            ' Filtre sur l'utilisateur (Lot 5 : Alertes sur filtre).
            '---------------------------------------------------------------------

            m_strXML.Append("<choice>")
            ' Every filter row gets the same HVCPCPFRQ link with searchtype=FILTER and tabnum=1,
            ' so the rows differ only by id and label.
            m_strSQL.Append("select FILTERPAY.IDFILTER AS ID,FILTERPAY.LIBELLE AS NAME, '../cgi/isapi.dll/HVCPCPFRQ?tabnum=1&searchtype=FILTER&filter=' AS SRVC from FILTERPAY WHERE FILTERPAY.VUNAME = '")
            ' Both User_Name and Entity_Name are quote-doubled, restricting the list to filters
            ' recorded for this user within this entity.
            m_strSQL.Append(Replace(Me.User_Name, "'", "''"))
            m_strSQL.Append("'")
            m_strSQL.Append(" AND FILTERPAY.VPNAME = '")
            m_strSQL.Append(Replace(Me.Entity_Name, "'", "''"))
            m_strSQL.Append("' ")
            ' Only filters whose TYPE is 20 are listed; rows of any other type stay out of this
            ' popup.
            m_strSQL.Append(" AND FILTERPAY.TYPE = 20 ")
            m_strSQL.Append(" order by NAME ASC")

            m_cmdDB.CommandText = m_strSQL.ToString
            m_strSQL.Remove(0, m_strSQL.Length)

            ' Execute query and collect results
            '-----------------------------------
            m_rstDB = m_cmdDB.Execute()

            ' With no matching filter, the choice element stays empty and the row is still closed
            ' below.
            If m_rstDB.EOF = False Then

                Do While m_rstDB.EOF = False

                    m_strXML.Append("<row>")
                    m_strXML.Append("<srvc><![CDATA[")
                    m_strXML.Append(m_rstDB("SRVC").Value)
                    m_strXML.Append("]]></srvc>")
                    m_strXML.Append("<id>")
                    m_strXML.Append(m_rstDB("ID").Value)
                    m_strXML.Append("</id>")
                    m_strXML.Append("<label><![CDATA[")
                    m_strXML.Append(m_rstDB("NAME").Value)
                    m_strXML.Append("]]></label>")
                    m_strXML.Append("</row>")
                    m_rstDB.MoveNext()

                Loop

            End If

            m_strXML.Append("</choice>")
            m_strXML.Append("</row>")

            ' Cleaning db variables
            '----------------------
            m_rstDB.Close()
            m_rstDB = Nothing
            m_cmdDB = Nothing
            m_cnnDB.Close()
            m_cnnDB = Nothing

            ' Return values
            '--------------
            m_SearchMdteLink = m_strXML.ToString

        Catch ex As Exception

            ' Cleaning of db variables
            '------------------------
            Me.FreeDbContext(m_rstDB, m_cmdDB, m_cnnDB, 0)

            ' Raise error
            '-------------
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' Code 28024 marks failures from this function in the raised message.
                Me.RaiseComException("[28024]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[28024]" & ex.Message)
            End If

            '---

        Finally

            m_strXML = Nothing
            m_strSQL = Nothing
            '---
        End Try
    End Function

    '---------------------------------------------------------------------------
    ' PURPOSE : Calculate the number of elements in Anti-Fraude Module with the
    '           specified status
    '
    ' IN      : p_strModule : Module name
    '           p_strStatus : Status
    ' OUT     : Xml value that contains the number of element
    ' MOD     : 
    '---------------------------------------------------------------------------
    Public Function ImplGetKpiDataByMod(ByVal p_strModule As String, ByVal p_strStatus As String) As String
        ' Local variables
        Dim m_strXML As New StringBuilder(4096)
        Dim m_strSQL As New StringBuilder(1024)
        Dim m_cnnDB As New ADODB.Connection
        Dim m_cmdDB As New ADODB.Command
        Dim m_rstDB As ADODB.Recordset = Nothing
        '---
        ImplGetKpiDataByMod = ""

        ' Unlike the link builders, this function returns one value, wrapped as a val element
        ' holding the count.
        Try
            ' Initializing db objects
            '------------------------
            Call Me.InitCommand(m_cmdDB, True)
            m_cnnDB.CursorLocation = CursorLocationEnum.adUseClient
            m_cnnDB.Open(Dsn_Fi)
            Call Me.InitConnection(m_cnnDB)
            m_cmdDB.ActiveConnection = m_cnnDB

            ' String.Compare with two arguments is case-sensitive, so only the exact text
            ' ANTIFRAUDE builds the count query.
            If String.Compare(p_strModule, "ANTIFRAUDE") = 0 Then
                ' The parentheses group the two entity tests, the entity itself or any entity
                ' listed in AFGRPENTLIST with it as VPNAMEPRINCI, so the rights and status
                ' conditions that follow apply to both.
                m_strSQL.Append(" SELECT COUNT(*) AS NUMELMNT FROM AFLISTANOVIR WHERE (AFLISTANOVIR.AFVPNAME = '")
                m_strSQL.Append(Replace(Me.Entity_Name, "'", "''"))
                m_strSQL.Append("' OR AFLISTANOVIR.AFVPNAME IN (SELECT VPNAME FROM AFGRPENTLIST WHERE VPNAMEPRINCI = '")
                m_strSQL.Append(Replace(Me.Entity_Name, "'", "''"))
                m_strSQL.Append("'))")

                ' An element is counted only if the user has a rights row in AFRIGHTUSER, joined
                ' to WMRIGHTENTITY, that matches the element on all four columns VPNAME, VXNAME,
                ' PROTOCOLE and VCNAME.
                m_strSQL.Append(" And EXISTS(Select * " & _
                                "FROM AFRIGHTUSER, WMRIGHTENTITY " & _
                                "WHERE AFRIGHTUSER.WMREID = WMRIGHTENTITY.WMREID " & _
                                "And AFRIGHTUSER.VUNAME = '")
                m_strSQL.Append(Replace(Me.User_Name, "'", "''"))
                m_strSQL.Append("' " & _
                                "AND AFLISTANOVIR.VPNAME = WMRIGHTENTITY.VPNAME " & _
                                "AND AFLISTANOVIR.VXNAME = WMRIGHTENTITY.VXNAME " & _
                                "AND AFLISTANOVIR.PROTOCOLE = WMRIGHTENTITY.PROTOCOLE " & _
                                "AND AFLISTANOVIR.VCNAME = WMRIGHTENTITY.VCNAME )")

                'Affichage des éléments par status
                m_strSQL.Append(" AND AFLISTANOVIR.STATUS = ")
                ' CLng turns the status into a number before it enters the SQL, so "3" yields
                ' STATUS = 3, while text that is not numeric throws and is reported under code
                ' 28025.
                m_strSQL.Append(CLng(p_strStatus))
            End If

            m_cmdDB.CommandText = m_strSQL.ToString
            m_strSQL.Remove(0, m_strSQL.Length)

            ' Execute query and collect results
            '-----------------------------------
            m_rstDB = m_cmdDB.Execute()

            m_strXML.Append("<val>")
            ' COUNT(*) returns exactly one row, so the field is read without an EOF check; with no
            ' matching elements the result is <val>0</val>.
            m_strXML.Append(m_rstDB("NUMELMNT").Value)
            m_strXML.Append("</val>")

            ' Cleaning db variables
            '----------------------
            m_rstDB.Close()
            m_rstDB = Nothing
            m_cmdDB = Nothing
            m_cnnDB.Close()
            m_cnnDB = Nothing

            ' Return values
            '--------------
            ImplGetKpiDataByMod = m_strXML.ToString

        Catch ex As Exception
            ' Cleaning of db variables
            '------------------------
            Me.FreeDbContext(m_rstDB, m_cmdDB, m_cnnDB, 0)

            ' Raise error
            '-------------
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' Code 28025 marks failures from this function, whether from the connection, the
                ' status conversion or the query.
                Me.RaiseComException("[28025]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[28025]" & ex.Message)
            End If
            '---
        Finally
            ' Runs on both paths; the database objects were already closed in the Try or passed to
            ' FreeDbContext in the Catch.
            m_strSQL = Nothing
            m_strXML = Nothing
            '
        End Try
    End Function


End Class
