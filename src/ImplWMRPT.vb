' Builds the XML intermediate file for a stored report. ImplGenIntermediateFile reads the report
' definition and its named data items and derives the reporting period. It then assembles a
' parameterized aggregate query over WMFILE, or WMFILE with VIR for payment reports, whose measure
' columns come from m_SetCol or m_SetColPay. When the amount measure is chosen, those helpers load
' the entity's reference currency through m_GetDeviseRef, and m_GetDeviseMess reuses the same
' where clause and values to list currencies without a rate. Every query runs on one ADODB
' command, so m_SetParameters rebinds its ? markers before each execution.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Runtime.InteropServices
Imports ADODB

Partial Public Class ImplWMRPT
    Inherits BASE


#Region "Declarations"
	''' <summary>
	''' Win32 import that returns the locale identifier of the calling thread.
	''' </summary>
	<DllImport("kernel32.dll", EntryPoint:="GetThreadLocale", CharSet:=CharSet.Auto)> _
	Private Shared Function GetThreadLocale() As Integer
	End Function

#End Region

#Region "Constantes"
	''' <summary>
	''' Messages passed to RaiseComException when the report definition cannot be used.
	''' </summary>
	Private Const ERROR_UNKNOWN_PERIOD As String = "Unknown Period."
	Private Const ERROR_UNKNOWN_RPTTYPE As String = "Unknown Report Type."
	Private Const ERROR_NO_DEVISE_REF As String = "Reference currency could not be found"
	Private Const ERROR_UNKNOWN_RPTNAME As String = "Unknown Report Name."
#End Region

	''' <summary>
	''' Returns a &lt;devncv&gt; fragment with one &lt;row&gt; per currency that appears in the
	''' filtered rows, differs from p_strDeviseRef and has no COURS_DEVISE_WEB rate for the entity,
	''' or an empty string when there is none. p_strWhere contains ? markers, so the caller must
	''' bind matching values on p_oCmd first; the entity and currency are inlined with their quotes
	''' doubled.
	''' </summary>
	Private Function m_GetDeviseMess(ByRef p_oCmd As Command, ByVal p_strDeviseRef As String, ByRef p_strWhere As StringBuilder, ByVal p_iRptType As Integer) As String
		Dim oSQL As New StringBuilder("", 1024)
		Dim oRsTmp As Recordset = Nothing
		Dim oContext As StringBuilder = New StringBuilder("", 4096)

		m_GetDeviseMess = ""
		Try
			'Sortir la liste des devises possible avec les montants
			If p_iRptType = 2 Then
				' Payment reports check the transfer currency, and other types check the file's
				' reference currency.
				oSQL.Append("select VIR.CURRENCY_AMOUNT from WMFILE,VIR ")
				oSQL.Append(" LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.VPNAME = '")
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
				' Keeps only transfers tied to the file through PAYCORRID, the same link the main
				' payment query uses.
				oSQL.Append(" AND VIR.IDTRSVIR in (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = WMFILE.CORRID)")
				oSQL.Append(" AND WMFILE.VPNAME = '")
				oSQL.Append(Replace(Entity_Name, "'", "''"))
				oSQL.Append("' AND VIR.CURRENCY_AMOUNT <> '")
				oSQL.Append(Replace(p_strDeviseRef, "'", "''"))
				' After the outer join, IS NULL keeps only currencies with no rate for the entity,
				' and GROUP BY reduces repeats to one row each.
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
			' An empty result leaves oContext empty, so the caller appends nothing to the report.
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
			' Only the first error on this instance carries the stack trace, inside an XML
			' comment; later errors send the prefixed message alone.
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

	''' <summary>
	''' Loads the entity's reference currency from the first DEVISE_REF_WEB row into p_strDevRef,
	''' raising ERROR_NO_DEVISE_REF when the entity has none.
	''' </summary>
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
				p_strDevRef = oRsTmp.Fields("DEVISE").Value.ToString()
			Else
				RaiseComException(ERROR_NO_DEVISE_REF)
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
	''' Appends the select column for one file-report measure code from "0" to "4"; any other code
	''' adds nothing. Each column begins with a comma, which the caller strips when no group-by
	''' column comes first. Code "2" also fills p_strDevRef, and that is what tells the caller to
	''' list unrated currencies.
	''' </summary>
	Private Sub m_SetCol(ByVal p_strValue As String, ByRef p_strRptSQL As StringBuilder, ByRef p_oCmd As Command, ByRef p_strDevRef As String)
		If String.Compare(p_strValue, "0") = 0 Then
			p_strRptSQL.Append(",sum(CASE WHEN NBR_TRANS IS NULL THEN 0 ELSE NBR_TRANS END) AS NBRTRS")
		ElseIf String.Compare(p_strValue, "1") = 0 Then
			p_strRptSQL.Append(",count(*) AS NBRFILE")
		ElseIf String.Compare(p_strValue, "2") = 0 Then
			m_GetDeviseRef(p_oCmd, p_strDevRef)
			p_strRptSQL.Append(",sum(CASE")
			p_strRptSQL.Append("    WHEN WMFILE.AMOUNT IS NULL THEN 0")
			' With no rate, an amount already in the reference currency is summed as it stands.
			' For example, an amount of 100 with a rate of 2 adds 50.
			p_strRptSQL.Append(" 	WHEN COURS_DEVISE_WEB.COURS IS NULL AND WMFILE.DEVREF = '" & Replace(p_strDevRef, "'", "''") & "' THEN WMFILE.AMOUNT")
			' An amount in another currency with no rate adds 0, and m_GetDeviseMess later reports
			' that currency.
			p_strRptSQL.Append("	WHEN COURS_DEVISE_WEB.COURS IS NULL AND WMFILE.DEVREF <> '" & Replace(p_strDevRef, "'", "''") & "' THEN 0")
			p_strRptSQL.Append(" 	ELSE WMFILE.AMOUNT / COURS_DEVISE_WEB.COURS")
			p_strRptSQL.Append(" END) AS SAMOUNT")
		ElseIf String.Compare(p_strValue, "3") = 0 Then
			p_strRptSQL.Append(",sum(CASE WHEN NBROCTSND IS NULL THEN 0 ELSE NBROCTSND END) AS NBROCTSND")
		ElseIf String.Compare(p_strValue, "4") = 0 Then
			p_strRptSQL.Append(",sum(CASE WHEN NBROCTFILE IS NULL THEN 0 ELSE NBROCTFILE END) AS NBROCTFILE")
		End If

	End Sub

	''' <summary>
	''' Payment-report equivalent of m_SetCol. Code "3" counts rows under the same alias as code
	''' "0"; its amount and currency limits come from the where clause the caller builds.
	''' </summary>
	Private Sub m_SetColPay(ByVal p_strValue As String, ByRef p_strRptSQL As StringBuilder, ByRef p_oCmd As Command, ByRef p_strDevRef As String)
		If String.Compare(p_strValue, "0") = 0 Then
			p_strRptSQL.Append(",count(*) AS NBRTRS")
		ElseIf String.Compare(p_strValue, "1") = 0 Then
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

	''' <summary>
	''' Writes p_XmlFileName, the intermediate file the report generator reads for report
	''' p_strRptId of the current user and entity: its definition (as the MODRPT view gives it), the
	''' period covered, one row per group of its type (WMFILE for types 0 and 1, VIR for 2) and,
	''' when amounts are summed, the currencies without a rate. Hands back its format (RPTFMTTYPE,
	''' RPTFMTTYPE1 or RPTFMTTYPE2 by type), type, alert groups and name. The period applies to
	''' WMFILE.STATUS_DATE (VIR.OP_DATE for payments); RPTPERIODTYPE 0 to 3 is the last whole day,
	''' week, month or year before today. Data filters are comma lists.
	''' </summary>
	Public Sub ImplGenIntermediateFile(ByVal p_XmlFileName As String, ByVal p_strRptId As String, ByRef p_strFormat As String, ByRef p_strType As String, ByRef p_strAlert1 As String, ByRef p_strAlert2 As String, ByRef p_strRptName As String)
		Dim l_oConn As Connection = New ConnectionClass()
		Dim l_oCmd As Command = New CommandClass()
		Dim l_oRs As Recordset = Nothing
		' Holds the report's data items by RPTDATANAME, with names compared case-insensitively.
		Dim l_oData As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
		Dim l_oXml As New StringBuilder("<report><values>", 4096)
		Dim l_oSql As New StringBuilder("select ", 1024)
		Dim l_oWhere As New StringBuilder("", 512)
		Dim l_lstValues As New List(Of Object)
		Dim l_lstGroupBy As New List(Of String)
		Dim l_lstOrderBy As New List(Of String)
		' Group-by codes index this array after Mod 10; payment reports replace it with their own
		' four columns.
		Dim l_arrColumns As String() = {"WMFILE.VPNAME", "WMFILE.TYPEPTC", "WMFILE.VXNAME", "WMFILE.VCNAME"}
		Dim l_strTable As String = "WMFILE"
		Dim l_strDate As String = "WMFILE.STATUS_DATE"
		Dim l_strDevRef As String = ""
		Dim l_strMeasure As String = "LISTSELECTED"
		Dim l_strSuffix As String = ""
		Dim l_iFirstGrp As Integer = 1
		Dim l_iRptType As Integer
		Dim l_dtBegin, l_dtEnd As Date
		' A missing item reads as "", so the Length checks and Split calls below need no separate
		' existence test.
		Dim l_fnData As Func(Of String, String) = Function(p_strName) If(l_oData.ContainsKey(p_strName), l_oData(p_strName).ToString(), "")

		Try
			InitCommand(l_oCmd, True)
			l_oConn.CursorLocation = CursorLocationEnum.adUseClient
			l_oConn.Open(Dsn_Fi)
			InitConnection(l_oConn)
			l_oCmd.ActiveConnection = l_oConn

			' One row per WMREPORTDATA row of the report (a single row with null data if it has none).
			l_oCmd.CommandText = "SELECT WMREPORT.RPTTYPE,WMREPORT.RPTNAME,WMREPORT.RPTALERT1,WMREPORT.RPTALERT2,WMREPORT.RPTPERIODCHK,WMREPORT.RPTDATEBEGIN,WMREPORT.RPTDATEEND,WMREPORT.RPTPERIODTYPE,WMREPORTDATA.RPTDATANAME,WMREPORTDATA.TSHORT,WMREPORTDATA.TVARCHAR,WMREPORTDATA.TFLOAT FROM WMREPORT LEFT OUTER JOIN WMREPORTDATA ON WMREPORTDATA.RPTID = WMREPORT.RPTID WHERE WMREPORT.RPTID = ? AND WMREPORT.RPTVUNAME = ? AND WMREPORT.RPTVPNAME = ?"
			' CLng makes the report id a non-Date, non-String value, so m_SetParameters binds it
			' as adDouble.
			m_SetParameters(l_oCmd, CLng(p_strRptId), User_Name, Entity_Name)
			l_oRs = l_oCmd.Execute()
			' No row means the report does not exist for this user and entity.
			If l_oRs.EOF Then RaiseComException(ERROR_UNKNOWN_RPTNAME)
			l_iRptType = CInt(l_oRs.Fields("RPTTYPE").Value)
			p_strType = l_iRptType.ToString()
			p_strRptName = l_oRs.Fields("RPTNAME").Value.ToString()
			p_strAlert1 = l_oRs.Fields("RPTALERT1").Value.ToString()
			p_strAlert2 = l_oRs.Fields("RPTALERT2").Value.ToString()

			' RPTPERIODCHK "0" uses the stored dates and "1" uses a period relative to today; any
			' other value is rejected.
			If String.Compare(l_oRs.Fields("RPTPERIODCHK").Value.ToString(), "0") = 0 Then
				' Fixed dates, the end day included.
				l_dtBegin = CDate(l_oRs.Fields("RPTDATEBEGIN").Value)
				' l_dtEnd is exclusive everywhere, so adding a day keeps the whole stored end day.
				l_dtEnd = CDate(l_oRs.Fields("RPTDATEEND").Value).AddDays(1)
			ElseIf String.Compare(l_oRs.Fields("RPTPERIODCHK").Value.ToString(), "1") = 0 Then
				l_dtEnd = Date.Today
				Select Case l_oRs.Fields("RPTPERIODTYPE").Value.ToString()
					Case "0" : l_dtBegin = l_dtEnd.AddDays(-1)
					' The end moves back to the latest Monday. On a Wednesday, DayOfWeek 3 gives
					' (3+6) Mod 7 = 2, so the range is the previous Monday through Sunday.
					Case "1" : l_dtEnd = l_dtEnd.AddDays(-((CInt(l_dtEnd.DayOfWeek) + 6) Mod 7)) : l_dtBegin = l_dtEnd.AddDays(-7)
					Case "2" : l_dtEnd = New Date(l_dtEnd.Year, l_dtEnd.Month, 1) : l_dtBegin = l_dtEnd.AddMonths(-1)
					Case "3" : l_dtEnd = New Date(l_dtEnd.Year, 1, 1) : l_dtBegin = l_dtEnd.AddYears(-1)
					Case Else : RaiseComException(ERROR_UNKNOWN_PERIOD)
				End Select
			Else
				RaiseComException(ERROR_UNKNOWN_PERIOD)
			End If

			' The recordset is still on the first row, so this loop covers every joined data row.
			' The value is the first non-null of TSHORT, TVARCHAR and TFLOAT, and a repeated name
			' keeps its last value.
			While Not l_oRs.EOF
				If l_oRs.Fields("RPTDATANAME").Value IsNot DBNull.Value Then
					l_oData(l_oRs.Fields("RPTDATANAME").Value.ToString()) = If(l_oRs.Fields("TSHORT").Value IsNot DBNull.Value, l_oRs.Fields("TSHORT").Value, If(l_oRs.Fields("TVARCHAR").Value IsNot DBNull.Value, l_oRs.Fields("TVARCHAR").Value, l_oRs.Fields("TFLOAT").Value))
				End If
				l_oRs.MoveNext()
			End While
			l_oRs.Close()
			l_oRs = Nothing

			' Type 0 reads criteria 1 and 2, type 1 criteria 3 and 4, type 2 (payments) 5 and 6.
			If l_iRptType = 1 Then
				l_strMeasure = "ELMNTMESURE" : l_strSuffix = "1" : l_iFirstGrp = 3
			ElseIf l_iRptType = 2 Then
				' Payment reports filter and group VIR rows and date them by VIR.OP_DATE.
				l_strMeasure = "ELMNTMESUREPAY" : l_strSuffix = "2" : l_iFirstGrp = 5 : l_strTable = "VIR" : l_strDate = "VIR.OP_DATE"
				l_arrColumns = New String() {"WMFILE.VCNAME", "VIR.VPNAME", "VIR.IDCAT", "VIR.ACCT_FROM"}
			ElseIf l_iRptType <> 0 Then
				RaiseComException(ERROR_UNKNOWN_RPTTYPE)
			End If
			' The suffix selects RPTFMTTYPE, RPTFMTTYPE1 or RPTFMTTYPE2 according to the type.
			p_strFormat = l_fnData("RPTFMTTYPE" & l_strSuffix)

			' Clears the definition query's markers before the template view runs on the same
			' command.
			m_SetParameters(l_oCmd)
			m_ViewModRptTemplate(l_oCmd, l_oXml, p_strRptId)
			' The displayed end is one day before the exclusive l_dtEnd, so it is the last day
			' included.
			l_oXml.Append("</values><period><begin>").Append(l_dtBegin.ToString("yyyy-MM-dd")).Append("</begin><end>").Append(l_dtEnd.AddDays(-1).ToString("yyyy-MM-dd")).Append("</end></period>")

			' The two date markers come first, so l_lstValues starts with begin and end in that
			' order.
			l_oWhere.Append(l_strDate).Append(" >= ? AND ").Append(l_strDate).Append(" < ?")
			l_lstValues.Add(l_dtBegin)
			l_lstValues.Add(l_dtEnd)
			If l_oData.ContainsKey("RPTSTATUS" & l_strSuffix) Then
				l_oWhere.Append(" AND ").Append(l_strTable).Append(".STATUS = ?")
				l_lstValues.Add(l_oData("RPTSTATUS" & l_strSuffix))
			End If
			' Each group-by code (x0 to x3, as RptSelect lists them) picks a column; its data filter keeps the listed values.
			For l_iGrp As Integer = l_iFirstGrp To l_iFirstGrp + 1
				If l_fnData("RPTGRPBY" & l_iGrp).Length > 0 Then
					' For example, RPTGRPBY3 = "12" on a type 1 report gives 12 Mod 10 = 2, which
					' selects WMFILE.VXNAME.
					Dim l_strColumn As String = l_arrColumns(CInt(l_fnData("RPTGRPBY" & l_iGrp)) Mod 10)
					' The first group column needs no comma, and each alias RPTGRPBYn keeps its
					' criterion number.
					l_oSql.Append(If(l_lstGroupBy.Count = 0, "", ",")).Append(l_strColumn).Append(" AS RPTGRPBY").Append(l_iGrp)
					l_lstGroupBy.Add(l_strColumn)
					' ORDER "1" sorts descending; any other value, or none, sorts ascending.
					l_lstOrderBy.Add(l_strColumn & If(String.Compare(l_fnData("RPTGRPBY" & l_iGrp & "ORDER"), "1") = 0, " DESC", " ASC"))
					If l_fnData("RPTDATAFILTER" & l_iGrp).Length > 0 Then
						l_oWhere.Append(" AND ").Append(l_strColumn).Append(" IN (")
						For Each l_strValue As String In l_fnData("RPTDATAFILTER" & l_iGrp).Split(","c)
							' Only the marker right after "(" has no comma. For example, a filter
							' "A, B" gives IN (?,?) and adds "A" and "B" trimmed.
							l_oWhere.Append(If(l_oWhere(l_oWhere.Length - 1) = "("c, "?", ",?"))
							l_lstValues.Add(l_strValue.Trim())
						Next
						l_oWhere.Append(")")
					End If
				End If
			Next
			' Payment measure 3 counts the transfers from an amount in a currency.
			If l_oData.ContainsKey("AMOELMNTMESU3") Then l_oWhere.Append(" AND VIR.AMOUNT >= ?") : l_lstValues.Add(l_oData("AMOELMNTMESU3"))
			If l_oData.ContainsKey("CURRELMNTMESU3") Then l_oWhere.Append(" AND VIR.CURRENCY_AMOUNT = ?") : l_lstValues.Add(l_oData("CURRELMNTMESU3"))

			' Each listed measure code adds one column. An empty list splits into a single "" that
			' adds nothing.
			For Each l_strValue As String In l_fnData(l_strMeasure).Split(","c)
				If l_iRptType = 2 Then
					m_SetColPay(l_strValue.Trim(), l_oSql, l_oCmd, l_strDevRef)
				Else
					m_SetCol(l_strValue.Trim(), l_oSql, l_oCmd, l_strDevRef)
				End If
			Next
			' With no group column, the first measure's comma follows "select " directly, so only
			' the first 8 characters are searched for it.
			If l_lstGroupBy.Count = 0 Then l_oSql.Replace("select ,", "select ", 0, 8)

			If l_iRptType = 2 Then
				' The join's ? is the first marker in the text, so the entity value is bound
				' before the where values.
				l_oSql.Append(" from WMFILE,VIR LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.VPNAME = ? AND COURS_DEVISE_WEB.DEVISE = VIR.CURRENCY_AMOUNT where ")
				l_oSql.Append(l_oWhere.ToString()).Append(" AND VIR.IDTRSVIR in (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = WMFILE.CORRID)")
			Else
				l_oSql.Append(" from WMFILE LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.VPNAME = ? AND COURS_DEVISE_WEB.DEVISE = WMFILE.DEVREF where ")
				l_oSql.Append(l_oWhere.ToString())
			End If
			l_oSql.Append(" AND WMFILE.VPNAME = ?")
			If l_lstGroupBy.Count > 0 Then
				l_oSql.Append(" group by ").Append(String.Join(",", l_lstGroupBy)).Append(" order by ").Append(String.Join(",", l_lstOrderBy))
			End If

			l_oCmd.CommandText = l_oSql.ToString()
			' The marker order is the join entity, then the where values in the order they were
			' added, then the WMFILE.VPNAME entity.
			m_SetParameters(l_oCmd, New Object() {Entity_Name}.Concat(l_lstValues).Concat({Entity_Name}).ToArray())
			l_oRs = l_oCmd.Execute()
			l_oXml.Append("<lstrow>")
			While Not l_oRs.EOF
				l_oXml.Append("<row>")
				DbDataBinding(l_oXml, l_oRs, False, False)
				l_oXml.Append("</row>")
				l_oRs.MoveNext()
			End While
			l_oXml.Append("</lstrow>")
			l_oRs.Close()
			l_oRs = Nothing

			' m_SetCol fills the reference currency only when amounts are summed.
			If l_strDevRef.Length > 0 Then
				' m_GetDeviseMess inlines the entity name, so only the where-clause values are
				' rebound here.
				m_SetParameters(l_oCmd, l_lstValues.ToArray())
				l_oXml.Append(m_GetDeviseMess(l_oCmd, l_strDevRef, l_oWhere, l_iRptType))
			End If
			l_oXml.Append("</report>")

			l_oCmd = Nothing
			l_oConn.Close()
			l_oConn = Nothing

			' UTF8Encoding(False) writes no byte-order mark ahead of the declared UTF-8 header.
			IO.File.WriteAllText(p_XmlFileName, "<?xml version=""1.0"" encoding=""utf-8""?>" & l_oXml.ToString(), New UTF8Encoding(False))

		Catch objException As Exception
			' Releases whichever of the recordset, command and connection are still held before
			' the error is raised.
			FreeDbContext(l_oRs, l_oCmd, l_oConn, 0)
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[" & "28009" & "]" & objException.Message & "<!--" & objException.StackTrace & "-->")
			Else
				RaiseComException("[" & "28009" & "]" & objException.Message)
			End If
		Finally
			l_oXml = Nothing
			l_oSql = Nothing
			l_oWhere = Nothing
		End Try
	End Sub

	''' <summary>Binds the values to the ? markers of p_oCmd in order, in place of its former ones.</summary>
	Private Sub m_SetParameters(ByRef p_oCmd As Command, ByVal ParamArray p_arrValues As Object())
		' Deleting every existing parameter makes each call replace the previous set instead of
		' adding to it.
		While p_oCmd.Parameters.Count > 0
			p_oCmd.Parameters.Delete(0)
		End While
		For Each l_objValue As Object In p_arrValues
			' Dates bind as timestamps and strings as varchar; any other value, such as a Long or
			' a stored number, binds as a double, with a size of 255.
			p_oCmd.Parameters.Append(p_oCmd.CreateParameter("", If(TypeOf l_objValue Is Date, DataTypeEnum.adDBTimeStamp, If(TypeOf l_objValue Is String, DataTypeEnum.adVarChar, DataTypeEnum.adDouble)), ParameterDirectionEnum.adParamInput, 255, l_objValue))
		Next
	End Sub

End Class
