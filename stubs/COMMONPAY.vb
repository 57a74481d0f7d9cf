' Stand-in for COMMONPAY.TOOLS, the maker's shared library that BASE inherits (not served
' anywhere). Only the members the Impl classes call, each written from its call sites.
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports ADODB

Namespace COMMONPAY

    Public Class TOOLS

        <Runtime.InteropServices.DllImport("kernel32.dll")>
        Private Shared Function GetThreadLocale() As Integer
        End Function

        Public Function GetPagination(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strCountSql As String, ByRef p_oCmd As Command, Optional ByVal p_strExtra As String = "") As String
            ' The count SQL names its one column NUMELMNT, its rows are added (a UNION ALL of
            ' counts, as LstFilter's); an empty current page is page 1.
            Dim l_iPageSize As Integer = Math.Max(1, CInt(p_strPageSize))
            Dim l_iCurrent As Integer = If(String.IsNullOrEmpty(p_strCurrentPage), 1, CInt(p_strCurrentPage))
            p_oCmd.CommandText = p_strCountSql
            Dim l_oRs As Recordset = p_oCmd.Execute()
            Dim l_lngCount As Long = 0
            While Not l_oRs.EOF
                l_lngCount += CLng(l_oRs.Fields(0).Value)
                l_oRs.MoveNext()
            End While
            l_oRs.Close()
            Dim l_lngMaxPages As Long = Math.Max(1, (l_lngCount + l_iPageSize - 1) \ l_iPageSize)
            Return "<pagination><pagesize>" & l_iPageSize & "</pagesize><numelmt>" & l_lngCount & "</numelmt><maxpages>" & l_lngMaxPages & "</maxpages><currentpage>" & l_iCurrent & "</currentpage></pagination>"
        End Function

        Public Function LimitSql(ByVal p_strSql As String, ByVal p_strPageSize As String, ByVal p_strCurrentPage As String, ByVal p_iDsnFiType As Short) As String
            ' The rows of one page: Oracle's ROWNUM form for DsnFiType 2 (row number in SQLROWNUM, which the callers skip), SQL Server's OFFSET/FETCH for 1.
            Dim l_iPageSize As Integer = CInt(p_strPageSize)
            Dim l_iFirst As Integer = (If(String.IsNullOrEmpty(p_strCurrentPage), 1, CInt(p_strCurrentPage)) - 1) * l_iPageSize
            If p_iDsnFiType = 1 Then Return p_strSql & " OFFSET " & l_iFirst & " ROWS FETCH NEXT " & l_iPageSize & " ROWS ONLY"
            Return "SELECT * FROM (SELECT LIMITSQL_T.*, ROWNUM AS SQLROWNUM FROM (" & p_strSql & ") LIMITSQL_T WHERE ROWNUM <= " & (l_iFirst + l_iPageSize) & ") WHERE SQLROWNUM > " & l_iFirst
        End Function

        Public Function GetTagValue(ByVal p_strXPath As String, ByVal p_oNavigator As XPathNavigator, ByVal p_oNsMgr As XmlNamespaceManager) As String
            Dim l_oNode As XPathNavigator = p_oNavigator.SelectSingleNode(p_strXPath, p_oNsMgr)
            Return If(l_oNode Is Nothing, "", l_oNode.Value)
        End Function

        Public Sub DbDataBinding(ByRef p_strXml As StringBuilder, ByRef p_oRs As Recordset, ByVal p_blnFlag1 As Boolean, ByVal p_blnFlag2 As Boolean)
            ' One <col i="NAME"> a field of the current row but LimitSql's row number; p_blnFlag1
            ' writes dates in the thread locale's order, p_blnFlag2 leaves out NULL fields.
            For l_i As Integer = 0 To p_oRs.Fields.Count - 1
                Dim l_objValue As Object = p_oRs.Fields(l_i).Value
                If (p_blnFlag2 AndAlso l_objValue Is DBNull.Value) OrElse p_oRs.Fields(l_i).Name = "SQLROWNUM" Then Continue For
                p_strXml.Append("<col i=""").Append(p_oRs.Fields(l_i).Name).Append("""><![CDATA[")
                If p_blnFlag1 AndAlso TypeOf l_objValue Is Date Then
                    p_strXml.Append(CDate(l_objValue).ToString(If(GetThreadLocale() = 1033, "MM/dd/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm:ss")))
                Else
                    p_strXml.Append(DbElmntBinding(p_oRs, l_i))
                End If
                p_strXml.Append("]]></col>")
            Next
        End Sub

        Public Function DbElmntBinding(ByRef p_oRs As Recordset, ByVal p_iIndex As Integer) As String
            ' The text of one field of the current row: "" for NULL, invariant numbers and ISO dates.
            Dim l_objValue As Object = p_oRs.Fields(p_iIndex).Value
            If l_objValue Is DBNull.Value OrElse l_objValue Is Nothing Then Return ""
            If TypeOf l_objValue Is Date Then Return CDate(l_objValue).ToString("yyyy-MM-dd HH:mm:ss")
            If TypeOf l_objValue Is Byte() Then Return Convert.ToBase64String(CType(l_objValue, Byte()))
            Return Convert.ToString(l_objValue, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Sub FormatRequest(ByRef p_oCmd As Command, ByVal p_iFilterId As Object, ByRef p_strWhere As StringBuilder)
            ' A saved filter (WMFILTER) is one ELEMENTPAY row a criterion, whose SELECTION is
            ' the SQL condition of that criterion: each is added with AND.
            Dim l_oRs As Recordset = Query(p_oCmd, "SELECT SELECTION FROM ELEMENTPAY WHERE IDFILTER = ? ORDER BY NATURE", p_iFilterId)
            While Not l_oRs.EOF
                If Not String.IsNullOrWhiteSpace(l_oRs.Fields(0).Value.ToString()) Then p_strWhere.Append(" AND ").Append(l_oRs.Fields(0).Value.ToString().Trim())
                l_oRs.MoveNext()
            End While
            l_oRs.Close()
        End Sub

        Public Sub FormatField(ByRef p_oCmd As Command, ByVal p_strIdModel As String, ByRef p_objField As Hashtable, ByRef p_strField As StringBuilder, ByRef p_strXml As StringBuilder)
            ' A display model is saved like a filter: one ELEMENTPAY row a column, NATURE its
            ' field id and SELECTION its column. The caller gets the SELECT list, the field ids
            ' by column name and the <item i="id"/> list.
            Dim l_oRs As Recordset = Query(p_oCmd, "SELECT NATURE, SELECTION FROM ELEMENTPAY WHERE IDFILTER = ? ORDER BY NATURE", p_strIdModel)
            While Not l_oRs.EOF
                Dim l_strId As String = l_oRs.Fields(0).Value.ToString()
                Dim l_strColumn As String = l_oRs.Fields(1).Value.ToString().Trim()
                p_strXml.Append("<item i=""").Append(l_strId).Append("""/>")
                p_objField.Add(l_strColumn.Substring(l_strColumn.LastIndexOf("."c) + 1), l_strId)
                If p_strField.Length > 0 Then p_strField.Append(",")
                p_strField.Append(l_strColumn)
                l_oRs.MoveNext()
            End While
            l_oRs.Close()
        End Sub

        Public Function FormatISOAmount(ByVal p_strCurrency As String, ByVal p_dblAmount As Double) As String
            ' As many decimals as the currency has minor units (ISO 4217).
            Dim l_iDecimals As Integer = 2
            Select Case If(p_strCurrency, "").Trim().ToUpperInvariant()
                Case "BIF", "CLP", "DJF", "GNF", "ISK", "JPY", "KMF", "KRW", "PYG", "RWF", "UGX", "VND", "VUV", "XAF", "XOF", "XPF"
                    l_iDecimals = 0
                Case "BHD", "IQD", "JOD", "KWD", "LYD", "OMR", "TND"
                    l_iDecimals = 3
            End Select
            Return p_dblAmount.ToString("F" & l_iDecimals, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function AmountToDbl(ByVal p_strAmount As String) As Double
            ' Amounts read from the database as text, with a comma or a point for decimals.
            If String.IsNullOrWhiteSpace(p_strAmount) Then Return 0
            Return Double.Parse(p_strAmount.Trim().Replace(" ", "").Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function GetDateFromJulian(ByVal p_iJulian As Integer) As String
            ' The inverse of ImplConvertDateToJulian: Julian day 2440588 is 1970-01-01, written
            ' month first for the 1033 thread locale and day first otherwise.
            Return New Date(1970, 1, 1).AddDays(p_iJulian - 2440588).ToString(If(GetThreadLocale() = 1033, "MM/dd/yyyy", "dd/MM/yyyy"), Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function Base64ToTxt(ByVal p_strText As String) As String
            Return Encoding.UTF8.GetString(Convert.FromBase64String(p_strText))
        End Function

        Public Function TxtToBase64(ByVal p_strText As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strText))
        End Function

        Public Function TranslateCause(ByVal p_strCause As String) As String
            ' No translation table is shipped: the cause is shown as the partner sent it.
            Return If(p_strCause, "").Trim()
        End Function

        Public Function XmlEncode(ByVal p_strText As String) As String
            Return Security.SecurityElement.Escape(If(p_strText, ""))
        End Function

        Public Function IsValidNumber(ByVal p_strText As String) As Boolean
            ' A whole number written with digits only (the numeric keys of a posted form).
            Return Not String.IsNullOrEmpty(p_strText) AndAlso p_strText.All(Function(c) Char.IsAsciiDigit(c))
        End Function

        Public Function GetUsrLang(ByVal p_strUser As String, ByRef p_oCmd As Command) As Integer
            ' The user's language number (UTILS.NUMLANG), 0 when the user has none.
            Dim l_oRs As Recordset = Query(p_oCmd, "SELECT NUMLANG FROM UTILS WHERE VUNAME = ?", p_strUser)
            GetUsrLang = If(l_oRs.EOF OrElse l_oRs.Fields(0).Value Is DBNull.Value, 0, CInt(l_oRs.Fields(0).Value))
            l_oRs.Close()
        End Function

        Public Sub GetLstNotif(ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder, ByVal p_strEntity As String)
            ' The entity's notification groups, offered as the report's alert groups (GRP1, GRP2).
            Dim l_oRs As Recordset = Query(p_oCmd, "SELECT GRPNAME FROM WMNOTIFGRP WHERE VPNAME = ? ORDER BY GRPNAME", p_strEntity)
            p_strXml.Append("<lstnotif>")
            While Not l_oRs.EOF
                p_strXml.Append("<item><![CDATA[").Append(l_oRs.Fields(0).Value.ToString()).Append("]]></item>")
                l_oRs.MoveNext()
            End While
            p_strXml.Append("</lstnotif>")
            l_oRs.Close()
        End Sub

        Public Sub goAsyncMode(ByRef p_strIdAll As String, ByRef p_strListId As String, ByRef p_strFormat As String, ByRef p_strCmdName As String, ByRef p_strProcess As StringBuilder, ByRef p_arrListId As String(), ByRef p_oCmd As Command, ByVal p_strTable As String, ByVal p_strIdColumn As String, ByVal p_strExtra As String, ByVal p_blnFlag As Boolean)
            ' The choices of a paged list: NB_REF (p_strCmdName) and NB_REF_RMV (p_strFormat) are
            ' "µname=id" items. With NB_REF_ALL = "ALL", p_strListId (the list's own query, on
            ' p_strTable) becomes the comma list of its ids and p_strProcess the removed ids;
            ' otherwise p_arrListId holds the NB_REF items, from index 1.
            p_arrListId = If(p_strCmdName, "").Split("µ"c)
            If String.Compare(p_strIdAll, "ALL") <> 0 Then Exit Sub
            For Each l_strItem As String In If(p_strFormat, "").Split("µ"c).Skip(1)
                If p_strProcess.Length > 0 Then p_strProcess.Append(",")
                p_strProcess.Append(l_strItem.Substring(l_strItem.IndexOf("="c) + 1))
            Next
            If String.IsNullOrEmpty(p_strListId) Then Exit Sub
            If Not Text.RegularExpressions.Regex.IsMatch(p_strListId, "^\s*SELECT\s[^;]*\sFROM\s+" & p_strTable & "\s[^;]*$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Throw New ArgumentException("Invalid list request")
            End If
            Dim l_oRs As Recordset = Query(p_oCmd, p_strListId)
            Dim l_lstIds As New List(Of String)
            While Not l_oRs.EOF
                l_lstIds.Add(l_oRs.Fields(0).Value.ToString())
                l_oRs.MoveNext()
            End While
            l_oRs.Close()
            p_strListId = String.Join(",", l_lstIds)
        End Sub

        ''' <summary>Runs p_strSql with its values on the connection of p_oCmd, leaving p_oCmd as it was.</summary>
        Private Shared Function Query(ByVal p_oCmd As Command, ByVal p_strSql As String, ParamArray p_arrValues As Object()) As Recordset
            Dim l_oCmd As New Command With {.ActiveConnection = p_oCmd.ActiveConnection, .CommandTimeout = p_oCmd.CommandTimeout, .CommandText = p_strSql}
            For Each l_objValue As Object In p_arrValues
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 0, l_objValue))
            Next
            Return l_oCmd.Execute()
        End Function

    End Class

End Namespace
