' Stand-in for COMMONPAY.TOOLS, the maker's shared library that BASE inherits (not served
' anywhere). Only the members the Impl classes call, each written from its call sites.
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports ADODB

Namespace COMMONPAY

    Public Class TOOLS

        Public Function GetPagination(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strCountSql As String, ByRef p_oCmd As Command, Optional ByVal p_strExtra As String = "") As String
            Throw New NotImplementedException()
        End Function

        Public Function LimitSql(ByVal p_strSql As String, ByVal p_strPageSize As String, ByVal p_strCurrentPage As String, ByVal p_iDsnFiType As Short) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetTagValue(ByVal p_strXPath As String, ByVal p_oNavigator As XPathNavigator, ByVal p_oNsMgr As XmlNamespaceManager) As String
            Throw New NotImplementedException()
        End Function

        Public Sub DbDataBinding(ByRef p_strXml As StringBuilder, ByRef p_oRs As Recordset, ByVal p_blnFlag1 As Boolean, ByVal p_blnFlag2 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Function DbElmntBinding(ByRef p_oRs As Recordset, ByVal p_iIndex As Integer) As String
            Throw New NotImplementedException()
        End Function

        Public Sub FormatRequest(ByRef p_oCmd As Command, ByVal p_iFilterId As Object, ByRef p_strWhere As StringBuilder)
            Throw New NotImplementedException()
        End Sub

        Public Sub FormatField(ByRef p_oCmd As Command, ByVal p_strIdModel As String, ByRef p_objField As Hashtable, ByRef p_strField As StringBuilder, ByRef p_strXml As StringBuilder)
            Throw New NotImplementedException()
        End Sub

        Public Function FormatISOAmount(ByVal p_strCurrency As String, ByVal p_dblAmount As Double) As String
            Throw New NotImplementedException()
        End Function

        Public Function AmountToDbl(ByVal p_strAmount As String) As Double
            Throw New NotImplementedException()
        End Function

        Public Function GetDateFromJulian(ByVal p_iJulian As Integer) As String
            Throw New NotImplementedException()
        End Function

        Public Function Base64ToTxt(ByVal p_strText As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function TxtToBase64(ByVal p_strText As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function TranslateCause(ByVal p_strCause As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function XmlEncode(ByVal p_strText As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function IsValidNumber(ByVal p_strText As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetUsrLang(ByVal p_strUser As String, ByRef p_oCmd As Command) As Integer
            Throw New NotImplementedException()
        End Function

        Public Sub GetLstNotif(ByRef p_oCmd As Command, ByRef p_strXml As StringBuilder, ByVal p_strEntity As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub goAsyncMode(ByRef p_strIdAll As String, ByRef p_strListId As String, ByRef p_strFormat As String, ByRef p_strCmdName As String, ByRef p_strProcess As StringBuilder, ByRef p_arrListId As String(), ByRef p_oCmd As Command, ByVal p_strTable As String, ByVal p_strIdColumn As String, ByVal p_strExtra As String, ByVal p_blnFlag As Boolean)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
