' Builds the current user's signing history by assembling SQL text in StringBuilders and running
' it over one ADODB connection opened from Dsn_Fi. Each branch appends the shared user and status
' filter, lets m_GetDayRq or m_GetWeekRq extend the query for a day or week offset, executes it
' through a single Command and closes the recordset before the result is returned. On failure the
' database objects are handed to FreeDbContext and the error is rethrown as a COM exception tagged
' [26019].
Imports System.Text
Imports ADODB

Partial Public Class ImplWMHST : Inherits BASE

	''' <summary>
	''' Raised when the database reports a weekday value that the "*" branch has no day-query case
	''' for; only 1 to 7 are handled.
	''' </summary>
	Private Const ERROR_DAY_OF_WEEK As String = "Day of week unknown."
	''' <summary>
	''' Raised for any p_strDateTime that matches neither a branch nor one of the "D-K" patterns
	''' below.
	''' </summary>
	Private Const ERROR_PERIOD As String = "Period unknown."


	''' <summary>
	''' Returns an XML fragment chosen by p_strDateTime. "-1" gives "count;total", "0", "1", "7" and
	''' "14" give bare row lists, "*" gives daily and weekly counts, and "D-K" gives detail rows.
	''' Any other value raises ERROR_PERIOD. Only statuses 11018 to 11027 and 11031 to 11036 for the
	''' current user are counted.
	''' </summary>
	Public Function ImplHstSignByUsr(ByVal p_strDateTime As String) As String
		' Holds the statement actually executed; it is emptied right after each CommandText
		' assignment, so no SQL text carries over.
		Dim strSQL As New StringBuilder("", 1024)
		' Holds the shared count query, which the "*" branch repeats as the start of every UNION
		' ALL member.
		Dim strSQLCount As New StringBuilder("", 1024)
		Dim cnDb As New ADODB.Connection
		Dim objCmd As New ADODB.Command
		Dim rsData As ADODB.Recordset = Nothing
		Dim strXML As New StringBuilder("", 4096)
		Dim intCurDay As Integer = 0
		Dim intDayOfWeek As Integer = -1

		'------------------------
		'Description des statuts
		'------------------------
		'Status - 11018 = A signer par User 
		'Status - 11027 = Reference invalide 
		'Status - 11028 = Fichier franchissage (Cas plate-forme)

		'Autre code erreur
		'11017 Refusée par service TRANS -> A traiter par service TRANS
		'11038 Fichier absent

		ImplHstSignByUsr = ""
		Try

			'- Initialisations
			InitCommand(objCmd, True)

			' Set before Open so that recordsets from this connection use a client-side cursor.
			cnDb.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			cnDb.Open(Dsn_Fi)
			InitConnection(cnDb)

			' The command has to be bound to the opened connection before any Execute below.
			objCmd.ActiveConnection = cnDb
			'-----------------------------------------------------------------------------------------------
			'Récupération du nombre de fichiers
			'-----------------------------------------------------------------------------------------------
			If p_strDateTime = "-1" Then

				'Construction de la requête d'historique
				strSQLCount.Append("SELECT COUNT(*) AS CN, SUM(AMOUNT) AS TOTAL" & _
					" FROM WMSTATUS_S_TFI,WMFILE" & _
					" WHERE WMSTATUS_S_TFI.STATUS_VUNAME = '")
				' Doubling single quotes keeps a user name that contains an apostrophe inside the
				' SQL string literal.
				strSQLCount.Append(Replace(User_Name, "'", "''"))
				strSQLCount.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027)" & _
					" OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036))" & _
					" AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI")

				strSQL.Append(strSQLCount.ToString)
				' The count is extended by m_GetDayRq with the same arguments as the "0" list, so
				' "count;total" covers the same rows as that list.
				m_GetDayRq(0, strSQL, True)
				Dim vCN As Integer = 0
				Dim vTotal As Double = 0
				objCmd.CommandText = strSQL.ToString
				strSQL.Remove(0, strSQL.Length)

				rsData = objCmd.Execute()

				If Not rsData.EOF Then
					vCN = rsData.Fields("CN").Value
					' SUM yields NULL when nothing matches, so TOTAL is read only for a non-zero
					' count; no match gives "0;0".
					If vCN <> 0 Then
						vTotal = rsData.Fields("TOTAL").Value
					End If

					strXML.Append(vCN)
					strXML.Append(";")
					strXML.Append(vTotal)
				End If
				rsData.Close()
				rsData = Nothing
				'-----------------------------------------------------------------------------------------------
				'Récupération des sélections aujourd'hui, hier,...
				'-----------------------------------------------------------------------------------------------
			ElseIf p_strDateTime = "0" _
				Or p_strDateTime = "1" _
				Or p_strDateTime = "7" _
				Or p_strDateTime = "14" Then


				'Construction de la requête d'historique

				strSQL.Append("SELECT DISTINCT WMFILE.REFTFI, WMFILE.AMOUNT, WMFILE.DEVREF, WMSTATUS_S_TFI.STATUS_DATE" & _
					" FROM WMSTATUS_S_TFI,WMFILE" & _
					" WHERE WMFILE.REFTFI IS NOT NULL" & _
					" AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI" & _
					" AND WMSTATUS_S_TFI.STATUS_VUNAME = '")
				strSQL.Append(Replace(User_Name, "'", "''"))
				strSQL.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027)" & _
					" OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036))")

				Select Case p_strDateTime 'Construction des jours
					' "0" and "1" pass True to m_GetDayRq, while "7" and "14" pass False with
					' their offset.
					Case "0" : m_GetDayRq(0, strSQL, True)
					Case "1" : m_GetDayRq(1, strSQL, True)
					Case "7" : m_GetDayRq(7, strSQL, False) 'Semaine
					Case "14" : m_GetDayRq(14, strSQL, False) 'Quinzaine
					Case Else : RaiseComException(ERROR_PERIOD)

				End Select

				' Newest status first; ties are ordered by reference, amount and currency so the
				' list order does not vary between calls.
				strSQL.Append(" ORDER BY WMSTATUS_S_TFI.STATUS_DATE DESC, WMFILE.REFTFI, WMFILE.AMOUNT, WMFILE.DEVREF")

				objCmd.CommandText = strSQL.ToString
				strSQL.Remove(0, strSQL.Length)

				rsData = objCmd.Execute

				While Not rsData.EOF
					strXML.Append("<row>")
					strXML.Append("<ref>") : strXML.Append(rsData.Fields("REFTFI").Value.ToString) : strXML.Append("</ref>")
					' The amount is converted with AmountToDbl, rounded to 3 decimals and
					' formatted with the currency code from DEVREF.
					strXML.Append("<amount>") : strXML.Append(FormatISOAmount(rsData.Fields("DEVREF").Value.ToString, Math.Round(AmountToDbl(rsData.Fields("AMOUNT").Value.ToString), 3))) : strXML.Append("</amount>")
					' Status markup from ImplHstMobileStatus is placed inside each row, after ref
					' and amount.
					strXML.Append(ImplHstMobileStatus(rsData.Fields("REFTFI").Value.ToString, "-1")) 'Ajoute le statut comme dans <sts>
					strXML.Append("</row>")

					rsData.MoveNext()
				End While

				rsData.Close()
				rsData = Nothing
				'-----------------------------------------------------------------------------------------------
				'Récupération des jours de la semaine
				'-----------------------------------------------------------------------------------------------
			ElseIf p_strDateTime = "*" Then

				'-----------------------------------------------------------------------------------------------
				'Récuperation du jour de semaine
				'-----------------------------------------------------------------------------------------------
				If Dsn_FiType = 2 Then
					' Dsn_FiType 2 uses the Oracle form; fixing NLS_DATE_LANGUAGE makes the day
					' abbreviations match the DECODE list whatever the session language, giving
					' Monday 1 to Sunday 7.
					strSQL.Append("select to_number(decode(to_char(SYSDATE,'DY','NLS_DATE_LANGUAGE=AMERICAN'),'MON','1','TUE','2','WED','3','THU','4','FRI','5','SAT','6','SUN','7')) AS DAY_OF_WEEK from DUAL")
				Else
					' With @@DATEFIRST 7, DATEPART gives Monday 2, so 1 is subtracted; with Monday
					' as first day it already gives 1.
					strSQL.Append("select CASE WHEN @@DATEFIRST = 7 THEN DATEPART( weekday, getdate()) - 1 ELSE DATEPART( weekday, getdate()) END AS DAY_OF_WEEK")
				End If
				objCmd.CommandText = strSQL.ToString
				strSQL.Remove(0, strSQL.Length)

				rsData = objCmd.Execute

				' Read without an EOF test because this single-value SELECT always returns one
				' row.
				intDayOfWeek = rsData.Fields("DAY_OF_WEEK").Value

				rsData.Close()
				rsData = Nothing


				'-----------------------------------------------------------------------------------------------
				'Récuperation des refs signées pour chaque date jusqu'à celle du jour
				'-----------------------------------------------------------------------------------------------
				'Construction de la requête d'historique
				strSQLCount.Append("SELECT COUNT(*) AS CN FROM WMSTATUS_S_TFI,WMFILE" & _
					" WHERE WMSTATUS_S_TFI.STATUS_VUNAME = '")
				strSQLCount.Append(Replace(User_Name, "'", "''"))
				strSQLCount.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027)" & _
					" OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036))" & _
					" AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI")

				' One count is emitted per day offset from 0 up to dow minus 1, each followed by
				' UNION ALL because the week counts always follow; dow 3 gives offsets 0, 1 and 2.
				Select Case intDayOfWeek

					Case 1
						strSQL.Append(strSQLCount.ToString)
						m_GetDayRq(0, strSQL, True)
						strSQL.Append(" UNION ALL ")
					Case 2
						For intCurDay = 0 To 1
							strSQL.Append(strSQLCount.ToString)
							m_GetDayRq(intCurDay, strSQL, True)
							strSQL.Append(" UNION ALL ")
						Next
					Case 3
						For intCurDay = 0 To 2
							strSQL.Append(strSQLCount.ToString)
							m_GetDayRq(intCurDay, strSQL, True)
							strSQL.Append(" UNION ALL ")
						Next
					Case 4
						For intCurDay = 0 To 3
							strSQL.Append(strSQLCount.ToString)
							m_GetDayRq(intCurDay, strSQL, True)
							strSQL.Append(" UNION ALL ")
						Next
					Case 5
						For intCurDay = 0 To 4
							strSQL.Append(strSQLCount.ToString)
							m_GetDayRq(intCurDay, strSQL, True)
							strSQL.Append(" UNION ALL ")
						Next
					Case 6
						For intCurDay = 0 To 5
							strSQL.Append(strSQLCount.ToString)
							m_GetDayRq(intCurDay, strSQL, True)
							strSQL.Append(" UNION ALL ")
						Next
					Case 7
						For intCurDay = 0 To 6
							strSQL.Append(strSQLCount.ToString)
							m_GetDayRq(intCurDay, strSQL, True)
							strSQL.Append(" UNION ALL ")
						Next
					Case Else
						RaiseComException(ERROR_DAY_OF_WEEK)
				End Select

				' Three week counts, offsets 1 to 3, close the statement; only the last omits
				' UNION ALL. For dow 3 the statement has 3 + 3 = 6 SELECTs.
				For intCurDay = 1 To 3
					strSQL.Append(strSQLCount.ToString)
					m_GetWeekRq(intCurDay, strSQL)
					If Not intCurDay = 3 Then strSQL.Append(" UNION ALL ")
				Next

				objCmd.CommandText = strSQL.ToString
				strSQL.Remove(0, strSQL.Length)

				rsData = objCmd.Execute
				strXML.Append("<hstsignusr dow=""")
				strXML.Append(intDayOfWeek)
				strXML.Append(""">")

				' The i attribute numbers the rows from 0 in the order the recordset returns them.
				intCurDay = 0
				While Not rsData.EOF
					strXML.Append("<cn i=""")
					strXML.Append(intCurDay)
					strXML.Append(""">")
					strXML.Append(rsData.Fields("CN").Value)
					strXML.Append("</cn>")
					intCurDay = intCurDay + 1
					rsData.MoveNext()

				End While
				strXML.Append("</hstsignusr>")

				rsData.Close()
				rsData = Nothing
				'-----------------------------------------------------------------------------------------------
				'Récupération du détail
				'-----------------------------------------------------------------------------------------------
			Else


				'Construction de la requête d'historique

				strSQL.Append("SELECT WMFILE.REFTFI,WMFILE.REFEXT,WMFILE.NBR_TRANS,WMFILE.AMOUNT,WMFILE.DEVREF,WMSTATUS_S_TFI.STATUS,WMSTATUS_S_TFI.STATUS_DATE,WMFILE.IDFIC" & _
					" FROM WMSTATUS_S_TFI,WMFILE" & _
					" WHERE WMFILE.REFTFI IS NOT NULL" & _
					" AND WMSTATUS_S_TFI.REF_TFI = WMFILE.REFTFI" & _
					" AND WMSTATUS_S_TFI.STATUS_VUNAME = '")
				strSQL.Append(Replace(User_Name, "'", "''"))
				strSQL.Append("' AND ((WMSTATUS_S_TFI.STATUS >= 11018 AND WMSTATUS_S_TFI.STATUS <= 11027)" & _
					" OR (WMSTATUS_S_TFI.STATUS >= 11031 AND WMSTATUS_S_TFI.STATUS <= 11036))")

				' Codes are "D-K" with D the weekday from "*". K below D picks day offset K; K
				' from D to D+2 picks week offset K minus D plus 1. For example "3-1" is day
				' offset 1 and "3-4" is week offset 2.
				Select Case p_strDateTime
					'Jours de la semaine
					Case "1-0", "2-0", "3-0", "4-0", "5-0", "6-0", "7-0"
						m_GetDayRq(0, strSQL, True)
					Case "2-1", "3-1", "4-1", "5-1", "6-1", "7-1"
						m_GetDayRq(1, strSQL, True)
					Case "3-2", "4-2", "5-2", "6-2", "7-2"
						m_GetDayRq(2, strSQL, True)
					Case "4-3", "5-3", "6-3", "7-3"
						m_GetDayRq(3, strSQL, True)
					Case "5-4", "6-4", "7-4"
						m_GetDayRq(4, strSQL, True)
					Case "6-5", "7-5"
						m_GetDayRq(5, strSQL, True)
					Case "7-6"
						m_GetDayRq(6, strSQL, True)

						'Semaines
					Case "1-1", "2-2", "3-3", "4-4", "5-5", "6-6", "7-7"
						m_GetWeekRq(1, strSQL)
					Case "1-2", "2-3", "3-4", "4-5", "5-6", "6-7", "7-8"
						m_GetWeekRq(2, strSQL)
					Case "1-3", "2-4", "3-5", "4-6", "5-7", "6-8", "7-9"
						m_GetWeekRq(3, strSQL)
					Case Else
						RaiseComException(ERROR_PERIOD)
				End Select

				' Detail rows are listed newest status first.
				strSQL.Append(" ORDER BY WMSTATUS_S_TFI.STATUS_DATE DESC")

				objCmd.CommandText = strSQL.ToString
				strSQL.Remove(0, strSQL.Length)

				rsData = objCmd.Execute
				strXML.Append("<hstsignusr>")

				While Not rsData.EOF
					strXML.Append("<row>")
					' DbDataBinding appends the current recordset row's fields to strXML between
					' the row tags.
					DbDataBinding(strXML, rsData, False, False)
					strXML.Append("</row>")
					rsData.MoveNext()
				End While
				strXML.Append("</hstsignusr>")
				rsData.Close()
				rsData = Nothing
			End If

			' Only the success path closes the connection here; failures rely on FreeDbContext
			' instead.
			objCmd = Nothing
			cnDb.Close()
			cnDb = Nothing

			ImplHstSignByUsr = strXML.ToString

		Catch e As Exception
			' Receives whatever objects exist at the point of failure, including a recordset left
			' open mid-loop.
			FreeDbContext(rsData, objCmd, cnDb, 0)

			' Only the first failure carries the stack trace inside an XML comment; the flag is
			' set and never cleared here, so later failures carry only the message.
			If WriteStackTrace = False Then
				WriteStackTrace = True
				RaiseComException("[26019]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				RaiseComException("[26019]" & e.Message)
			End If

		Finally
			' Only the SQL builder is released here; the database objects were already freed on
			' either path.
			strSQL = Nothing
		End Try

	End Function


End Class '(WMHST)
