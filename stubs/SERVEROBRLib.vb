' Stand-in for SERVEROBRLib, the maker's COM server of shared objects (not served anywhere).
' Only what the Impl classes call: Currency lists ISO currencies as HTML options from .NET's
' region data; FastXmlFile reads an XML file element by element over System.Xml.
Imports System.Globalization
Imports System.Xml

Namespace SERVEROBRLib

    Public Class Currency
        ''' <summary>The option list of every ISO currency code the regions of .NET know, sorted;
        ''' the codes in p_strSelected (comma-separated) are marked selected.</summary>
        Public Function GetIsoSmallHtmlList(ByVal p_iLcid As Integer, ByVal p_strSelected As String) As String
            Dim l_lstSelected As String() = If(p_strSelected, "").Split(","c).Select(Function(s) s.Trim().ToUpperInvariant()).ToArray()
            Dim l_strCodes = CultureInfo.GetCultures(CultureTypes.SpecificCultures).Where(Function(c) c.LCID <> 4096 AndAlso Not c.IsNeutralCulture).Select(Function(c) New RegionInfo(c.Name).ISOCurrencySymbol).Where(Function(s) s.Length = 3).Distinct().OrderBy(Function(s) s, StringComparer.Ordinal)
            Dim l_strHtml As New Text.StringBuilder()
            For Each l_strCode As String In l_strCodes
                l_strHtml.Append("<option value=""").Append(l_strCode).Append("""")
                If l_lstSelected.Contains(l_strCode) Then l_strHtml.Append(" selected")
                l_strHtml.Append(">").Append(l_strCode).Append("</option>")
            Next
            Return l_strHtml.ToString()
        End Function
    End Class

    ''' <summary>Reads the elements of one qualified name from a file, one at a time.</summary>
    Public Class FastXmlFile
        Private m_strPath As String
        Private m_strTag As String
        Private m_oReader As XmlReader

        Public Sub SetDoc(ByVal p_strPath As String)
            CloseDoc()
            m_strPath = p_strPath
        End Sub

        ''' <summary>The outer XML of the first element named p_strTag, "" when there is none.</summary>
        Public Function FirstXMLValue(ByVal p_strTag As String) As Object
            CloseDoc()
            m_strTag = p_strTag
            m_oReader = XmlReader.Create(m_strPath)
            Return NextXMLValue()
        End Function

        ''' <summary>The outer XML of the next element of the last FirstXMLValue's name, "" at the end.</summary>
        Public Function NextXMLValue() As Object
            If m_oReader Is Nothing Then Return ""
            While Not m_oReader.EOF
                If m_oReader.NodeType = XmlNodeType.Element AndAlso m_oReader.Name = m_strTag Then
                    ' The element as the file writes it: the reader would repeat on it the namespace
                    ' declarations of its ancestors, which the callers declare again (or, default, not at all).
                    Dim l_lstOwn As New List(Of String)
                    While m_oReader.MoveToNextAttribute()
                        If m_oReader.Name = "xmlns" OrElse m_oReader.Prefix = "xmlns" Then l_lstOwn.Add(m_oReader.Name)
                    End While
                    m_oReader.MoveToElement()
                    Dim l_strXml As String = m_oReader.ReadOuterXml()
                    Dim l_iEnd As Integer = l_strXml.IndexOf(">"c)
                    Return Text.RegularExpressions.Regex.Replace(l_strXml.Substring(0, l_iEnd), "\s(xmlns(?::[\w.-]+)?)=""[^""]*""", Function(m) If(l_lstOwn.Contains(m.Groups(1).Value), m.Value, "")) & l_strXml.Substring(l_iEnd)
                End If
                m_oReader.Read()
            End While
            Return ""
        End Function

        Public Sub CloseDoc()
            If m_oReader IsNot Nothing Then m_oReader.Dispose()
            m_oReader = Nothing
        End Sub
    End Class

    Public Class FastXmlFileClass
        Inherits FastXmlFile
    End Class

End Namespace
