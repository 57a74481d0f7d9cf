Option Strict On
Option Explicit On

Imports System.Text
Imports System.Runtime.InteropServices
Imports ADODB

Partial Public Class ImplWMRPT
    Inherits BASE


#Region "Declarations"
	<DllImport("kernel32.dll", EntryPoint:="GetThreadLocale", CharSet:=CharSet.Auto)> _
	Private Shared Function GetThreadLocale() As Integer
	End Function

#End Region

#Region "Constantes"
	Private Const ERROR1 As String = "Unknown Period."
	Private Const ERROR2 As String = "Unknown Report Type."
	Private Const ERROR3 As String = "Reference currency could not be found"
	Private Const ERROR4 As String = "Unknown Report Name."
#End Region

	''' <summary>
	''' Lists, as &lt;devncv&gt;&lt;row&gt;…&lt;/row&gt;&lt;/devncv&gt;, each currency with no
	''' exchange rate for the entity, excluding the reference currency. Returns an empty string when
	''' every currency has a rate. p_strWhere must be a condition that can follow "where" and is
	''' read but not changed.
	''' </summary>
	Private Function m_GetDeviseMess(ByRef p_oCmd As Command, ByVal p_strDeviseRef As String, ByRef p_strWhere As StringBuilder, ByVal p_iRptType As Integer) As String
		Dim oSQL As New StringBuilder("", 1024)
		Dim oRsTmp As Recordset = Nothing
		Dim oContext As StringBuilder = New StringBuilder("", 4096)

		m_GetDeviseMess = ""
		Try
			'Sortir la liste des devises possible avec les montants
			If p_iRptType = 2 Then
				oSQL.Append("select VIR.CURRENCY_AMOUNT from WMFILE,VIR ")
				oSQL.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.VPNAME = '")
				' Quotes are doubled because the values are pasted into SQL string literals.
				oSQL.Append(Replace(Entity_Name, "'", "''"))
				oSQL.Append("' AND COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT")
			Else
				oSQL.Append("select WMFILE.DEVREF from WMFILE ")
				oSQL.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.VPNAME = '")
				oSQL.Append(Replace(Entity_Name, "'", "''"))
				oSQL.Append("' AND COURS_DEVISE_WEB.DEVISE = WMFILE.DEVREF")
			End If

			oSQL.Append(" where ")
			oSQL.Append(p_strWhere.ToString)
			If p_iRptType = 2 Then
				' Only transfers linked to the file through PAYCORRID are counted, so a transfer
				' appears only under its own file.
				oSQL.Append(" AND VIR.IDTRSVIR in (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = WMFILE.CORRID)")
				oSQL.Append(" AND WMFILE.VPNAME = '")
				oSQL.Append(Replace(Entity_Name, "'", "''"))
				oSQL.Append("' AND VIR.CURRENCY_AMOUNT <> '")
				oSQL.Append(Replace(p_strDeviseRef, "'", "''"))
				' With the outer join, a null DEVISE keeps only currencies that have no rate row.
				' GROUP BY returns each currency once.
				oSQL.Append("' AND COURS_DEVISE_WEB.DEVISE IS NULL GROUP BY CURRENCY_AMOUNT")
			Else
				oSQL.Append(" AND WMFILE.VPNAME = '")
				oSQL.Append(Replace(Entity_Name, "'", "''"))
				oSQL.Append("' AND WMFILE.DEVREF <> '")
				oSQL.Append(Replace(p_strDeviseRef, "'", "''"))
				oSQL.Append("' AND COURS_DEVISE_WEB.DEVISE IS NULL GROUP BY DEVREF")
			End If

			p_oCmd.CommandText = oSQL.ToString
			oRsTmp = p_oCmd.Execute()
			' The wrapper element is written only when at least one row exists.
			If Not oRsTmp.EOF Then
				oContext.Append("<devncv>")
				While Not oRsTmp.EOF
					oContext.Append("<row>")
					DbDataBinding(oContext, oRsTmp, False, False)
					oContext.Append("</row>")
					oRsTmp.MoveNext()
				End While
				oContext.Append("</devncv>")
			End If
			oRsTmp.Close()
			oRsTmp = Nothing

			m_GetDeviseMess = oContext.ToString

		Catch objException As Exception
			FreeDbContext(oRsTmp, Nothing, Nothing, 0)
			' Only the first error in the flow includes the stack trace, hidden in an XML comment.
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[" & "28011" & "]" & objException.Message & "<!--" & objException.StackTrace & "-->")
			Else
				RaiseComException("[" & "28011" & "]" & objException.Message)
			End If
		Finally
			oSQL = Nothing
			oContext = Nothing
		End Try

	End Function

	Private Sub m_GetDeviseRef(ByRef p_oCmd As Command, ByRef p_strDevRef As String)
		Dim oSQL As New StringBuilder("", 1024)
		Dim oRsTmp As Recordset = Nothing

		Try
			oSQL.Append("select DEVISE from DEVISE_REF_WEB WHERE VPNAME = '")
			oSQL.Append(Replace(Entity_Name, "'", "''"))
			oSQL.Append("'")
			p_oCmd.CommandText = oSQL.ToString
			oRsTmp = p_oCmd.Execute()
			If Not oRsTmp.EOF Then
				' If several rows match, the first one is used.
				p_strDevRef = oRsTmp.Fields("DEVISE").Value.ToString()
			Else
				RaiseComException(ERROR3)
			End If
			oRsTmp.Close()
			oRsTmp = Nothing

		Catch objException As Exception
			FreeDbContext(oRsTmp, Nothing, Nothing, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[" & "28010" & "]" & objException.Message & "<!--" & objException.StackTrace & "-->")
			Else
				RaiseComException("[" & "28010" & "]" & objException.Message)
			End If
		Finally
			oSQL = Nothing
		End Try
	End Sub

	''' <summary>
	''' The value selects one column. Any other value adds nothing. Each column begins with a comma,
	''' so the select list must already hold a column.
	''' </summary>
	Private Sub m_SetCol(ByVal p_strValue As String, ByRef p_strRptSQL As StringBuilder, ByRef p_oCmd As Command, ByRef p_strDevRef As String)
		If String.Compare(p_strValue, "0") = 0 Then
			p_strRptSQL.Append(",sum(CASE WHEN NBR_TRANS IS NULL THEN 0 ELSE NBR_TRANS END) AS NBRTRS")
		ElseIf String.Compare(p_strValue, "1") = 0 Then
			p_strRptSQL.Append(",count(*) AS NBRFILE")
		ElseIf String.Compare(p_strValue, "2") = 0 Then
			' p_strDevRef must be filled before the CASE below uses it. If it cannot be filled, an
			' error is raised.
			m_GetDeviseRef(p_oCmd, p_strDevRef)
			p_strRptSQL.Append(",sum(CASE")
			p_strRptSQL.Append("    WHEN WMFILE.AMOUNT IS NULL THEN 0")
			' Without a rate, only amounts already in the reference currency count; other
			' currencies add 0. Example: an amount of 200 with rate 2 adds 100.
			p_strRptSQL.Append(" 	WHEN COURS_DEVISE_WEB.COURS IS NULL AND WMFILE.DEVREF = '" & Replace(p_strDevRef, "'", "''") & "' THEN WMFILE.AMOUNT")
			p_strRptSQL.Append("	WHEN COURS_DEVISE_WEB.COURS IS NULL AND WMFILE.DEVREF <> '" & Replace(p_strDevRef, "'", "''") & "' THEN 0")
			p_strRptSQL.Append(" 	ELSE WMFILE.AMOUNT / COURS_DEVISE_WEB.COURS")
			p_strRptSQL.Append(" END) AS SAMOUNT")
		ElseIf String.Compare(p_strValue, "3") = 0 Then
			p_strRptSQL.Append(",sum(CASE WHEN NBROCTSND IS NULL THEN 0 ELSE NBROCTSND END) AS NBROCTSND")
		ElseIf String.Compare(p_strValue, "4") = 0 Then
			p_strRptSQL.Append(",sum(CASE WHEN NBROCTFILE IS NULL THEN 0 ELSE NBROCTFILE END) AS NBROCTFILE")
		End If

	End Sub

	Private Sub m_SetColPay(ByVal p_strValue As String, ByRef p_strRptSQL As StringBuilder, ByRef p_oCmd As Command, ByRef p_strDevRef As String)
		If String.Compare(p_strValue, "0") = 0 Then
			p_strRptSQL.Append(",count(*) AS NBRTRS")
		ElseIf String.Compare(p_strValue, "1") = 0 Then
			' Each batch is counted once, however many transfers it holds.
			p_strRptSQL.Append(",count(distinct VIR.IDREMISE) AS NBRRM")
		ElseIf String.Compare(p_strValue, "2") = 0 Then
			m_GetDeviseRef(p_oCmd, p_strDevRef)
			p_strRptSQL.Append(",sum(CASE")
			p_strRptSQL.Append("    WHEN VIR.AMOUNT IS NULL THEN 0")
			p_strRptSQL.Append(" 	WHEN COURS_DEVISE_WEB.COURS IS NULL AND VIR.CURRENCY_AMOUNT = '" & Replace(p_strDevRef, "'", "''") & "' THEN VIR.AMOUNT")
			p_strRptSQL.Append("	WHEN COURS_DEVISE_WEB.COURS IS NULL AND VIR.CURRENCY_AMOUNT <> '" & Replace(p_strDevRef, "'", "''") & "' THEN 0")
			p_strRptSQL.Append(" 	ELSE VIR.AMOUNT / COURS_DEVISE_WEB.COURS")
			p_strRptSQL.Append(" END) AS SAMOUNTTRS")
		ElseIf String.Compare(p_strValue, "3") = 0 Then
			p_strRptSQL.Append(",count(*) AS NBRTRS")
		End If

	End Sub

	Public Sub ImplGenIntermediateFile(ByVal p_XmlFileName As String, ByVal p_strRptId As String, ByRef p_strFormat As String, ByRef p_strType As String, ByRef p_strAlert1 As String, ByRef p_strAlert2 As String, ByRef p_strRptName As String)
		Throw New NotImplementedException()
	End Sub

End Class
