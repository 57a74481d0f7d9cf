Imports System.Text
Imports System.Runtime.InteropServices
Imports ADODB
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports SERVEROBRLib

''' <summary>
''' Serves the filter screens. It builds XML fragments describing a filter for the add and modify
''' views. It creates, updates, deletes and lists FILTERPAY filters together with their ELEMENTPAY
''' criteria. It also answers paged lookups of selectable criterion values. Each public method opens
''' its own ADODB connection on Dsn_Fi with client-side cursors. Each relies on inherited context:
''' Entity_Name, User_Name, the read and write privileges and the WriteStackTrace flag. Private
''' helpers receive the caller's Command and StringBuilder by reference and append to them, so the
''' caller owns the connection's lifetime.
''' </summary>
Public Class ImplWMFILTER
   Inherits BASE


   ''' <summary>
   ''' Comma-separated currency codes gathered from CHECK6410 items while a filter is loaded for
   ''' modification. m_ViewModFilter passes it to GetIsoSmallHtmlList as the selection. It starts as
   ''' Nothing and nothing in this class resets it, so each load on the same instance appends to the
   ''' codes collected by earlier loads.
   ''' </summary>
   Private m_strSelectedCurrency As String = Nothing

   ''' <summary>
   ''' Win32 call returning the calling thread's locale identifier. The value selects the locale of
   ''' the currency list. When it equals 1033, displayed dates switch to month-first order.
   ''' </summary>
   Private Declare Auto Function GetThreadLocale Lib "kernel32.dll" () As Int32
   '****************************************************
   'retourne une valeur entiere pour une requete Sql
   '****************************************************
   Private Function m_SqlNumber(ByVal p_strValue As String) As String
       Dim l_lngValue As Long

       ' The value is trimmed and parsed with the invariant culture. " 0042 " yields "42" and "+5"
       ' yields "5". "12.0", "1e3", an empty string or a number beyond the Long range fails the
       ' parse.
       If Not p_strValue Is Nothing AndAlso Long.TryParse(p_strValue.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, l_lngValue) Then
           Return l_lngValue.ToString(CultureInfo.InvariantCulture)
       End If

       ' Null and unparsable input end here. Every caller calls this inside a Try, so the error
       ' surfaces through that caller's RaiseComException handler instead of a query being run.
       Throw New ArgumentException("Invalid number")
   End Function
   '****************************************************
   'retourne une liste de valeurs entieres pour une requete Sql
   '****************************************************
   Private Function m_SqlNumberList(ByVal p_strValues As String) As String
       Dim l_arrValues() As String
       Dim l_iCount As Integer

       If p_strValues Is Nothing Then
           Throw New ArgumentException("Invalid number")
       End If

       ' Example: "2000, 2001" splits into "2000" and " 2001", which become "2000" and "2001". An
       ' empty input or a trailing comma leaves an empty element, which makes m_SqlNumber throw.
       l_arrValues = p_strValues.Split(","c)

       For l_iCount = 0 To l_arrValues.Length - 1
           l_arrValues(l_iCount) = m_SqlNumber(l_arrValues(l_iCount))
       Next

       ' The elements are rejoined without spaces, so "2000, 2001" comes back as "2000,2001".
       Return String.Join(",", l_arrValues)
   End Function
   '****************************************************
   'retourne la valeur du filtre par defaut 1 or 0
   '****************************************************
   Private Function m_CheckDefaultFilter(ByRef p_oCmd As Command, ByVal p_strIdFilter As String) As String
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing
       Dim l_blnDefault As Boolean

       m_CheckDefaultFilter = "0"

       Try
           l_strSql.Append("select DEFAULTFILTER from FILTERPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           ' rtrim on the stored VPNAME lets a value padded with trailing spaces still equal
           ' Entity_Name.
           l_strSql.Append(" AND {fn rtrim(VPNAME)} = '")
           l_strSql.Append(Entity_Name)
           l_strSql.Append("'")

           p_oCmd.CommandText = l_strSql.ToString

           ' With no matching row the recordset is at EOF, and reading the field then fails; that
           ' failure is reported through the [25006] handler.
           l_oRs = p_oCmd.Execute

           If l_oRs.Fields("DEFAULTFILTER").Value = False Then
               l_blnDefault = False
           Else
               l_blnDefault = True
           End If

           l_oRs.Close()
           l_oRs = Nothing

           ' The mapping is inverted. A filter whose flag is set yields "0" and a filter whose
           ' flag is clear yields "1". m_initValue writes the same flag the other way round inside
           ' the <values> block.
           m_CheckDefaultFilter = If(l_blnDefault = True, "0", "1")
       Catch ex As Exception
           ' Releases the recordset if the failure happened after it was opened. The Command and
           ' connection belong to the caller, so they are passed as Nothing.
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           ' The first handler to run while the inherited WriteStackTrace flag is False appends
           ' the stack trace inside an HTML comment and then sets the flag. Handlers higher in the
           ' call chain that catch the re-raised error find the flag set and add only their own
           ' code and the message, so the trace appears once. The same pattern repeats in every
           ' handler of this class.
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25006]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25006]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Function
   '****************************************************
   'retourne la valeur du filtre par defaut 1 or 0
   '****************************************************
   Private Function m_CheckDefaultFilter(ByVal p_strType As String, ByRef p_oCmd As Command) As String
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       m_CheckDefaultFilter = "0"

       Try
           ' The match uses the right-trimmed user and entity names plus the type, which
           ' m_SqlNumber validates. Any number of matching default rows gives the same "1".
           l_strSql.Append("select IDFILTER from FILTERPAY WHERE DEFAULTFILTER = 1 AND {fn rtrim(VUNAME)} = '")
           l_strSql.Append(User_Name)
           l_strSql.Append("' AND {fn rtrim(VPNAME)} = '")
           l_strSql.Append(Entity_Name)
           l_strSql.Append("' AND TYPE = ")
           l_strSql.Append(m_SqlNumber(p_strType))

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute

           ' Only the presence of a row matters; the IDFILTER value itself is never read.
           If l_oRs.EOF = True Then
               m_CheckDefaultFilter = "0"
           Else
               m_CheckDefaultFilter = "1"
           End If

           l_oRs.Close()
           l_oRs = Nothing
       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25004]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25004]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Function
   '******************************************************
   ' Retourne un flux xml contenant les informations par 
   ' defaut afin d'effectuer une creation de filtre 
   '******************************************************
   Private Sub m_ViewAddFilter(ByRef p_strXml As StringBuilder, ByRef p_oCmd As Command, ByVal p_strType As String)
       Dim l_oCurrency As New SERVEROBRLib.Currency()

       Try
           p_strXml.Append("<dfilter>")
           p_strXml.Append("<val>")
           ' Calling m_CheckDefaultFilter first means m_SqlNumber validates p_strType before it is
           ' written raw into <type> below, and a non-integer type raises here. Text such as "
           ' 2000" passes the check and is echoed untrimmed.
           p_strXml.Append(m_CheckDefaultFilter(p_strType, p_oCmd))
           p_strXml.Append("</val>")
           p_strXml.Append("</dfilter>")
           p_strXml.Append("<values>")
           p_strXml.Append("<type>")
           p_strXml.Append(p_strType)
           p_strXml.Append("</type>")
           ' This is a literal placeholder text, not a stored label, because the add view has no
           ' stored filter yet.
           p_strXml.Append("<libelle><![CDATA[**LABEL_FILTER**]]></libelle>")
           p_strXml.Append("<TabCurrency><![CDATA[")
           ' An empty selection string means no currency is preselected. The modify view passes
           ' m_strSelectedCurrency here instead.
           p_strXml.Append(l_oCurrency.GetIsoSmallHtmlList(GetThreadLocale, ""))
           p_strXml.Append("]]></TabCurrency>")
           p_strXml.Append("</values>")
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25001]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25001]" & ex.Message)
           End If
       Finally
           l_oCurrency = Nothing
       End Try
   End Sub
   '******************************************************
   ' Retourne un flux xml d'un champ avec le type "Line" 
   '******************************************************
   Private Sub m_InitMainWinData(ByVal p_strSelection As String, ByVal p_strField As String, ByRef p_strXml As StringBuilder)
       Dim l_iCount As Integer
       Dim l_arrValue() As String = Nothing

       Try
           ' Fills l_arrValue from the text between the first "(" and the first ")"; see
           ' m_FormatValue.
           m_FormatValue(p_strSelection, l_arrValue)
           p_strXml.Append("<field t=""Line"" i=""")
           p_strXml.Append(p_strField)
           p_strXml.Append(""">")

           For l_iCount = 0 To l_arrValue.Length - 1
               ' Example: a CHECK6410 selection listing 'EUR','USD' while m_strSelectedCurrency is
               ' empty leaves it as "EUR,USD". A second CHECK6410 row then appends after another
               ' comma. String.Compare here is case-sensitive, so "check6410" does not match.
               If (String.Compare(p_strField, "CHECK6410") = 0) Then
                   If (String.IsNullOrEmpty(m_strSelectedCurrency)) Then
                       m_strSelectedCurrency = l_arrValue(l_iCount).Trim()
                   Else
                       m_strSelectedCurrency = m_strSelectedCurrency & "," & l_arrValue(l_iCount).Trim()
                   End If
               End If
               p_strXml.Append("<item i=""")
               ' Attribute values are XML-encoded here, whereas m_InitPopUpData puts its values in
               ' CDATA sections instead.
               p_strXml.Append(XmlEncode(l_arrValue(l_iCount).Trim))
               p_strXml.Append("""/>")
           Next

           p_strXml.Append("</field>")
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25011]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25011]" & ex.Message)
           End If
       Finally
           ' The guard is needed because l_arrValue stays Nothing when m_FormatValue fails before
           ' assigning it.
           If Not l_arrValue Is Nothing Then
               Array.Clear(l_arrValue, 0, l_arrValue.Length)
           End If
       End Try
   End Sub
   '******************************************************
   ' Test sur la validite des valeurs 
   '*****************************************************
   Private Function m_CheckData(ByVal p_strVal As String, ByVal p_strField As String, ByRef p_oCmd As Command) As Boolean
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       ' The result starts False. A field code that matches no branch builds no SQL, so the value
       ' is reported invalid without touching the database.
       m_CheckData = False

       Try
           ' Application names are compared after upper-casing both sides and right-trimming the
           ' stored one. Single quotes in the value are doubled so the value stays inside its SQL
           ' literal.
           If ((String.Compare(p_strField, "CHECK2001") = 0) Or (String.Compare(p_strField, "CHECK7001") = 0)) Then
               l_strSql.Append("select NAM_APP AS ID from S_APP where {fn rtrim({fn UCASE(NAM_APP)})} = {fn UCASE('")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("')}")
           ElseIf ((String.Compare(p_strField, "CHECK2002") = 0) Or (String.Compare(p_strField, "CHECK3002") = 0) Or (String.Compare(p_strField, "CHECK4002") = 0) Or (String.Compare(p_strField, "CHECK7002") = 0)) Then
               l_strSql.Append(" select WMRIGHTENTITY.VPNAME AS ID from WMRIGHTENTITY WHERE ")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("'")
               l_strSql.Append(" AND WMRIGHTENTITY.VPNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf ((String.Compare(p_strField, "CHECK2003") = 0) Or (String.Compare(p_strField, "CHECK3003") = 0) Or (String.Compare(p_strField, "CHECK4003") = 0) Or (String.Compare(p_strField, "CHECK7003") = 0)) Then
               l_strSql.Append(" select WMRIGHTENTITY.PROTOCOLE AS ID from WMRIGHTENTITY WHERE ")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("'")
               l_strSql.Append(" AND WMRIGHTENTITY.PROTOCOLE = ")
               l_strSql.Append(m_SqlNumber(p_strVal))
           ElseIf ((String.Compare(p_strField, "CHECK2004") = 0) Or (String.Compare(p_strField, "CHECK3004") = 0) Or (String.Compare(p_strField, "CHECK4004") = 0) Or (String.Compare(p_strField, "CHECK7004") = 0)) Then
               l_strSql.Append(" select WMRIGHTENTITY.VXNAME AS ID from WMRIGHTENTITY WHERE ")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("'")
               l_strSql.Append(" AND WMRIGHTENTITY.VXNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf ((String.Compare(p_strField, "CHECK2005") = 0) Or (String.Compare(p_strField, "CHECK3005") = 0) Or (String.Compare(p_strField, "CHECK4005") = 0) Or (String.Compare(p_strField, "CHECK7005") = 0)) Then
               l_strSql.Append(" select WMRIGHTENTITY.VCNAME AS ID from WMRIGHTENTITY WHERE ")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("'")
               l_strSql.Append(" AND WMRIGHTENTITY.VCNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf ((String.Compare(p_strField, "CHECK5001") = 0) Or (String.Compare(p_strField, "CHECK6416") = 0) Or (String.Compare(p_strField, "CHECK7010") = 0) Or (String.Compare(p_strField, "CHECK8524") = 0)) Then
               l_strSql.Append("select UTILS.VUNAME AS ID from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               l_strSql.Append(User_Name)
               l_strSql.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               l_strSql.Append(User_Name)
               l_strSql.Append("' AND VCNAME IS NOT NULL)")
               l_strSql.Append(" AND UTILS.VUNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf (String.Compare(p_strField, "CHECK5002") = 0) Then
               l_strSql.Append(" select VPNAME AS ID from ENTITE WHERE VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")
               l_strSql.Append(" AND VPNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf (String.Compare(p_strField, "CHECK5003") = 0) Then
               l_strSql.Append(" select FNNAME AS ID FROM PSFNTRS WHERE")
               l_strSql.Append(" FNNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf (String.Compare(p_strField, "CHECK5004") = 0) Then
               l_strSql.Append(" select VXNAME AS ID FROM PSSRVC WHERE")
               l_strSql.Append(" VXNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf ((String.Compare(p_strField, "CHECK6043") = 0) Or (String.Compare(p_strField, "CHECK8052") = 0)) Then
               l_strSql.Append(" select ENTITE.VPNAME AS ID from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")
               l_strSql.Append(" AND ENTITE.VPNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf ((String.Compare(p_strField, "CHECK6044") = 0) Or (String.Compare(p_strField, "CHECK6046") = 0) Or (String.Compare(p_strField, "CHECK8053") = 0)) Then
               l_strSql.Append(" select ENTITE.VPNAME AS ID from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")
               l_strSql.Append(" AND ENTITE.VPNAME = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf ((String.Compare(p_strField, "CHECK6045") = 0) Or (String.Compare(p_strField, "CHECK6047") = 0)) Then
               l_strSql.Append("select COMPTE AS ID from CPTE,DEVISE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")
               l_strSql.Append(" AND COMPTE = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           ElseIf (String.Compare(p_strField, "CHECK6450") = 0) Then
               l_strSql.Append("select COMPTE AS ID from CPTE,DEVISE,TYPE_CPTE where CPTE.DEVISE=DEVISE.DEVISE AND TYPE_CPTE.CATEGORIE_COMPTE = 2 AND TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               l_strSql.Append(" WMRIGHTENTITY.WMVPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")
               l_strSql.Append(" AND COMPTE = '")
               l_strSql.Append(p_strVal.Trim.Replace("'", "''"))
               l_strSql.Append("'")
           End If

           ' An unknown field leaves the builder empty, so this test skips the query and the
           ' method returns its initial False.
           If Not (String.IsNullOrEmpty(l_strSql.ToString())) Then
               p_oCmd.CommandText = l_strSql.ToString

               l_oRs = p_oCmd.Execute

               ' Any returned row makes the value valid; the selected ID column itself is never
               ' read.
               If l_oRs.EOF = True Then
                   m_CheckData = False
               Else
                   m_CheckData = True
               End If

               l_oRs.Close()
               l_oRs = Nothing
           End If

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25010]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25010]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Function
   '****************************************************************
   ' Formate une valeur pour en suite la mettre dans un tableau
   '***************************************************************
   Private Sub m_FormatValue(ByVal p_strValue As String, ByRef p_arrValue() As String)
       Dim l_Delimiter() As String = {"'", ","}

       Try
           p_strValue = p_strValue.Trim()

           ' Quoted lists are split on both the quote and the comma, with empty entries removed,
           ' so "x in ('EUR','USD')" gives "EUR" and "USD". Because the test is for "('", only a
           ' list whose first element is quoted takes this branch.
           If (p_strValue.Contains("('")) Then
               p_arrValue = p_strValue.Substring(p_strValue.IndexOf("(") + 1, p_strValue.IndexOf(")") - p_strValue.IndexOf("(") - 1).Split(l_Delimiter, StringSplitOptions.RemoveEmptyEntries)
           Else
               ' Unquoted lists are split on commas only, and the entries are not trimmed: "x in
               ' (1, 2)" gives "1" and " 2". Callers trim where they need to.
               p_arrValue = p_strValue.Substring(p_strValue.IndexOf("(") + 1, p_strValue.IndexOf(")") - p_strValue.IndexOf("(") - 1).Split(","c)
           End If

       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25009]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25009]" & ex.Message)
           End If
       Finally
           ' Clearing the delimiter array has no effect on the returned values.
           Array.Clear(l_Delimiter, 0, l_Delimiter.Length)
           l_Delimiter = Nothing
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un champ avec le type "PopUp" 
   '******************************************************
   Private Sub m_InitPopUpData(ByVal p_strSelection As String, ByVal p_strField As String, ByRef p_strXml As StringBuilder, ByRef p_oCmd As Command)
       Dim l_iCount As Integer
       Dim l_arrValue() As String = Nothing
       Dim l_blnValid As Boolean = False

       Try
           m_FormatValue(p_strSelection, l_arrValue)

           ' Each value costs one database round trip on the caller's Command. Its CommandText is
           ' replaced each time, so callers must not rely on it after this method returns.
           For l_iCount = 0 To l_arrValue.Length - 1
               If (m_CheckData(l_arrValue(l_iCount), p_strField, p_oCmd) = True) Then
                   ' The opening tag is written lazily on the first accepted value, so a field
                   ' with no accepted values leaves no empty element behind.
                   If (l_blnValid = False) Then
                       l_blnValid = True
                       p_strXml.Append("<field t=""PopUp"" i=""")
                       p_strXml.Append(p_strField)
                       p_strXml.Append(""">")
                   End If
                   p_strXml.Append("<val><![CDATA[")
                   ' The value is written as parsed, untrimmed, even though m_CheckData compared
                   ' its trimmed form.
                   p_strXml.Append(l_arrValue(l_iCount))
                   p_strXml.Append("]]></val>")
               End If
           Next

           ' Closing the tag only when it was opened keeps the XML balanced in both cases.
           If (l_blnValid = True) Then
               p_strXml.Append("</field>")
           End If

       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25008]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25008]" & ex.Message)
           End If
       Finally
           If Not l_arrValue Is Nothing Then
               Array.Clear(l_arrValue, 0, l_arrValue.Length)
           End If
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un filtre avec le type 2001
   '******************************************************
   Private Sub m_InitDataFilter2001(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       Try
           ' Sorting by NATURE makes the emitted fields appear in ascending code order, whatever
           ' order they were inserted in.
           l_strSql.Append("select SELECTION, NATURE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" ORDER BY NATURE ASC")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           ' NATURE values outside the handled codes are skipped silently. A null NATURE makes
           ' CInt fail and raises [25007].
           While (Not (l_oRs.EOF))
               If (CInt(l_oRs.Fields("NATURE").Value) = 3002) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK3002", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 3003) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK3003", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 3004) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK3004", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 3005) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK3005", p_strXml, p_oCmd)
               End If

               ' m_InitPopUpData has meanwhile run other queries on the same Command; this
               ' recordset is still advanced row by row here.
               l_oRs.MoveNext
           End While

           l_oRs.Close()
           l_oRs = Nothing

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25007]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25007]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un filtre avec le type 2002
   '******************************************************
   Private Sub m_InitDataFilter2002(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       Try
           l_strSql.Append("select SELECTION, NATURE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" ORDER BY NATURE ASC")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           While (Not (l_oRs.EOF))
               If (CInt(l_oRs.Fields("NATURE").Value) = 4002) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString, "CHECK4002", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 4003) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString, "CHECK4003", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 4004) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString, "CHECK4004", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 4005) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString, "CHECK4005", p_strXml, p_oCmd)
               End If

               l_oRs.MoveNext
           End While

           l_oRs.Close()
           l_oRs = Nothing

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25012]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25012]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un filtre avec le type 2000
   '******************************************************
   Private Sub m_InitDataFilter2000(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       Try
           l_strSql.Append("select SELECTION, NATURE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" ORDER BY NATURE ASC")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           While (Not (l_oRs.EOF))
               If (CInt(l_oRs.Fields("NATURE").Value) = 2001) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK2001", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 2002) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK2002", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 2003) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK2003", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 2004) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK2004", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 2005) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK2005", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 2007) Then
                   ' The pattern matches an integer with an optional decimal part, and the first
                   ' two matches become min and max. Example: a selection whose only numbers are
                   ' 10.5 and 200 gives min 10.5 and max 200. Any other digits in the text would
                   ' be matched as well.
                   Dim l_ocol As MatchCollection = Regex.Matches(l_oRs.Fields("SELECTION").Value.ToString(), "\d+\.{0,1}\d{0,}")

                   p_strXml.Append("<field i=""CHECK2007"">")
                   p_strXml.Append("<item i=""AMOUNT""><min>")
                   ' Appending a Match object writes its Value through ToString. With fewer than
                   ' two matches, Item(1) throws and the whole read raises [25013].
                   p_strXml.Append(l_ocol.Item(0))
                   p_strXml.Append("</min><max>")
                   p_strXml.Append(l_ocol.Item(1))
                   p_strXml.Append("</max></item>")
                   p_strXml.Append("</field>")
               End If

               l_oRs.MoveNext
           End While

           l_oRs.Close()
           l_oRs = Nothing

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25013]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25013]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un filtre avec le type 2003
   '******************************************************
   Private Sub m_InitDataFilter2003(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       Try
           l_strSql.Append("select SELECTION, NATURE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" ORDER BY NATURE ASC")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           While (Not (l_oRs.EOF))
               If (CInt(l_oRs.Fields("NATURE").Value) = 5001) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK5001", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 5002) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK5002", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 5003) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK5003", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 5004) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK5004", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 5005) Then
                   p_strXml.Append("<field i=""CHECK5005"">")
                   p_strXml.Append("<item><ref_mon><![CDATA[")
                   ' Drops the first 24 characters and the last two. For a 30-character selection,
                   ' Substring(24, 30 - 24 - 2) keeps the four characters at positions 24 to 27. A
                   ' selection shorter than 26 characters gives a negative length and raises
                   ' [25007].
                   p_strXml.Append(l_oRs.Fields("SELECTION").Value.ToString().Substring(24, l_oRs.Fields("SELECTION").Value.ToString().Length() - 24 - 1 - 1))
                   p_strXml.Append("]]></ref_mon></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 5007) Then
                   p_strXml.Append("<field i=""CHECK5007"">")
                   p_strXml.Append("<item><ref_ses><![CDATA[")
                   ' Same cut with a 22-character prefix: a 30-character selection keeps
                   ' Substring(22, 6).
                   p_strXml.Append(l_oRs.Fields("SELECTION").Value.ToString.Substring(22, l_oRs.Fields("SELECTION").Value.ToString.Length - 22 - 1 - 1))
                   p_strXml.Append("]]></ref_ses></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 5008) Then
                   ' Takes the first two yyyy-MM-dd dates in the selection; the first becomes the
                   ' begin and the second the end. With fewer than two matches, Item(1) below
                   ' throws.
                   Dim l_ocol As MatchCollection = Regex.Matches(l_oRs.Fields("SELECTION").Value.ToString(), "\d{4,4}\-\d{2,2}\-\d{2,2}")

                   p_strXml.Append("<field i=""CHECK5008"">")
                   p_strXml.Append("<item i=""DATE""><begin>")
                   ' The begin date is rearranged by character position only (year at 0, month at
                   ' 5, day at 8) and is not validated. Under locale 1033 it becomes MM/dd/yyyy,
                   ' otherwise dd/MM/yyyy.
                   p_strXml.Append(If(GetThreadLocale = 1033, l_ocol.Item(0).Value.Substring(5, 2) & "/" & l_ocol.Item(0).Value.Substring(8, 2) & "/" & l_ocol.Item(0).Value.Substring(0, 4), l_ocol.Item(0).Value.Substring(8, 2) & "/" & l_ocol.Item(0).Value.Substring(5, 2) & "/" & l_ocol.Item(0).Value.Substring(0, 4)))
                   p_strXml.Append("</begin><end>")
                   ' The end date is parsed strictly and shown one day earlier, so an end match on
                   ' the first day of a month displays the last day of the previous month. An
                   ' impossible date such as month 13 throws. InvariantCulture keeps "/" as the
                   ' separator whatever the thread culture is.
                   p_strXml.Append(Date.ParseExact(l_ocol.Item(1).Value, "yyyy-MM-dd", CultureInfo.InvariantCulture).AddDays(-1).ToString(If(GetThreadLocale = 1033, "MM/dd/yyyy", "dd/MM/yyyy"), CultureInfo.InvariantCulture))
                   p_strXml.Append("</end></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 5011) Then
                   ' The "Line" field lists each value of the parenthesised selection as an
                   ' XML-encoded item.
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK5011", p_strXml)
               End If

               l_oRs.MoveNext
           End While

           l_oRs.Close()
           l_oRs = Nothing

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               ' This reader reports failures under [25007], the same code used by the 2001, 2004,
               ' 2005 and 2006 readers.
               RaiseComException("[25007]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25007]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un filtre avec le type 2004
   '******************************************************
   Private Sub m_InitDataFilter2004(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing


       Try
           l_strSql.Append("select SELECTION, NATURE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" ORDER BY NATURE ASC")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           While (Not (l_oRs.EOF))
               If (CInt(l_oRs.Fields("NATURE").Value) = 6041) Then
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6041", p_strXml)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6043) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6043", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6044) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6044", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6045) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6045", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6046) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6046", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6047) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6047", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6048) Then
                   ' Any run of digits counts here, and the order below is swapped: the second
                   ' number becomes <begin> and the first becomes <end>. So a selection whose
                   ' numbers are 30 then 7 yields begin 7 and end 30.
                   Dim l_ocol As MatchCollection = Regex.Matches(l_oRs.Fields("SELECTION").Value.ToString(), "\d+")

                   p_strXml.Append("<field i=""CHECK6048"">")
                   p_strXml.Append("<item i=""DATE""><begin>")
                   p_strXml.Append(l_ocol.Item(1))
                   p_strXml.Append("</begin><end>")
                   p_strXml.Append(l_ocol.Item(0))
                   p_strXml.Append("</end></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6049) Then
                   ' Same amount extraction as CHECK2007: the first two decimal-or-integer matches
                   ' become min and max.
                   Dim l_ocol As MatchCollection = Regex.Matches(l_oRs.Fields("SELECTION").Value.ToString(), "\d+\.{0,1}\d{0,}")

                   p_strXml.Append("<field i=""CHECK6049"">")
                   p_strXml.Append("<item i=""AMOUNT""><min>")
                   p_strXml.Append(l_ocol.Item(0))
                   p_strXml.Append("</min><max>")
                   p_strXml.Append(l_ocol.Item(1))
                   p_strXml.Append("</max></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6410) Then
                   ' Besides emitting the "Line" field, this call fills m_strSelectedCurrency,
                   ' which m_ViewModFilter reads afterwards for the currency list.
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6410", p_strXml)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6411) Then
                   p_strXml.Append("<field i=""CHECK6411"">")
                   p_strXml.Append("<item><ref><![CDATA[")
                   ' Drops a 20-character prefix and the last two characters, so a 25-character
                   ' selection keeps Substring(20, 3). Anything shorter than 22 characters raises
                   ' [25007].
                   p_strXml.Append(l_oRs.Fields("SELECTION").Value.ToString().Substring(20, l_oRs.Fields("SELECTION").Value.ToString().Length() - 20 - 1 - 1))
                   p_strXml.Append("]]></ref></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6412) Then
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6412", p_strXml)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6413) Then
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6413", p_strXml)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6414) Then
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6414", p_strXml)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6416) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6416", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 6450) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK6450", p_strXml, p_oCmd)
               End If

               l_oRs.MoveNext
           End While

           l_oRs.Close()
           l_oRs = Nothing

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25007]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25007]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un filtre avec le type 2005
   '******************************************************
   Private Sub m_InitDataFilter2005(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       Try
           l_strSql.Append("select SELECTION, NATURE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" ORDER BY NATURE ASC")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           While (Not (l_oRs.EOF))
               If (CInt(l_oRs.Fields("NATURE").Value) = 7001) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK7001", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7002) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK7002", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7003) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK7003", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7004) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK7004", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7005) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK7005", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7007) Then
                   Dim l_ocol As MatchCollection = Regex.Matches(l_oRs.Fields("SELECTION").Value.ToString(), "\d+\.{0,1}\d{0,}")

                   p_strXml.Append("<field i=""CHECK7007"">")
                   p_strXml.Append("<item i=""AMOUNT""><min>")
                   p_strXml.Append(l_ocol.Item(0))
                   p_strXml.Append("</min><max>")
                   p_strXml.Append(l_ocol.Item(1))
                   p_strXml.Append("</max></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7010) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK7010", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7011) Then
                   ' Same date handling as CHECK5008: begin rearranged by position, end parsed and
                   ' shown one day earlier, order chosen by the thread locale.
                   Dim l_ocol As MatchCollection = Regex.Matches(l_oRs.Fields("SELECTION").Value.ToString(), "\d{4,4}\-\d{2,2}\-\d{2,2}")

                   p_strXml.Append("<field i=""CHECK7011"">")
                   p_strXml.Append("<item i=""DATE""><begin>")
                   p_strXml.Append(If(GetThreadLocale = 1033, l_ocol.Item(0).Value.Substring(5, 2) & "/" & l_ocol.Item(0).Value.Substring(8, 2) & "/" & l_ocol.Item(0).Value.Substring(0, 4), l_ocol.Item(0).Value.Substring(8, 2) & "/" & l_ocol.Item(0).Value.Substring(5, 2) & "/" & l_ocol.Item(0).Value.Substring(0, 4)))
                   p_strXml.Append("</begin><end>")
                   p_strXml.Append(Date.ParseExact(l_ocol.Item(1).Value, "yyyy-MM-dd", CultureInfo.InvariantCulture).AddDays(-1).ToString(If(GetThreadLocale = 1033, "MM/dd/yyyy", "dd/MM/yyyy"), CultureInfo.InvariantCulture))
                   p_strXml.Append("</end></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 7014) Then
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK7014", p_strXml)
               End If

               l_oRs.MoveNext
           End While

           l_oRs.Close()
           l_oRs = Nothing

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25007]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25007]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   'Retourne un flux xml d'un filtre avec le type 2006
   '******************************************************
   Private Sub m_InitDataFilter2006(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing

       Try
           l_strSql.Append("select SELECTION, NATURE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" ORDER BY NATURE ASC")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           While (Not (l_oRs.EOF))
               If (CInt(l_oRs.Fields("NATURE").Value) = 8051) Then
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK8051", p_strXml)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 8052) Then
                   ' Only the text from " in " onward is passed, so any parentheses earlier in the
                   ' selection are not seen by m_FormatValue, which cuts between the first "(" and
                   ' the first ")". Without " in ", IndexOf returns -1 and Substring(-1) throws,
                   ' raising [25007].
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString.Substring(l_oRs.Fields("SELECTION").Value.ToString.IndexOf(" in ")), "CHECK8052", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 8053) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString.Substring(l_oRs.Fields("SELECTION").Value.ToString.IndexOf(" in ")), "CHECK8053", p_strXml, p_oCmd)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 8054) Then
                   m_InitMainWinData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK8054", p_strXml)
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 8055) Then
                   p_strXml.Append("<field i=""CHECK8055"">")
                   p_strXml.Append("<item><lab><![CDATA[")
                   ' Same 24-character prefix cut as CHECK5005: a 30-character selection keeps the
                   ' four characters at positions 24 to 27.
                   p_strXml.Append(l_oRs.Fields("SELECTION").Value.ToString().Substring(24, l_oRs.Fields("SELECTION").Value.ToString().Length() - 24 - 1 - 1))
                   p_strXml.Append("]]></lab></item>")
                   p_strXml.Append("</field>")
               ElseIf (CInt(l_oRs.Fields("NATURE").Value) = 8524) Then
                   m_InitPopUpData(l_oRs.Fields("SELECTION").Value.ToString(), "CHECK8524", p_strXml, p_oCmd)
               End If

               l_oRs.MoveNext
           End While

           l_oRs.Close()
           l_oRs = Nothing

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25007]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25007]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   'retourne les valeurs contenuent dans ELEMENTPAY dans un 
   'flux Xml
   '*******************************************************
   Private Sub m_initValue(ByVal p_strIdFilter As String, ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder)
       Dim l_strSql As New System.Text.StringBuilder("", 256)
       Dim l_oRs As Recordset = Nothing
       Dim l_iType As Integer = 0

       Try
           ' IDFILTER is validated by m_SqlNumber before it is used here. That check is what
           ' allows it to be echoed raw into <idfilter> below.
           l_strSql.Append("select LIBELLE, TYPE, UTILISATION, DEFAULTFILTER from FILTERPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))
           l_strSql.Append(" AND {fn rtrim(VPNAME)} = '")
           l_strSql.Append(Entity_Name)
           l_strSql.Append("'")

           p_oCmd.CommandText = l_strSql.ToString

           l_oRs = p_oCmd.Execute()

           ' When no row matches, nothing is appended and l_iType stays 0, so no criteria reader
           ' runs either.
           If l_oRs.EOF = False Then
               p_strXml.Append("<libelle><![CDATA[")
               p_strXml.Append(l_oRs.Fields("LIBELLE").Value)
               p_strXml.Append("]]></libelle>")
               ' The field is assigned late-bound to an Integer, so a null TYPE fails the
               ' conversion and raises [25004].
               l_iType = l_oRs.Fields("TYPE").Value
               ' UTILISATION and DEFAULTFILTER are rendered as 1 or 0. Here a set default flag
               ' gives 1, the reverse of the <val> produced by m_CheckDefaultFilter.
               If l_oRs.Fields("UTILISATION").Value = True Then
                   p_strXml.Append("<utilisation>1</utilisation>")
               Else
                   p_strXml.Append("<utilisation>0</utilisation>")
               End If
               If l_oRs.Fields("DEFAULTFILTER").Value = True Then
                   p_strXml.Append("<dfilter>1</dfilter>")
               Else
                   p_strXml.Append("<dfilter>0</dfilter>")
               End If

               p_strXml.Append("<idfilter>")
               p_strXml.Append(p_strIdFilter)
               p_strXml.Append("</idfilter>")
               p_strXml.Append("<type>")
               p_strXml.Append(l_iType)
               p_strXml.Append("</type>")

           End If

           ' The recordset is closed before the dispatch because each criteria reader executes a
           ' new query on the same Command.
           l_oRs.Close()
           l_oRs = Nothing

           ' TYPE values other than 2000 to 2006 get the header only.
           If l_iType = 2000 Then
               m_InitDataFilter2000(p_strIdFilter, p_oCmd, p_strXml)
           ElseIf l_iType = 2001 Then
               m_InitDataFilter2001(p_strIdFilter, p_oCmd, p_strXml)
           ElseIf l_iType = 2002 Then
               m_InitDataFilter2002(p_strIdFilter, p_oCmd, p_strXml)
           ElseIf l_iType = 2003 Then
               m_InitDataFilter2003(p_strIdFilter, p_oCmd, p_strXml)
           ElseIf l_iType = 2004 Then
               m_InitDataFilter2004(p_strIdFilter, p_oCmd, p_strXml)
           ElseIf l_iType = 2005 Then
               m_InitDataFilter2005(p_strIdFilter, p_oCmd, p_strXml)
           ElseIf l_iType = 2006 Then
               m_InitDataFilter2006(p_strIdFilter, p_oCmd, p_strXml)
           End If

       Catch ex As Exception
           FreeDbContext(l_oRs, Nothing, Nothing, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25004]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25004]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Sub
   '******************************************************
   ' Retourne un flux xml contenant les informations 
   ' concernant le filtre actuel 
   '******************************************************
   Private Sub m_ViewModFilter(ByRef p_strXml As StringBuilder, ByVal p_strIdFilter As String, ByRef p_oCmd As Command)
       Dim l_oCurrency As New SERVEROBRLib.Currency()

       Try
           p_strXml.Append("<dfilter>")
           p_strXml.Append("<val>")
           ' Returns "0" when the filter is already the default; see m_CheckDefaultFilter.
           p_strXml.Append(m_CheckDefaultFilter(p_oCmd, p_strIdFilter))
           p_strXml.Append("</val>")
           p_strXml.Append("</dfilter>")
           p_strXml.Append("<values>")

           ' Must run before the currency list is built, because loading a CHECK6410 criterion
           ' through m_InitMainWinData is what fills m_strSelectedCurrency.
           m_initValue(p_strIdFilter, p_oCmd, p_strXml)

           p_strXml.Append("<TabCurrency><![CDATA[")
           p_strXml.Append(l_oCurrency.GetIsoSmallHtmlList(GetThreadLocale, m_strSelectedCurrency))
           p_strXml.Append("]]></TabCurrency>")
           p_strXml.Append("</values>")
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25002]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25002]" & ex.Message)
           End If
       Finally
           l_oCurrency = Nothing
       End Try
   End Sub
   '******************************************************
   ' Retourne un flux Xml de tout les informations relative
   ' a l'action "ADD" ou "MOD"
   '******************************************************
   Function ImplViewFilter(ByVal p_strCmd As String, ByVal p_strIdFilter As String, ByVal p_strType As String) As String
       Dim l_strXml As New System.Text.StringBuilder("", 4096)
       Dim l_oConnection As New ADODB.Connection
       Dim l_oCommand As New ADODB.Command

       ImplViewFilter = ""

       Try
           ' Setup order: the Command is initialised, then the connection is opened on Dsn_Fi with
           ' client-side cursors and initialised, then the Command is bound to it. Every helper
           ' reuses this one Command.
           InitCommand(l_oCommand, True)
           l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
           l_oConnection.Open(Dsn_Fi)
           InitConnection(l_oConnection)

           l_oCommand.ActiveConnection = l_oConnection

           ' The marker is written only when the user has both read and write privileges.
           If Reading_Privilege = True AndAlso Writting_Privilege = True Then
               l_strXml.Append("<rwprivilege/>")
           End If

           ' String.Compare without options is case-sensitive. "add" or "Mod" therefore match
           ' neither branch, and the result holds at most the privilege marker.
           If (String.Compare(p_strCmd, "ADD") = 0) Then
               m_ViewAddFilter(l_strXml, l_oCommand, p_strType)
           ElseIf (String.Compare(p_strCmd, "MOD") = 0) Then
               m_ViewModFilter(l_strXml, p_strIdFilter, l_oCommand)
           End If

           ' The Command reference is dropped before the connection is closed. The connection is
           ' released here only on the success path; the handler covers failures.
           l_oCommand = Nothing

           l_oConnection.Close()
           l_oConnection = Nothing

           ImplViewFilter = l_strXml.ToString()

       Catch ex As Exception
           ' On failure the Command and connection are handed to FreeDbContext, and the partial
           ' XML is discarded.
           FreeDbContext(Nothing, l_oCommand, l_oConnection, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25003]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25003]" & ex.Message)
           End If
       Finally
           l_strXml = Nothing
       End Try
   End Function
   ''' <summary>
   ''' Saves an existing filter in one transaction. It adjusts DEFAULTFILTER according to the
   ''' filter's scope and the "default" request value. It then replaces all of the filter's
   ''' ELEMENTPAY criteria with those in the request.
   ''' </summary>
   Sub ImplUpdate(ByRef p_oValues As REQUESTDATA)
       Dim l_oConnection As New ADODB.Connection
       Dim l_oCommand As New ADODB.Command
       Dim l_strSql As New System.Text.StringBuilder("", 4096)
       Dim l_strType, l_strFilterID, l_strDefault As String
       Dim l_oRs As Recordset = Nothing
       Dim l_blnUtilisation As Boolean
       Dim l_oEnum As IEnumerator

       Try
           InitCommand(l_oCommand, True)
           l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
           l_oConnection.Open(Dsn_Fi)
           InitConnection(l_oConnection)
           ' All writes below share this transaction and become permanent only at CommitTrans.
           l_oConnection.BeginTrans()

           l_oCommand.ActiveConnection = l_oConnection

           ' Missing or empty request values become "", which m_SqlNumber rejects. A request
           ' without FILTERID, or without type where the type is used, therefore fails before any
           ' row is written.
           l_strType = If(p_oValues.Item("type") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("type").ToString), "", p_oValues.Item("type").ToString)
           l_strFilterID = If(p_oValues.Item("FILTERID") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("FILTERID").ToString), "", p_oValues.Item("FILTERID").ToString)
           l_strDefault = If(p_oValues.Item("default") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("default").ToString), "", p_oValues.Item("default").ToString)

           ' positionne DEFAULFILTER a 0 ou 1, si utilisation vaut 1 puis recherche si IDFILTER est présent dans ELEMENT ( chaque expression )
           l_strSql.Append("select UTILISATION from FILTERPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(l_strFilterID))
           l_strSql.Append(" AND VPNAME = '")
           l_strSql.Append(Entity_Name)
           l_strSql.Append("'")

           l_oCommand.CommandText = l_strSql.ToString
           ' The builder is emptied after each statement is handed to the Command, because the
           ' same StringBuilder carries every statement of this method.
           l_strSql.Remove(0, l_strSql.Length)

           l_oRs = l_oCommand.Execute()

           ' UTILISATION distinguishes a filter shared across the entity (True) from a personal
           ' one. If the filter does not exist in this entity, the recordset is empty and reading
           ' the field raises [25018].
           l_blnUtilisation = l_oRs.Fields("UTILISATION").Value

           l_oRs.Close()
           l_oRs = Nothing

           ' Filtre global
           If l_blnUtilisation = True Then
               ' Making a shared filter the default first clears the flag on every shared filter
               ' of the same type in the entity, then sets it on this one. At most one shared
               ' default per type remains. "YES" must match exactly, case included.
               If String.Compare(l_strDefault, "YES") = 0 Then
                   l_strSql.Append("update FILTERPAY set DEFAULTFILTER = 0 where UTILISATION = 1 AND VPNAME = '")
                   l_strSql.Append(Entity_Name)
                   l_strSql.Append("' AND TYPE = ")
                   l_strSql.Append(m_SqlNumber(l_strType))
                   l_oCommand.CommandText = l_strSql.ToString

                   l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                   l_strSql.Remove(0, l_strSql.Length)

                   l_strSql.Append("update FILTERPAY set DEFAULTFILTER = 1 where IDFILTER = ")
                   l_strSql.Append(m_SqlNumber(l_strFilterID))
                   l_strSql.Append(" AND VPNAME = '")
                   l_strSql.Append(Entity_Name)
                   l_strSql.Append("'")

                   l_oCommand.CommandText = l_strSql.ToString

                   l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                   l_strSql.Remove(0, l_strSql.Length)
               Else
                   ' Any other "default" value, including a missing one, clears the flag on this
                   ' filter only.
                   l_strSql.Append("update FILTERPAY set DEFAULTFILTER = 0 where IDFILTER = ")
                   l_strSql.Append(m_SqlNumber(l_strFilterID))
                   l_strSql.Append(" AND VPNAME = '")
                   l_strSql.Append(Entity_Name)
                   l_strSql.Append("'")

                   l_oCommand.CommandText = l_strSql.ToString

                   l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                   l_strSql.Remove(0, l_strSql.Length)
               End If
           ElseIf String.Compare(l_strDefault, "YES") = 0 Then
               ' For a personal filter, the clearing is limited to the current user's personal
               ' filters of the same type in this entity, before the flag is set on this one.
               l_strSql.Append("update FILTERPAY set DEFAULTFILTER = 0 where UTILISATION = 0 AND VUNAME = '")
               l_strSql.Append(User_Name)
               l_strSql.Append("' AND VPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND TYPE = ")
               l_strSql.Append(m_SqlNumber(l_strType))
               l_oCommand.CommandText = l_strSql.ToString

               l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
               l_strSql.Remove(0, l_strSql.Length)

               l_strSql.Append("update FILTERPAY set DEFAULTFILTER = 1 where IDFILTER = ")
               l_strSql.Append(m_SqlNumber(l_strFilterID))
               l_strSql.Append(" AND VPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("'")

               l_oCommand.CommandText = l_strSql.ToString

               l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
               l_strSql.Remove(0, l_strSql.Length)
           Else
               ' A personal filter that is not to be the default only has its own flag cleared.
               l_strSql.Append("update FILTERPAY set DEFAULTFILTER = 0 where IDFILTER = ")
               l_strSql.Append(m_SqlNumber(l_strFilterID))
               l_strSql.Append(" AND VPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("'")

               l_oCommand.CommandText = l_strSql.ToString

               l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
               l_strSql.Remove(0, l_strSql.Length)
           End If

           ' supression des anciennes valeurs
           l_strSql.Append("DELETE FROM ELEMENTPAY WHERE IDFILTER = ")
           l_strSql.Append(m_SqlNumber(l_strFilterID))

           l_oCommand.CommandText = l_strSql.ToString

           l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
           l_strSql.Remove(0, l_strSql.Length)

           ' on insere une nouvelle fois les valeurs
           l_oEnum = p_oValues.Keys.GetEnumerator()

           While l_oEnum.MoveNext()
               ' Each request key that IsValidNumber accepts is stored as a NATURE code, with its
               ' value as SELECTION; keys it rejects are skipped. The key is appended unquoted as
               ' a number.
               If (IsValidNumber(l_oEnum.Current().ToString) = True) Then
                   l_strSql.Append("insert into ELEMENTPAY (IDFILTER,SELECTION,NATURE) values (")
                   l_strSql.Append(m_SqlNumber(l_strFilterID))
                   l_strSql.Append(",'")
                   ' Single quotes in the stored selection text are doubled so the text stays
                   ' inside its SQL literal; the text is otherwise stored verbatim, untrimmed.
                   l_strSql.Append(p_oValues.Item(l_oEnum.Current().ToString).ToString.Replace("'", "''"))
                   l_strSql.Append("',")
                   l_strSql.Append(l_oEnum.Current().ToString)
                   l_strSql.Append(")")

                   l_oCommand.CommandText = l_strSql.ToString

                   l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                   l_strSql.Remove(0, l_strSql.Length)
               End If
           End While

           ' Commits only after every update, delete and insert has succeeded. Any earlier failure
           ' reaches the handler with the transaction still open.
           l_oConnection.CommitTrans()

           l_oCommand = Nothing

           l_oConnection.Close()
           l_oConnection = Nothing

       Catch ex As Exception
           ' Releases the recordset, Command and connection that are still held before raising
           ' [25018].
           FreeDbContext(l_oRs, l_oCommand, l_oConnection, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25018]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25018]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
           l_strType = Nothing
           l_strFilterID = Nothing
           l_strDefault = Nothing
           l_oEnum = Nothing
       End Try
   End Sub
   ''' <summary>
   ''' Deletes one of the current user's filters unless task data references it. It returns the
   ''' number of references found: 0 means the delete ran, more than 0 means the filter was kept.
   ''' </summary>
   Function ImplDelete(ByVal p_strIdFilter As String) As Integer
       Dim l_oConnection As New ADODB.Connection
       Dim l_oCommand As New ADODB.Command
       Dim l_strSql As New System.Text.StringBuilder("", 4096)
       Dim l_iTransaction As Integer = 0
       Dim l_oRs As Recordset = Nothing
       Dim l_iNum As Integer

       Try
           InitCommand(l_oCommand, True)
           l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
           l_oConnection.Open(Dsn_Fi)
           InitConnection(l_oConnection)
           ' BeginTrans returns the nesting level, which is kept so the handler can pass it to
           ' FreeDbContext.
           l_iTransaction = l_oConnection.BeginTrans()

           l_oCommand.ActiveConnection = l_oConnection

           ' on verifie d'abord si ce filtre n'existe pas pour une action de MODIFICATION MASSIVE
           l_strSql.Append("select count(*) AS CN FROM AP_TASK_DATA where DATANAME in ('expfilter','modmassfilter') AND TINTEGER = ")
           l_strSql.Append(m_SqlNumber(p_strIdFilter))

           l_oCommand.CommandText = l_strSql.ToString
           l_strSql.Remove(0, l_strSql.Length)

           l_oRs = l_oCommand.Execute

           l_iNum = l_oRs.Fields("CN").Value

           l_oRs.Close()
           l_oRs = Nothing

           ' The DELETE also requires the filter to belong to the current user and entity. A
           ' filter owned by someone else is left in place even when unused, and the method still
           ' returns 0.
           If l_iNum = 0 Then

               l_strSql.Append("DELETE FROM FILTERPAY WHERE VUNAME='")
               l_strSql.Append(User_Name)
               l_strSql.Append("' AND VPNAME = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND IDFILTER = ")
               l_strSql.Append(m_SqlNumber(p_strIdFilter))
               l_oCommand.CommandText = l_strSql.ToString

               l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
               l_strSql.Remove(0, l_strSql.Length)

           End If

           ' The transaction is committed in both outcomes; when the filter is in use, nothing was
           ' written.
           l_oConnection.CommitTrans()
           l_oCommand = Nothing

           l_oConnection.Close()
           l_oConnection = Nothing

           ImplDelete = l_iNum
       Catch ex As Exception
           ' Unlike the read-only methods, the transaction level from BeginTrans is passed along
           ' with the recordset, Command and connection.
           FreeDbContext(l_oRs, l_oCommand, l_oConnection, l_iTransaction)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25019]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25019]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
       End Try
   End Function
   ''' <summary>
   ''' Creates a filter from request values and returns 0 on success. It returns 1 when a filter
   ''' with the same label and type already exists, in which case nothing is kept. The new row's
   ''' IDFILTER is found again through a random number and creation timestamp stored with it. The
   ''' criteria are then inserted under that id, all in one transaction.
   ''' </summary>
   Function ImplCreate(ByRef p_oValues As REQUESTDATA) As Integer
       Dim l_oConnection As New ADODB.Connection
       Dim l_oCommand As New ADODB.Command
       Dim l_strSql As New System.Text.StringBuilder("", 4096)
       Dim l_oRandGen As New System.Random
       Dim l_iTransaction As Integer = 0
       Dim l_strDateCreate, l_strRandom, l_strDefaultBit As String
       Dim l_oRs As Recordset = Nothing
       Dim l_strIdFilter As String
       Dim l_iReturn As Integer = 0
       Dim l_oEnum As IEnumerator

       Try
           InitCommand(l_oCommand, True)
           l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
           l_oConnection.Open(Dsn_Fi)
           InitConnection(l_oConnection)
           l_iTransaction = l_oConnection.BeginTrans()

           l_oCommand.ActiveConnection = l_oConnection

           ' Produces an ODBC timestamp escape of the form {ts 'yyyy-MM-dd HH:mm:ss'} filled with
           ' the current local time. The backslashes make t and s literal letters instead of
           ' format specifiers, and \' emits a quote. The result is appended unquoted into SQL, in
           ' the insert and again in the lookup.
           l_strDateCreate = System.DateTime.Now.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
           ' Next(n) returns a value from 0 up to n - 1, where n is the hash code of the Random
           ' object itself. A hash code of 0 would always give 0.
           l_strRandom = l_oRandGen.Next(l_oRandGen.GetHashCode()).ToString()

           ' on devalide tout les autres filtres filtre global
           If String.Compare(p_oValues.Item("who").ToString, "1") = 0 Then
               l_strSql.Append("select IDFILTER from FILTERPAY WHERE DEFAULTFILTER = 1  AND {fn rtrim(VPNAME)} = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND UTILISATION = 1 AND TYPE = ")
               l_strSql.Append(m_SqlNumber(p_oValues.Item("type").ToString()))

               l_oCommand.CommandText = l_strSql.ToString
               l_strSql.Remove(0, l_strSql.Length)

               l_oRs = l_oCommand.Execute()

               ' The old default is cleared only when a default already exists and the new filter
               ' asks to be the default. Only the first returned row's IDFILTER is cleared; with
               ' several existing defaults, the others keep their flag.
               If ((Not (l_oRs.EOF())) AndAlso (Not (p_oValues.Item("default") Is Nothing)) AndAlso (String.Compare(p_oValues.Item("default").ToString(), "YES") = 0)) Then
                   l_strSql.Append("update FILTERPAY SET DEFAULTFILTER = 0 WHERE IDFILTER = ")
                   l_strSql.Append(l_oRs.Fields("IDFILTER").Value)
                   l_strSql.Append(" AND {fn rtrim(VPNAME)} = '")
                   l_strSql.Append(Entity_Name)
                   l_strSql.Append("' AND UTILISATION = 1 AND TYPE = ")
                   l_strSql.Append(m_SqlNumber(p_oValues.Item("type").ToString()))

                   l_oCommand.CommandText = l_strSql.ToString

                   l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                   l_strSql.Remove(0, l_strSql.Length)
               End If

               l_oRs.Close()
               l_oRs = Nothing
           ElseIf String.Compare(p_oValues.Item("who").ToString, "0") = 0 Then
               ' Same as the shared case, but restricted to the current user's personal defaults
               ' of this type.
               l_strSql.Append("select IDFILTER from FILTERPAY WHERE DEFAULTFILTER = 1 AND {fn rtrim(VUNAME)} = '")
               l_strSql.Append(User_Name)
               l_strSql.Append("' AND {fn rtrim(VPNAME)} = '")
               l_strSql.Append(Entity_Name)
               l_strSql.Append("' AND UTILISATION = 0 AND TYPE = ")
               l_strSql.Append(m_SqlNumber(p_oValues.Item("type").ToString()))

               l_oCommand.CommandText = l_strSql.ToString
               l_strSql.Remove(0, l_strSql.Length)

               l_oRs = l_oCommand.Execute()

               If ((Not (l_oRs.EOF())) AndAlso (Not (p_oValues.Item("default") Is Nothing)) AndAlso (String.Compare(p_oValues.Item("default").ToString(), "YES") = 0)) Then
                   l_strSql.Append("update FILTERPAY SET DEFAULTFILTER = 0 WHERE IDFILTER = ")
                   l_strSql.Append(l_oRs.Fields("IDFILTER").Value)
                   l_strSql.Append(" AND {fn rtrim(VUNAME)} = '")
                   l_strSql.Append(User_Name)
                   l_strSql.Append("' AND {fn rtrim(VPNAME)} = '")
                   l_strSql.Append(Entity_Name)
                   l_strSql.Append("' AND UTILISATION = 0 AND TYPE = ")
                   l_strSql.Append(m_SqlNumber(p_oValues.Item("type").ToString()))

                   l_oCommand.CommandText = l_strSql.ToString

                   l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                   l_strSql.Remove(0, l_strSql.Length)
               End If

               l_oRs.Close()
               l_oRs = Nothing
           End If

           'on insere le filtre dans la table filtre
           If ((Not (p_oValues.Item("default") Is Nothing)) AndAlso (String.Compare(p_oValues.Item("default").ToString(), "YES") = 0)) Then
               l_strDefaultBit = "1"
           Else
               l_strDefaultBit = "0"
           End If

           ' "who" passes through m_SqlNumber to become UTILISATION, so "1" stores a shared filter
           ' and "0" a personal one. The label has its quotes doubled and is then trimmed.
           l_strSql.Append("insert into FILTERPAY (VUNAME,LIBELLE,TYPE,UTILISATION,VPNAME,DEFAULTFILTER,RANDOM,DATE_TIME_CREAT) ")
           l_strSql.Append(" VALUES ('")
           l_strSql.Append(User_Name)
           l_strSql.Append("','")
           l_strSql.Append(p_oValues.Item("libelle").ToString.Replace("'", "''").Trim())
           l_strSql.Append("',")
           l_strSql.Append(m_SqlNumber(p_oValues.Item("type").ToString()))
           l_strSql.Append(",")
           l_strSql.Append(m_SqlNumber(p_oValues.Item("who").ToString()))
           l_strSql.Append(",'")
           l_strSql.Append(Entity_Name)
           l_strSql.Append("',")
           l_strSql.Append(l_strDefaultBit)
           l_strSql.Append(",")
           l_strSql.Append(l_strRandom)
           l_strSql.Append(",")
           l_strSql.Append(l_strDateCreate)
           l_strSql.Append(")")

           l_oCommand.CommandText = l_strSql.ToString

           l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
           l_strSql.Remove(0, l_strSql.Length)

           ' test si le filtre existe deja avec ce nom
           l_strSql.Append("SELECT COUNT(IDFILTER) AS NUM FROM FILTERPAY WHERE {fn rtrim(LIBELLE)} = '")
           l_strSql.Append(p_oValues.Item("libelle").ToString.Replace("'", "''").Trim())
           l_strSql.Append("' AND TYPE = ")
           l_strSql.Append(m_SqlNumber(p_oValues.Item("type").ToString()))

           l_oCommand.CommandText = l_strSql.ToString
           l_strSql.Remove(0, l_strSql.Length)

           l_oRs = l_oCommand.Execute()

           If l_oRs.Fields("NUM").Value <> 1 Then
               ' the filter just inserted is rolled back, and the connection closed
               FreeDbContext(l_oRs, l_oCommand, l_oConnection, l_iTransaction)

               l_iReturn = 1
               ' Returning from inside Try still runs the Finally block.
               Return l_iReturn
           End If

           l_oRs.Close()
           l_oRs = Nothing

           ' on recherche l'id du filtre
           l_strSql.Append("select IDFILTER AS ID from FILTERPAY WHERE VUNAME = '")
           l_strSql.Append(User_Name)
           l_strSql.Append("' AND VPNAME = '")
           l_strSql.Append(Entity_Name)
           l_strSql.Append("' AND RANDOM = ")
           l_strSql.Append(l_strRandom)
           l_strSql.Append(" AND DATE_TIME_CREAT = ")
           l_strSql.Append(l_strDateCreate)

           l_oCommand.CommandText = l_strSql.ToString
           l_strSql.Remove(0, l_strSql.Length)

           l_oRs = l_oCommand.Execute
           ' Only the first row is read. If another row carried the same random number and second,
           ' its ID could be the one taken.
           l_strIdFilter = l_oRs.Fields("ID").Value.ToString()

           l_oRs.Close()
           l_oRs = Nothing

           ' on insere les valeurs dans elementpay
           l_oEnum = p_oValues.Keys.GetEnumerator()

           While l_oEnum.MoveNext()
               ' Uses the same key rule as ImplUpdate: each key accepted by IsValidNumber becomes
               ' one ELEMENTPAY row with that NATURE and the value, quotes doubled, as SELECTION.
               If (IsValidNumber(l_oEnum.Current().ToString) = True) Then
                   l_strSql.Append("insert into ELEMENTPAY (IDFILTER,SELECTION,NATURE) values (")
                   l_strSql.Append(l_strIdFilter)
                   l_strSql.Append(",'")
                   l_strSql.Append(p_oValues.Item(l_oEnum.Current().ToString).ToString.Replace("'", "''"))
                   l_strSql.Append("',")
                   l_strSql.Append(l_oEnum.Current().ToString())
                   l_strSql.Append(")")

                   l_oCommand.CommandText = l_strSql.ToString

                   l_oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                   l_strSql.Remove(0, l_strSql.Length)
               End If
           End While

           ' Everything from the default clearing to the criteria becomes permanent here. A
           ' failure before this point leaves the transaction to the handler.
           l_oConnection.CommitTrans()

           l_oCommand = Nothing

           l_oConnection.Close()
           l_oConnection = Nothing

           Return l_iReturn

       Catch ex As Exception
           ' Same cleanup as on the duplicate-label path, with the transaction level from
           ' BeginTrans.
           FreeDbContext(l_oRs, l_oCommand, l_oConnection, l_iTransaction)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25005]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25005]" & ex.Message)
           End If
       Finally
           l_strSql = Nothing
           l_oRandGen = Nothing
           l_strDateCreate = Nothing
           l_strRandom = Nothing
           l_strDefaultBit = Nothing
           l_oEnum = Nothing
           l_strIdFilter = Nothing
       End Try
   End Function
   ''' <summary>
   ''' Returns a paged XML list of the filters the current user may see among the given types. It
   ''' contains pagination data from GetPagination, then a &lt;list&gt; of items with id, label and
   ''' type, plus &lt;util/&gt; or &lt;default/&gt; markers.
   ''' </summary>
   Function ImplLstFilter(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strTypeList As String) As String
       Dim l_strCountSql As New System.Text.StringBuilder("", 1024)
       Dim l_strLstSql As New System.Text.StringBuilder("", 1024)
       Dim l_oConnection As New ADODB.Connection
       Dim l_oCommand As New ADODB.Command
       Dim l_oRs As Recordset = Nothing
       Dim l_strXml As New System.Text.StringBuilder("", 4096)
       Dim l_arrFilter As System.Array = Nothing

       ImplLstFilter = ""

       Try
           InitCommand(l_oCommand, True)
           l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
           l_oConnection.Open(Dsn_Fi)
           InitConnection(l_oConnection)

           l_oCommand.ActiveConnection = l_oConnection

           ' With read and write privileges, the user sees all of their own filters of the listed
           ' types, plus other users' shared filters (UTILISATION = 1) in the same entity.
           If Reading_Privilege = True And Writting_Privilege = True Then
               l_strCountSql.Append("select count(*) AS NUMELMNT from FILTERPAY WHERE ")
               l_strCountSql.Append(" VPNAME = '")
               l_strCountSql.Append(Entity_Name)
               l_strCountSql.Append("'")
               l_strCountSql.Append(" AND VUNAME = '")
               l_strCountSql.Append(User_Name)
               l_strCountSql.Append("'")
               ' p_strTypeList must be a comma-separated list of integers such as "2000,2001".
               ' Anything else makes m_SqlNumberList throw and raises [25000].
               l_strCountSql.Append(" AND TYPE in (" & m_SqlNumberList(p_strTypeList) & ")")
               ' Because of UNION ALL, the count query returns two rows, one count per half of the
               ' union, not a single total.
               l_strCountSql.Append(" UNION ALL ")
               l_strCountSql.Append(" select count(*) AS NUMELMNT from FILTERPAY WHERE ")
               l_strCountSql.Append(" VPNAME = '")
               l_strCountSql.Append(Entity_Name)
               l_strCountSql.Append("'")
               l_strCountSql.Append(" AND VUNAME <> '")
               l_strCountSql.Append(User_Name)
               l_strCountSql.Append("'")
               l_strCountSql.Append(" AND TYPE in (")
               l_strCountSql.Append(m_SqlNumberList(p_strTypeList))
               l_strCountSql.Append(")")
               l_strCountSql.Append(" AND UTILISATION = 1")

               l_strLstSql.Append("select IDFILTER,LIBELLE,TYPE,UTILISATION,DEFAULTFILTER from FILTERPAY WHERE ")
               l_strLstSql.Append(" VPNAME = '")
               l_strLstSql.Append(Entity_Name)
               l_strLstSql.Append("'")
               l_strLstSql.Append(" AND VUNAME = '")
               l_strLstSql.Append(User_Name)
               l_strLstSql.Append("'")
               l_strLstSql.Append(" AND TYPE in (")
               l_strLstSql.Append(m_SqlNumberList(p_strTypeList))
               l_strLstSql.Append(")")
               l_strLstSql.Append(" UNION ALL ")
               l_strLstSql.Append(" select IDFILTER,LIBELLE,TYPE,UTILISATION,DEFAULTFILTER from FILTERPAY WHERE ")
               l_strLstSql.Append(" VPNAME = '")
               l_strLstSql.Append(Entity_Name)
               l_strLstSql.Append("'")
               l_strLstSql.Append(" AND VUNAME <> '")
               l_strLstSql.Append(User_Name)
               l_strLstSql.Append("'")
               l_strLstSql.Append(" AND TYPE in (")
               l_strLstSql.Append(m_SqlNumberList(p_strTypeList))
               l_strLstSql.Append(")")
               l_strLstSql.Append(" AND UTILISATION = 1")
               ' The ORDER BY after the second SELECT sorts the combined result by label.
               l_strLstSql.Append(" ORDER BY LIBELLE ASC")

           ElseIf Reading_Privilege = True Then
               ' With read privilege only, every shared filter of the listed types in the entity
               ' is visible, the user's own included. With neither privilege, both builders stay
               ' empty.
               l_strCountSql.Append("select count(*) AS NUMELMNT from FILTERPAY WHERE ")
               l_strCountSql.Append(" VPNAME = '")
               l_strCountSql.Append(Entity_Name)
               l_strCountSql.Append("'")
               l_strCountSql.Append(" AND TYPE in (")
               l_strCountSql.Append(m_SqlNumberList(p_strTypeList))
               l_strCountSql.Append(")")
               l_strCountSql.Append(" AND UTILISATION = 1")

               l_strLstSql.Append("select IDFILTER,LIBELLE,TYPE,UTILISATION,DEFAULTFILTER from FILTERPAY WHERE ")
               l_strLstSql.Append(" VPNAME = '")
               l_strLstSql.Append(Entity_Name)
               l_strLstSql.Append("'")
               l_strLstSql.Append(" AND UTILISATION = 1")
               l_strLstSql.Append(" AND TYPE in (")
               l_strLstSql.Append(m_SqlNumberList(p_strTypeList))
               l_strLstSql.Append(") ORDER BY LIBELLE ASC")
           End If

           ' Obtention du nombre total d'elements
           l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strCountSql.ToString(), l_oCommand, ""))
           l_oCommand.CommandText = l_strLstSql.ToString()

           l_oRs = l_oCommand.Execute

           ' When there are no rows at all, no <list> element is written.
           If (Not (l_oRs.EOF)) Then

               If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                   ' Skips the rows of earlier pages: page 3 with size 10 moves past 20 rows, then
                   ' GetRows reads up to 10 more. CInt fails on non-numeric page values, raising
                   ' [25000].
                   l_oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                   If Not l_oRs.EOF Then
                       l_arrFilter = l_oRs.GetRows(CInt(p_strPageSize))
                   Else
                       ' A page past the end gives an empty two-dimensional array, so an empty
                       ' <list></list> is written.
                       l_arrFilter = Array.CreateInstance(GetType(System.String), 0, 0)
                   End If
               Else
                   ' Without a current page, the first p_strPageSize rows are returned.
                   l_arrFilter = l_oRs.GetRows(CInt(p_strPageSize))
               End If

               l_oRs.Close()
               l_oRs = Nothing

               l_strXml.Append("<list>")

               ' GetRows returns fields in the first dimension and rows in the second. Indexes 0
               ' to 4 follow the SELECT order IDFILTER, LIBELLE, TYPE, UTILISATION, DEFAULTFILTER,
               ' so any change to that column list must be mirrored here.
               For i As Integer = 0 To l_arrFilter.GetLength(1) - 1
                   l_strXml.Append("<item>")
                   l_strXml.Append("<id>")
                   l_strXml.Append(l_arrFilter.GetValue(0, i).ToString())
                   l_strXml.Append("</id>")
                   l_strXml.Append("<libelle><![CDATA[")
                   l_strXml.Append(l_arrFilter.GetValue(1, i).ToString())
                   l_strXml.Append("]]></libelle>")
                   l_strXml.Append("<type>")
                   l_strXml.Append(l_arrFilter.GetValue(2, i).ToString())
                   l_strXml.Append("</type>")

                   ' The flags appear only as empty marker elements, and only when set.
                   If CBool(l_arrFilter.GetValue(3, i)) = True Then
                       l_strXml.Append("<util/>")
                   End If

                   If CBool(l_arrFilter.GetValue(4, i)) = True Then
                       l_strXml.Append("<default/>")
                   End If

                   l_strXml.Append("</item>")
               Next

               l_strXml.Append("</list>")
           Else
               l_oRs = Nothing
           End If

           l_oCommand = Nothing

           l_oConnection.Close()
           l_oConnection = Nothing

           ImplLstFilter = l_strXml.ToString

       Catch ex As Exception
           ' Releases whatever recordset, Command and connection are still held before raising
           ' [25000].
           FreeDbContext(l_oRs, l_oCommand, l_oConnection, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25000]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25000]" & ex.Message)
           End If
       Finally
           l_strCountSql = Nothing
           l_strLstSql = Nothing
           l_strXml = Nothing

           ' The array is cleared only when GetRows or CreateInstance assigned it.
           If l_arrFilter IsNot Nothing Then
               Array.Clear(l_arrFilter, 0, l_arrFilter.Length)
               l_arrFilter = Nothing
           End If
       End Try
   End Function
   '**************************************************
   'retourne la Sql(pour les filtres 2000)
   '**************************************************
   Private Sub m_SqlTypeFiltre2000(ByRef p_strSqlCount As StringBuilder, ByRef p_strSqlField As StringBuilder, ByVal p_strField As String, ByVal p_strWord As String, ByVal p_strOrder As String)
       Try
           If (String.Compare(p_strField, "2001") = 0) Then
               p_strSqlCount.Append("select count(*) as NUMELMNT from S_APP")

               p_strSqlField.Append("select S_APP.NAM_APP AS ID ,S_APP.NAM_APP AS LABEL from S_APP")

               ' A non-empty word becomes a case-insensitive prefix search, so "ab" matches names
               ' starting with "AB", "ab" or "Ab". Quotes in the word are doubled; "%" or "_"
               ' typed by the user keep their LIKE meaning.
               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" WHERE {fn UCASE(S_APP.NAM_APP)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" WHERE {fn UCASE(S_APP.NAM_APP)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               ' An order value of "1" sorts descending; any other value, including an empty one,
               ' sorts ascending.
               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY S_APP.NAM_APP DESC")
               Else
                   p_strSqlField.Append(" ORDER BY S_APP.NAM_APP ASC")
               End If
           ElseIf (String.Compare(p_strField, "2002") = 0) Then
               ' COUNT(distinct ...) mirrors the DISTINCT in the list query, so both count the
               ' same set of names.
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VPNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               ' The distinct names are selected inside a derived table WMT, and the ordering is
               ' applied to WMT.LABEL outside it.
               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VPNAME AS ID, WMRIGHTENTITY.VPNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then

                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "2003") = 0) Then
               ' Protocols ignore both the search word and the order value; the list is always
               ' every distinct protocol of the entity, in ascending order.
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.PROTOCOLE) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.PROTOCOLE AS ID, WMRIGHTENTITY.PROTOCOLE AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")
               p_strSqlField.Append(") WMT")
               p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
           ElseIf (String.Compare(p_strField, "2004") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VXNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VXNAME AS ID, WMRIGHTENTITY.VXNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "2005") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VCNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")
               ' For Dsn_FiType 2 only null VCNAME values are excluded; otherwise names that are
               ' blank after right-trimming are excluded too. The count branch and the list branch
               ' must apply the same rule.
               If (Dsn_FiType = 2) Then
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If


               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VCNAME AS ID, WMRIGHTENTITY.VCNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If (Dsn_FiType = 2) Then
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           Else
               ' Any other field code is rejected through RaiseComException, inside the same Try
               ' as the valid branches.
               RaiseComException("Unknown field")
           End If
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25015]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25015]" & ex.Message)
           End If
       End Try
   End Sub
   '**************************************************
   'retourne la Sql(pour les filtres 2001)
   '**************************************************
   Private Sub m_SqlTypeFiltre2001(ByRef p_strSqlCount As StringBuilder, ByRef p_strSqlField As StringBuilder, ByVal p_strField As String, ByVal p_strWord As String, ByVal p_strOrder As String)
       Try
           If (String.Compare(p_strField, "3002") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VPNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VPNAME AS ID, WMRIGHTENTITY.VPNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then

                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "3003") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.PROTOCOLE) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.PROTOCOLE AS ID, WMRIGHTENTITY.PROTOCOLE AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")
               p_strSqlField.Append(") WMT")
               p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
           ElseIf (String.Compare(p_strField, "3004") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VXNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VXNAME AS ID, WMRIGHTENTITY.VXNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "3005") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VCNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")
               ' The same Dsn_FiType rule for blank VCNAME values as in the type-2000 builder
               ' applies to both count and list.
               If (Dsn_FiType = 2) Then
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If


               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VCNAME AS ID, WMRIGHTENTITY.VCNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If (Dsn_FiType = 2) Then
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           Else
               RaiseComException("Unknown field")
           End If
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25016]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25016]" & ex.Message)
           End If
       End Try
   End Sub
   '**************************************************
   'retourne la Sql(pour les filtres 2002)
   '**************************************************
   Private Sub m_SqlTypeFiltre2002(ByRef p_strSqlCount As StringBuilder, ByRef p_strSqlField As StringBuilder, ByVal p_strField As String, ByVal p_strWord As String, ByVal p_strOrder As String)
       Try
           If (String.Compare(p_strField, "4002") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VPNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VPNAME AS ID, WMRIGHTENTITY.VPNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then

                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "4003") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.PROTOCOLE) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.PROTOCOLE AS ID, WMRIGHTENTITY.PROTOCOLE AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")
               p_strSqlField.Append(") WMT")
               p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
           ElseIf (String.Compare(p_strField, "4004") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VXNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VXNAME AS ID, WMRIGHTENTITY.VXNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "4005") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VCNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")
               If (Dsn_FiType = 2) Then
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If


               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VCNAME AS ID, WMRIGHTENTITY.VCNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If (Dsn_FiType = 2) Then
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           Else
               RaiseComException("Unknown field")
           End If
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25017]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25017]" & ex.Message)
           End If
       End Try
   End Sub
   '**************************************************
   'retourne la Sql(pour les filtres 2003)
   '**************************************************
   Private Sub m_SqlTypeFiltre2003(ByRef p_strSqlCount As StringBuilder, ByRef p_strSqlField As StringBuilder, ByVal p_strField As String, ByVal p_strWord As String, ByVal p_strOrder As String)
       Try
           If (String.Compare(p_strField, "5001") = 0) Then
               ' The user set is everyone belonging to an entity the current user reaches through
               ' WMRIGHTUSER, as VPNAME or as a non-null VCNAME. m_CheckData applies the same rule
               ' when a chosen user is loaded again.
               p_strSqlCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' AND VCNAME IS NOT NULL)")


               ' The label joins last name and first name with " - ", but the search below matches
               ' on the last name only.
               p_strSqlField.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' AND VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL ASC")
               End If
           ElseIf (String.Compare(p_strField, "5002") = 0) Then
               p_strSqlCount.Append(" select count(*) as NUMELMNT from ENTITE WHERE VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               ' Entities are listed by ID with NOM as the label, and are searched and sorted on
               ' NOM.
               p_strSqlField.Append(" select VPNAME AS ID, NOM AS LABEL from ENTITE WHERE VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(NOM)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(NOM)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY NOM DESC")
               Else
                   p_strSqlField.Append(" ORDER BY NOM ASC")
               End If
           ElseIf (String.Compare(p_strField, "5003") = 0) Then
               p_strSqlCount.Append(" select COUNT(*) AS NUMELMNT from PSFNTRS WHERE")
               p_strSqlCount.Append(" NUMLANG = ")
               ' The catalogs are limited to NUMLANG equal to Num_Lang plus one; for example
               ' Num_Lang "0" selects NUMLANG 1. Count and list use the same value.
               p_strSqlCount.Append(CInt(Num_Lang) + 1)

               ' The label is built as TEXTCOURTFN followed by the code in parentheses. Search and
               ' sort use TEXTCOURTFN.
               p_strSqlField.Append(" select FNNAME AS ID, {fn concat ({fn concat ({fn concat (TEXTCOURTFN,' (')},FNNAME)},')')} AS LABEL FROM PSFNTRS WHERE")
               p_strSqlField.Append(" NUMLANG = ")
               p_strSqlField.Append(CInt(Num_Lang) + 1)

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(TEXTCOURTFN)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(TEXTCOURTFN)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY TEXTCOURTFN DESC")
               Else
                   p_strSqlField.Append(" ORDER BY TEXTCOURTFN ASC")
               End If
           ElseIf (String.Compare(p_strField, "5004") = 0) Then
               p_strSqlCount.Append(" select COUNT(*) AS NUMELMNT from PSSRVC WHERE")
               p_strSqlCount.Append(" NUMLANG = ")
               p_strSqlCount.Append(CInt(Num_Lang) + 1)

               ' Same label shape for services: TEXTCOURTP followed by the VXNAME code in
               ' parentheses, searched and sorted on TEXTCOURTP.
               p_strSqlField.Append(" select VXNAME AS ID, {fn concat ({fn concat ({fn concat (TEXTCOURTP,' (')},VXNAME)},')')} AS LABEL FROM PSSRVC WHERE")
               p_strSqlField.Append(" NUMLANG = ")
               p_strSqlField.Append(CInt(Num_Lang) + 1)

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(TEXTCOURTP)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(TEXTCOURTP)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY TEXTCOURTP DESC")
               Else
                   p_strSqlField.Append(" ORDER BY TEXTCOURTP ASC")
               End If
           Else
               RaiseComException("Unknown field")
           End If
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25020]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25020]" & ex.Message)
           End If
       End Try
   End Sub
   '**************************************************
   'retourne la Sql(pour les filtres 2004)
   '**************************************************
   Private Sub m_SqlTypeFiltre2004(ByRef p_strSqlCount As StringBuilder, ByRef p_strSqlField As StringBuilder, ByVal p_strField As String, ByVal p_strWord As String, ByVal p_strOrder As String)
       Try
           If (String.Compare(p_strField, "6416") = 0) Then
               p_strSqlCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' AND VCNAME IS NOT NULL)")


               p_strSqlField.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' AND VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL ASC")
               End If
           ElseIf (String.Compare(p_strField, "6043") = 0) Then
               p_strSqlCount.Append(" select count(*) as NUMELMNT from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               p_strSqlField.Append(" select ENTITE.VPNAME AS ID,ENTITE.NOM AS LABEL from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM DESC")
               Else
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM ASC")
               End If
           ElseIf (String.Compare(p_strField, "6044") = 0) Then
               p_strSqlCount.Append(" select count(*) as NUMELMNT from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               p_strSqlField.Append(" select ENTITE.VPNAME AS ID,ENTITE.NOM AS LABEL from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM DESC")
               Else
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM ASC")
               End If
           ElseIf (String.Compare(p_strField, "6045") = 0) Then
               ' The account joins and nested entity conditions must stay identical to the
               ' CHECK6045/CHECK6047 branch of m_CheckData. Otherwise values picked here would be
               ' dropped when the filter is reloaded.
               p_strSqlCount.Append("select count(*) as NUMELMNT from CPTE,DEVISE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")

               p_strSqlField.Append("select COMPTE AS ID,COMPTE AS LABEL from CPTE,DEVISE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(COMPTE)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(COMPTE)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY COMPTE DESC")
               Else
                   p_strSqlField.Append(" ORDER BY COMPTE ASC")
               End If
           ElseIf (String.Compare(p_strField, "6046") = 0) Then
               p_strSqlCount.Append(" select count(*) as NUMELMNT from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               p_strSqlField.Append(" select ENTITE.VPNAME AS ID,ENTITE.NOM AS LABEL from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM DESC")
               Else
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM ASC")
               End If
           ElseIf (String.Compare(p_strField, "6047") = 0) Then
               p_strSqlCount.Append("select count(*) as NUMELMNT from CPTE,DEVISE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")

               p_strSqlField.Append("select COMPTE AS ID,COMPTE AS LABEL from CPTE,DEVISE where CPTE.DEVISE=DEVISE.DEVISE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(COMPTE)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(COMPTE)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY COMPTE DESC")
               Else
                   p_strSqlField.Append(" ORDER BY COMPTE ASC")
               End If
           ElseIf (String.Compare(p_strField, "6450") = 0) Then
               ' Same as the 6045 account lookup plus a TYPE_CPTE join that keeps only
               ' CATEGORIE_COMPTE = 2, mirroring the CHECK6450 branch of m_CheckData.
               p_strSqlCount.Append("select count(*) as NUMELMNT from CPTE,DEVISE,TYPE_CPTE where CPTE.DEVISE=DEVISE.DEVISE AND TYPE_CPTE.CATEGORIE_COMPTE = 2 AND TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")

               p_strSqlField.Append("select COMPTE AS ID,COMPTE AS LABEL from CPTE,DEVISE,TYPE_CPTE where CPTE.DEVISE=DEVISE.DEVISE AND TYPE_CPTE.CATEGORIE_COMPTE = 2 AND TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE AND CPTE.CODEAGENCE IN (SELECT CODEAGENCE FROM AGENCE WHERE LIBBANK IN (select {fn rtrim(ENTITE.VPNAME)} from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' UNION select distinct WMRIGHTENTITY.VCNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("' AND WMRIGHTENTITY.VCNAME IS NOT NULL)))")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(COMPTE)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(COMPTE)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY COMPTE DESC")
               Else
                   p_strSqlField.Append(" ORDER BY COMPTE ASC")
               End If
           Else
               RaiseComException("Unknown field")
           End If
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25021]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25021]" & ex.Message)
           End If
       End Try
   End Sub
   '**************************************************
   'retourne la Sql(pour les filtres 2005)
   '**************************************************
   Private Sub m_SqlTypeFiltre2005(ByRef p_strSqlCount As StringBuilder, ByRef p_strSqlField As StringBuilder, ByVal p_strField As String, ByVal p_strWord As String, ByVal p_strOrder As String)
       Try
           If (String.Compare(p_strField, "7010") = 0) Then
               p_strSqlCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' AND VCNAME IS NOT NULL)")

               p_strSqlField.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' AND VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL ASC")
               End If
           ElseIf (String.Compare(p_strField, "7001") = 0) Then
               ' The application list is not scoped to any entity or user; only the optional word
               ' restricts it.
               p_strSqlCount.Append("select count(*) as NUMELMNT from S_APP")

               p_strSqlField.Append("select S_APP.NAM_APP AS ID ,S_APP.NAM_APP AS LABEL from S_APP")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" WHERE {fn UCASE(S_APP.NAM_APP)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" WHERE {fn UCASE(S_APP.NAM_APP)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY S_APP.NAM_APP DESC")
               Else
                   p_strSqlField.Append(" ORDER BY S_APP.NAM_APP ASC")
               End If
           ElseIf (String.Compare(p_strField, "7002") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VPNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VPNAME AS ID, WMRIGHTENTITY.VPNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then

                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VPNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "7003") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.PROTOCOLE) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.PROTOCOLE AS ID, WMRIGHTENTITY.PROTOCOLE AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")
               p_strSqlField.Append(") WMT")
               p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
           ElseIf (String.Compare(p_strField, "7004") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VXNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")

               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VXNAME AS ID, WMRIGHTENTITY.VXNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VXNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           ElseIf (String.Compare(p_strField, "7005") = 0) Then
               p_strSqlCount.Append(" select COUNT(distinct WMRIGHTENTITY.VCNAME) AS NUMELMNT from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("'")
               If (Dsn_FiType = 2) Then
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlCount.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If


               p_strSqlField.Append("select WMT.ID, WMT.LABEL FROM (")
               p_strSqlField.Append(" select distinct WMRIGHTENTITY.VCNAME AS ID, WMRIGHTENTITY.VCNAME AS LABEL from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("'")

               If (Dsn_FiType = 2) Then
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL")
               Else
                   p_strSqlField.Append(" AND WMRIGHTENTITY.VCNAME IS NOT NULL AND {fn rtrim(WMRIGHTENTITY.VCNAME)} <> ''")
               End If

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(WMRIGHTENTITY.VCNAME)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               p_strSqlField.Append(") WMT")

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY WMT.LABEL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY WMT.LABEL ASC")
               End If
           Else
               RaiseComException("Unknown field")
           End If
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25022]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25022]" & ex.Message)
           End If
       End Try
   End Sub
   '**************************************************
   'retourne la Sql(pour les filtres 2006)
   '**************************************************
   Private Sub m_SqlTypeFiltre2006(ByRef p_strSqlCount As StringBuilder, ByRef p_strSqlField As StringBuilder, ByVal p_strField As String, ByVal p_strWord As String, ByVal p_strOrder As String)
       Try
           If (String.Compare(p_strField, "8524") = 0) Then
               p_strSqlCount.Append("select count(*) as NUMELMNT from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlCount.Append(User_Name)
               p_strSqlCount.Append("' AND VCNAME IS NOT NULL)")


               p_strSqlField.Append("select UTILS.VUNAME AS ID, {fn concat ({fn concat (UTILS.NOM_UTIL,' - ')},UTILS.PRENOM_UTIL)} AS LABEL from UTILS WHERE VPNAME in (select distinct VPNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' UNION select distinct VCNAME FROM WMRIGHTENTITY,WMRIGHTUSER WHERE WMRIGHTENTITY.WMREID = WMRIGHTUSER.WMREID AND VUNAME = '")
               p_strSqlField.Append(User_Name)
               p_strSqlField.Append("' AND VCNAME IS NOT NULL)")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(UTILS.NOM_UTIL)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL DESC")
               Else
                   p_strSqlField.Append(" ORDER BY UTILS.NOM_UTIL ASC")
               End If
           ElseIf (String.Compare(p_strField, "8052") = 0) Then
               ' Unlike the 6043 and 6044 lookups, the entity subquery here takes only
               ' WMRIGHTENTITY.VPNAME for the current entity, with no VCNAME union.
               p_strSqlCount.Append(" select count(*) as NUMELMNT from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("')")

               p_strSqlField.Append(" select ENTITE.VPNAME AS ID,ENTITE.NOM AS LABEL from ENTITE where ENTITE.TYPE_PARTENAIRE=1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("')")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM DESC")
               Else
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM ASC")
               End If
           ElseIf (String.Compare(p_strField, "8053") = 0) Then
               p_strSqlCount.Append(" select count(*) as NUMELMNT from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlCount.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlCount.Append(Entity_Name)
               p_strSqlCount.Append("')")

               p_strSqlField.Append(" select ENTITE.VPNAME AS ID,ENTITE.NOM AS LABEL from ENTITE where ENTITE.TYPE_PARTENAIRE<>1 and ENTITE.VPNAME in (select distinct WMRIGHTENTITY.VPNAME from WMRIGHTENTITY WHERE")
               p_strSqlField.Append(" WMRIGHTENTITY.WMVPNAME = '")
               p_strSqlField.Append(Entity_Name)
               p_strSqlField.Append("')")

               If Not String.IsNullOrEmpty((p_strWord.Trim())) Then
                   p_strSqlCount.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlCount.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlCount.Append("%')}")

                   p_strSqlField.Append(" AND {fn UCASE(ENTITE.NOM)} like {fn UCASE('")
                   p_strSqlField.Append(p_strWord.Trim.Replace("'", "''"))
                   p_strSqlField.Append("%')}")
               End If

               If (String.Compare(p_strOrder, "1") = 0) Then
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM DESC")
               Else
                   p_strSqlField.Append(" ORDER BY ENTITE.NOM ASC")
               End If
           Else
               RaiseComException("Unknown field")
           End If
       Catch ex As Exception
           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25023]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25023]" & ex.Message)
           End If
       End Try
   End Sub
   '**************************************************
   'retourne sous forme de flux xml la lste des valeurs
   'relative au champ selectionne 
   '***************************************************
   Function ImplGetCritere(ByRef p_oValues As REQUESTDATA) As String
       Dim l_strSqlCount As New System.Text.StringBuilder("", 1024)
       Dim l_strSqlField As New System.Text.StringBuilder("", 1024)
       Dim l_oConnection As New ADODB.Connection
       Dim l_oCommand As New ADODB.Command
       Dim l_oRs As Recordset = Nothing
       Dim l_strXml As New System.Text.StringBuilder("", 8192)

       ImplGetCritere = ""

       Dim l_strFilterType, l_strField, l_strOrder, l_strWord, l_strPGNB, l_strPGCUR As String

       Try
           InitCommand(l_oCommand, True)
           l_oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
           l_oConnection.Open(Dsn_Fi)
           InitConnection(l_oConnection)

           l_oCommand.ActiveConnection = l_oConnection

           ' Missing or empty request values fall back to "", except the page size, which defaults
           ' to "20", and the current page, which defaults to "1".
           l_strFilterType = If(p_oValues.Item("FILTERTYPE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("FILTERTYPE").ToString), "", p_oValues.Item("FILTERTYPE").ToString)
           l_strField = If(p_oValues.Item("FIELD") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("FIELD").ToString), "", p_oValues.Item("FIELD").ToString)
           l_strWord = If(p_oValues.Item("word") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("word").ToString), "", p_oValues.Item("word").ToString)
           l_strOrder = If(p_oValues.Item("order") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("order").ToString), "", p_oValues.Item("order").ToString)
           l_strPGNB = If(p_oValues.Item("PG_NB") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("PG_NB").ToString), "20", p_oValues.Item("PG_NB").ToString)
           l_strPGCUR = If(p_oValues.Item("PG_CUR") Is Nothing OrElse String.IsNullOrEmpty(p_oValues.Item("PG_CUR").ToString), "1", p_oValues.Item("PG_CUR").ToString)

           ' Recuperation de la requete Sql.
           If (String.Compare(l_strFilterType, "filtertype2000") = 0) Then
               m_SqlTypeFiltre2000(l_strSqlCount, l_strSqlField, l_strField, l_strWord, l_strOrder)
           ElseIf (String.Compare(l_strFilterType, "filtertype2001") = 0) Then
               m_SqlTypeFiltre2001(l_strSqlCount, l_strSqlField, l_strField, l_strWord, l_strOrder)
           ElseIf (String.Compare(l_strFilterType, "filtertype2002") = 0) Then
               m_SqlTypeFiltre2002(l_strSqlCount, l_strSqlField, l_strField, l_strWord, l_strOrder)
           ElseIf (String.Compare(l_strFilterType, "filtertype2003") = 0) Then
               m_SqlTypeFiltre2003(l_strSqlCount, l_strSqlField, l_strField, l_strWord, l_strOrder)
           ElseIf (String.Compare(l_strFilterType, "filtertype2004") = 0) Then
               m_SqlTypeFiltre2004(l_strSqlCount, l_strSqlField, l_strField, l_strWord, l_strOrder)
           ElseIf (String.Compare(l_strFilterType, "filtertype2005") = 0) Then
               m_SqlTypeFiltre2005(l_strSqlCount, l_strSqlField, l_strField, l_strWord, l_strOrder)
           ElseIf (String.Compare(l_strFilterType, "filtertype2006") = 0) Then
               m_SqlTypeFiltre2006(l_strSqlCount, l_strSqlField, l_strField, l_strWord, l_strOrder)
           Else
               RaiseComException("Unknown type")
           End If

           ' The privilege marker is written only when the user has both read and write
           ' privileges, as in the other entry points.
           If Reading_Privilege = True And Writting_Privilege = True Then
               l_strXml.Append("<rwprivilege/>")
           End If

           ' The request parameters are echoed raw, except the word, which is trimmed and placed
           ' in CDATA.
           l_strXml.Append("<data>")

           l_strXml.Append("<field>")
           l_strXml.Append(l_strField)
           l_strXml.Append("</field>")

           l_strXml.Append("<filtertype>")
           l_strXml.Append(l_strFilterType)
           l_strXml.Append("</filtertype>")

           l_strXml.Append("<order>")
           l_strXml.Append(l_strOrder)
           l_strXml.Append("</order>")

           l_strXml.Append("<word><![CDATA[")
           l_strXml.Append(l_strWord.Trim())
           l_strXml.Append("]]></word>")

           l_strXml.Append("</data>")

           ' GetPagination receives the page, the size and the count SQL, running on the same
           ' Command before the list query replaces its CommandText.
           l_strXml.Append(GetPagination(l_strPGCUR, l_strPGNB, l_strSqlCount.ToString(), l_oCommand, ""))
           ' LimitSql receives the full ordered list query with the page size, current page and
           ' Dsn_FiType, and its result is what actually runs.
           l_oCommand.CommandText = LimitSql(l_strSqlField.ToString(), l_strPGNB, l_strPGCUR, Dsn_FiType)

           l_strSqlField.Remove(0, l_strSqlField.Length)

           l_oRs = l_oCommand.Execute

           l_strXml.Append("<list>")

           ' ID and LABEL are trimmed before being written, and <list> is written even when the
           ' page is empty.
           If Not (l_oRs.EOF) Then
               While (Not (l_oRs.EOF))
                   l_strXml.Append("<item>")
                   l_strXml.Append("<id><![CDATA[")
                   l_strXml.Append(l_oRs.Fields("ID").Value.ToString.Trim)
                   l_strXml.Append("]]></id>")
                   l_strXml.Append("<libelle><![CDATA[")
                   l_strXml.Append(l_oRs.Fields("LABEL").Value.ToString.Trim)
                   l_strXml.Append("]]></libelle>")
                   l_strXml.Append("</item>")

                   l_oRs.MoveNext()
               End While
           End If

           l_strXml.Append("</list>")

           l_oRs.Close()
           l_oRs = Nothing

           l_oCommand = Nothing

           l_oConnection.Close()
           l_oConnection = Nothing

           ImplGetCritere = l_strXml.ToString()

       Catch ex As Exception
           ' On failure, the recordset, Command and connection still held are passed to
           ' FreeDbContext before the error is raised with [25014].
           FreeDbContext(l_oRs, l_oCommand, l_oConnection, 0)

           If Not WriteStackTrace Then
               WriteStackTrace = True
               RaiseComException("[25014]" & ex.Message() & "<!--" & ex.StackTrace() & "-->")
           Else
               RaiseComException("[25014]" & ex.Message)
           End If
       Finally
           l_strFilterType = Nothing
           l_strField = Nothing
           l_strOrder = Nothing
           l_strWord = Nothing
           l_strPGNB = Nothing
           l_strPGCUR = Nothing

           l_strSqlCount = Nothing
           l_strSqlField = Nothing
           l_strXml = Nothing
       End Try
   End Function

End Class
