' Reads payment batch data over ADODB and returns it as XML fragments or plain values: a batch's
' status history, a paged execution history for a series, whether a file's transfers belong to a
' batch, and the text of a transfer trace file. Each public function opens its own client-side
' connection on Dsn_Fi and prepares it with InitCommand and InitConnection. All of them except
' ImplSendTrace check rights with m_TestSecurity before querying. Ids go through Long.Parse before
' entering the SQL text, so a non-numeric id throws instead of reaching the query. Errors release
' the recordset, command and connection through FreeDbContext and are rethrown by
' RaiseComException with a bracketed code.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Partial Public Class ImplWMHST
	Inherits BASE

	''' <summary>
	''' Infos communes aux Remise, Rejet, Recrejet, Remrefus et Recrefus
	''' </summary>
	''' <remarks>Enregistrement transmis par la Dll Encdec</remarks>
	<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=4, Size:=120)> _
	Private Structure Infos_Complement
		''' <summary>
		''' Fields are marshalled in declaration order with 4-byte packing, and the total size is
		''' forced to 120 bytes, so field order, types and SizeConst values must match the native
		''' record exactly. Each ByValTStr field is a fixed ANSI buffer that includes its
		''' terminating null, so at most SizeConst-1 characters are kept.
		''' </summary>
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20)> Public szUserName As String
		'IN: Informations complementaires (O,N)
		Public bInfoComplement As Byte
		'OUT: Application de reception
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Public szApp As String
		'OUT: Reference supplementaire
		Public dwReference As Int32
		'OUT: Remise du rejet
		Public dwRemRejet As Int32
		'OUT: Recremise du rejet
		Public dwRecRejet As Int32
		'OUT: Remise du refus
		Public dwRemRefus As Int32
		'OUT: Remise du signe
		Public dwRemSigne As Int32
		'OUT: Recremise du refus
		Public dwRecRefus As Int32
		'OUT: Recremise du signe
		Public dwRecSigne As Int32
		'OUT: Nombre de porteurs
		Public bNbPtr As Byte
		'OUT: Pseudo du premier porteur
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20)> Public szPtr1 As String
		'OUT: Date de signature
		Public dwSignDate1 As Int32
		'OUT: Heure de Signature
		Public dwSignTime1 As Int32
		'OUT: Pseudo du second porteur
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20)> Public szPtr2 As String
		'OUT: Date de signature
		Public dwSignDate2 As Int32
		'OUT: Heure de Signature
		Public dwSignTime2 As Int32
	End Structure

''' <summary>
''' Returns an idbatch element followed, when the batch has status rows, by an hstviewbatch list of
''' status, date and user names, with the newest first.
''' </summary>
Public Function ImplPayBatchHstViewList(ByVal p_strIdBatch As String, ByVal p_strHstId As String) As String
	Dim l_strXml As New StringBuilder("", 4096)
	Dim l_cnnConnection As ADODB.Connection = New ADODB.Connection()
	Dim l_rdoPayServerCmd As ADODB.Command = New ADODB.Command()
	Dim l_recRecordset As ADODB.Recordset = Nothing
	Dim l_arrResult As System.Array
	Dim l_intIndex As Integer

	Dim l_strExec As New StringBuilder("", 1024)
	Dim l_lngTransaction As Integer

	'10010 declaration du code retour
	ImplPayBatchHstViewList = ""

	Try

		InitCommand(l_rdoPayServerCmd, True)

		l_cnnConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
		' The isolation level is set before Open, and only when Dsn_FiType is 1, so that the
		' transaction begun below reads uncommitted rows on that kind of source.
		If Dsn_FiType = 1 Then l_cnnConnection.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
		l_cnnConnection.Open(Dsn_Fi)
		'Initialisation de la connection
		InitConnection(l_cnnConnection)

		l_rdoPayServerCmd.ActiveConnection = l_cnnConnection

		'initialisation de la transaction
		l_lngTransaction = l_cnnConnection.BeginTrans

		'Vérification des droits de l'utilisateur
		m_TestSecurity(l_rdoPayServerCmd, p_strHstId, "", "")

		'BUG JIRA WEBMONITOR-191 probleme datatype et tri
		l_strXml.Append("<idbatch>")
		l_strXml.Append(p_strIdBatch)
		l_strXml.Append("</idbatch>")

		l_strExec.Append("SELECT STATUS_PAYBATCH.STATUS,STATUS_PAYBATCH.STATUS_DATE,STATUS_PAYBATCH.STATUS_VUNAME,STATUS_PAYBATCH.STATUS_FULLVUNAME")
		l_strExec.Append(" FROM STATUS_PAYBATCH WHERE STATUS_PAYBATCH.IDBATCH = ")
		' Long.Parse throws on a non-numeric or empty id, and the Catch block turns that into a
		' [26013] error.
		l_strExec.Append(Long.Parse(p_strIdBatch))
		l_strExec.Append(" ORDER BY STATUS_PAYBATCH.STATUS_DATE DESC ")

		l_rdoPayServerCmd.CommandText = l_strExec.ToString

		l_recRecordset = l_rdoPayServerCmd.Execute()

		If Not l_recRecordset.EOF Then
			l_strXml.Append("<hstviewbatch>")
			' GetRows returns a two-dimensional array indexed as (field, row), so dimension 1
			' counts rows and the field index follows the SELECT order (0 = STATUS through 3 =
			' STATUS_FULLVUNAME). For example, three history rows give GetLength(1) = 3 and
			' indices 0 to 2.
			l_arrResult = l_recRecordset.GetRows()
			l_recRecordset.Close()
			l_recRecordset = Nothing
			For l_intIndex = 0 To l_arrResult.GetLength(1) - 1
				'15918 tris sur les listes d'évènements
				l_strXml.Append("<row>")

				l_strXml.Append("<s>")
				l_strXml.Append(l_arrResult.GetValue(0, l_intIndex).ToString)
				l_strXml.Append("</s>")
				l_strXml.Append("<date>")
                ' A thread locale of 1033 puts the month first and any other locale puts the day
                ' first, always with 24-hour time.
                If GetThreadLocale() = 1033 Then
                    l_strXml.Append(CDate(l_arrResult.GetValue(1, l_intIndex)).ToString("MM/dd/yyyy HH:mm:ss"))
                Else
                    l_strXml.Append(CDate(l_arrResult.GetValue(1, l_intIndex)).ToString("dd/MM/yyyy HH:mm:ss"))
                End If
                l_strXml.Append("</date>")
				l_strXml.Append("<vuname><![CDATA[")
				l_strXml.Append(l_arrResult.GetValue(2, l_intIndex).ToString)
				l_strXml.Append("]]></vuname>")

				l_strXml.Append("<fullvuname><![CDATA[")
				l_strXml.Append(l_arrResult.GetValue(3, l_intIndex).ToString)
				l_strXml.Append("]]></fullvuname>")

				l_strXml.Append("</row>")
			Next
			l_strXml.Append("</hstviewbatch>")
		End If
		l_rdoPayServerCmd = Nothing

		'13453 on ferme la transaction
		l_cnnConnection.RollbackTrans()
		'on ferme la connexion à la base
		l_cnnConnection.Close()
		l_cnnConnection = Nothing
		l_strExec = Nothing

		ImplPayBatchHstViewList = l_strXml.ToString

	Catch ErrCode As Exception
		l_strExec = Nothing
		l_strXml = Nothing
		' The transaction handle is passed so that FreeDbContext can end the open transaction. The
		' methods that begin none pass 0.
		FreeDbContext(l_recRecordset, l_rdoPayServerCmd, l_cnnConnection, l_lngTransaction)
		'14550 et 14548
        If Not WriteStackTrace Then
            WriteStackTrace = True
            RaiseComException("[26013]" & ErrCode.Message & "<!--" & ErrCode.StackTrace & "-->")
        Else
            RaiseComException("[26013]" & ErrCode.Message)
        End If
    End Try

End Function

	''' <summary>
	''' Returns the pagination block followed by one page of AP_EXEC_HST rows for the series and
	''' batch. The lsthstap element is added only when the series has rows; a page past the last
	''' gives it empty.
	''' </summary>
	Public Function ImplPayEditHstSeries(ByVal p_strIdSerie As String, ByVal p_strIdBatch As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strHstId As String) As String

		Dim l_strXml As New StringBuilder("", 4096)
		Dim l_strSQLNumElmt As New StringBuilder("", 1024)
		Dim l_strSQLCommand As New StringBuilder("", 1024)
		Dim l_cnnConnection As ADODB.Connection = New ADODB.Connection()
		Dim l_rdoPayServerCmd As ADODB.Command = New ADODB.Command()
		Dim l_recRecordset As ADODB.Recordset = Nothing
		Dim l_arrResult As System.Array
		Dim l_intIndex As Integer
		Dim l_strStatus As String = Nothing

		ImplPayEditHstSeries = ""


		Try
			InitCommand(l_rdoPayServerCmd, True)
			l_cnnConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_cnnConnection.Open(Dsn_Fi)
			InitConnection(l_cnnConnection)

			l_rdoPayServerCmd.ActiveConnection = l_cnnConnection


			'Vérification des droits de l'utilisateur
			m_TestSecurity(l_rdoPayServerCmd, p_strHstId, "", "")

			' The series status is read first and goes into the s attribute of lsthstap. When
			' there is no AP_EXEC row, l_strStatus stays Nothing and the attribute is written
			' empty.
			l_strSQLCommand.Append("SELECT AP_EXEC.STATUS FROM AP_EXEC WHERE AP_EXEC.IDAP = ")
			l_strSQLCommand.Append(Long.Parse(p_strIdSerie))
			l_strSQLCommand.Append(" AND AP_EXEC.IDBATCH = ")
			l_strSQLCommand.Append(Long.Parse(p_strIdBatch))
			l_rdoPayServerCmd.CommandText = l_strSQLCommand.ToString
			' The builder is cleared after each use because it is reused for the history query
			' below.
			l_strSQLCommand.Remove(0, l_strSQLCommand.Length)
			l_recRecordset = l_rdoPayServerCmd.Execute()

			If Not l_recRecordset.EOF Then
				l_strStatus = l_recRecordset.Fields.Item("STATUS").Value.ToString
			End If
			l_recRecordset.Close()

			l_strSQLNumElmt.Append("SELECT COUNT(*) AS NUMELMNT FROM AP_EXEC_HST WHERE AP_EXEC_HST.IDAP = ")
			l_strSQLNumElmt.Append(Long.Parse(p_strIdSerie))
			l_strSQLNumElmt.Append(" AND AP_EXEC_HST.IDBATCH = ")
			l_strSQLNumElmt.Append(Long.Parse(p_strIdBatch))

			' POS is 1 when DATE_BEGIN is null, so sorting on POS first puts steps that have not
			' started after all dated ones, which are in start order.
			l_strSQLCommand.Append("SELECT AP_EXEC_HST.STATUS,AP_EXEC_HST.LABEL,AP_EXEC_HST.DATE_BEGIN,AP_EXEC_HST.DATE_END,AP_EXEC_HST.IDRAP,AP_EXEC_HST.IDREJ,AP_EXEC_HST.IDJOB,AP_EXEC_HST.IDTASK,AP_EXEC_HST.TASKTYPE, CASE WHEN AP_EXEC_HST.DATE_BEGIN IS NULL THEN 1 ELSE 0 END AS POS FROM AP_EXEC_HST WHERE AP_EXEC_HST.IDAP = ")
			l_strSQLCommand.Append(Long.Parse(p_strIdSerie))
			l_strSQLCommand.Append(" AND AP_EXEC_HST.IDBATCH = ")
			l_strSQLCommand.Append(Long.Parse(p_strIdBatch))
			l_strSQLCommand.Append(" ORDER BY POS ASC,DATE_BEGIN ASC")

			' The pagination block is built from the COUNT query and written ahead of the rows, so
			' the total does not depend on which page is read.
			l_strXml.Append(MyBase.GetPagination(p_strCurrentPage, p_strPageSize, l_strSQLNumElmt.ToString, l_rdoPayServerCmd, ""))

			l_rdoPayServerCmd.CommandText = l_strSQLCommand.ToString
			l_strSQLCommand.Remove(0, l_strSQLCommand.Length)


			l_recRecordset = l_rdoPayServerCmd.Execute()

			If Not l_recRecordset.EOF Then
				If Not String.IsNullOrEmpty(p_strCurrentPage) Then
					' Skips the rows of the earlier pages. For example, page 3 with a size of 20
					' moves past 40 rows, and GetRows(20) then takes rows 41 to 60, or fewer on
					' the last page. Moving past the last row leaves the recordset at EOF.
					l_recRecordset.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
					If Not l_recRecordset.EOF Then
						l_arrResult = l_recRecordset.GetRows(CInt(p_strPageSize))
					Else
						' A 0 by 0 array has GetLength(1) = 0, so an out-of-range page produces an
						' empty lsthstap element.
						l_arrResult = Array.CreateInstance(GetType(System.String), 0, 0)
					End If
				Else
					' With no current page given, the first page of p_strPageSize rows is
					' returned.
					l_arrResult = l_recRecordset.GetRows(CInt(p_strPageSize))
				End If

				l_recRecordset.Close()
				l_recRecordset = Nothing

				l_strXml.Append("<lsthstap idbatch=""")
                l_strXml.Append(p_strIdBatch)
                l_strXml.Append(""" idap=""")
                l_strXml.Append(p_strIdSerie)
                l_strXml.Append(""" s=""")
                l_strXml.Append(l_strStatus)
                l_strXml.Append(""">")

				For l_intIndex = 0 To l_arrResult.GetLength(1) - 1

					l_strXml.Append("<row>")

					l_strXml.Append("<s>")
					l_strXml.Append(l_arrResult.GetValue(0, l_intIndex).ToString)
					l_strXml.Append("</s>")
					l_strXml.Append("<label><![CDATA[")
					l_strXml.Append(l_arrResult.GetValue(1, l_intIndex).ToString)
					l_strXml.Append("]]></label>")
					l_strXml.Append("<dateb>")
					' A NULL column comes back as DBNull, whose ToString is empty, so a step with
					' no begin date gets an empty dateb element instead of a CDate conversion.
					If Not String.IsNullOrEmpty(l_arrResult.GetValue(2, l_intIndex).ToString) Then
                        If GetThreadLocale() = 1033 Then
                            l_strXml.Append(CDate(l_arrResult.GetValue(2, l_intIndex)).ToString("MM/dd/yyyy HH:mm:ss"))
                        Else
                            l_strXml.Append(CDate(l_arrResult.GetValue(2, l_intIndex)).ToString("dd/MM/yyyy HH:mm:ss"))
                        End If
                    End If
                    l_strXml.Append("</dateb>")
					l_strXml.Append("<datee>")
					' The same empty-value check covers steps that have not finished and so have
					' no DATE_END.
					If Not String.IsNullOrEmpty(l_arrResult.GetValue(3, l_intIndex).ToString) Then
                        If GetThreadLocale() = 1033 Then
                            l_strXml.Append(CDate(l_arrResult.GetValue(3, l_intIndex)).ToString("MM/dd/yyyy HH:mm:ss"))
                        Else
                            l_strXml.Append(CDate(l_arrResult.GetValue(3, l_intIndex)).ToString("dd/MM/yyyy HH:mm:ss"))
                        End If
                    End If
                    l_strXml.Append("</datee>")
					l_strXml.Append("<rpt>")
					l_strXml.Append(l_arrResult.GetValue(4, l_intIndex).ToString)
					l_strXml.Append("</rpt>")
					l_strXml.Append("<rj>")
					l_strXml.Append(l_arrResult.GetValue(5, l_intIndex).ToString)
					l_strXml.Append("</rj>")
					l_strXml.Append("<idjob>")
					l_strXml.Append(l_arrResult.GetValue(6, l_intIndex).ToString)
					l_strXml.Append("</idjob>")
					l_strXml.Append("<idtask>")
					l_strXml.Append(l_arrResult.GetValue(7, l_intIndex).ToString)
					l_strXml.Append("</idtask>")
					l_strXml.Append("<tasktype>")
					l_strXml.Append(l_arrResult.GetValue(8, l_intIndex).ToString)
					l_strXml.Append("</tasktype>")
					l_strXml.Append("</row>")
				Next
				l_strXml.Append("</lsthstap>")
			Else
				l_recRecordset.Close()
				l_recRecordset = Nothing
			End If

			l_rdoPayServerCmd = Nothing
			l_cnnConnection.Close()
			l_cnnConnection = Nothing

			ImplPayEditHstSeries = l_strXml.ToString


		Catch ErrCode As Exception
			' No transaction is opened in this method, so 0 is passed.
			FreeDbContext(l_recRecordset, l_rdoPayServerCmd, l_cnnConnection, 0)
			'14550 et 14548
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[26015]" & ErrCode.Message & "<!--" & ErrCode.StackTrace & "-->")
			Else
				RaiseComException("[26015]" & ErrCode.Message)
			End If
		Finally

			l_strSQLNumElmt = Nothing
			l_strSQLCommand = Nothing
		End Try

	End Function

	''' <summary>
	''' Returns True when at least one VIR row tied to a batch has a transfer id listed in PAYCORRID
	''' for the given file id.
	''' </summary>
	Public Function ImplExistPayBatch(ByVal p_strIdFic As String) As Boolean
		Dim l_strSQLQuery As New StringBuilder("", 512)
		Dim l_cnnConnection As ADODB.Connection = New ADODB.Connection()
		Dim l_rdoWebMonitorCmd As ADODB.Command = New ADODB.Command()
		Dim l_recRecordset As ADODB.Recordset = Nothing

		Dim l_blnExist As Boolean = False

		ImplExistPayBatch = True

		Try
			InitCommand(l_rdoWebMonitorCmd, True)
			l_cnnConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_cnnConnection.Open(Dsn_Fi)
			InitConnection(l_cnnConnection)

			l_rdoWebMonitorCmd.ActiveConnection = l_cnnConnection

			'Vérification des droits de l'utilisateur
			m_TestSecurity(l_rdoWebMonitorCmd, p_strIdFic, "", "")

			' COUNT(*) always yields exactly one row, so the result below is read without an EOF
			' check.
			l_strSQLQuery.Append("SELECT COUNT(*) AS CNT FROM VIR WHERE IDBATCH IS NOT NULL AND IDTRSVIR IN (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
			l_strSQLQuery.Append(Long.Parse(p_strIdFic))
			l_strSQLQuery.Append(")")
			l_rdoWebMonitorCmd.CommandText = l_strSQLQuery.ToString
			l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

			l_recRecordset = l_rdoWebMonitorCmd.Execute()

			If CLng(l_recRecordset.Fields.Item("CNT").Value) > 0 Then
				l_blnExist = True
			End If

			l_recRecordset.Close()
			l_recRecordset = Nothing

			ImplExistPayBatch = l_blnExist


		Catch ErrCode As Exception
			'14550 et 14548
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[26016]" & ErrCode.Message & "<!--" & ErrCode.StackTrace & "-->")
			Else
				RaiseComException("[26016]" & ErrCode.Message)
			End If
		Finally
			' The cleanup runs in Finally, on success as well as failure. By then the recordset is
			' already Nothing on the success path.
			FreeDbContext(l_recRecordset, l_rdoWebMonitorCmd, l_cnnConnection, 0)
			l_strSQLQuery = Nothing
		End Try

	End Function

	''' <summary>
	''' Returns the full text of the trace file recorded for a transfer. Without administrating
	''' privilege it returns a fixed message instead of raising an error.
	''' </summary>
	Public Function ImplSendTrace(ByVal p_strHstId As String) As String
		Dim l_strSQLQuery As New StringBuilder("", 512)
		Dim l_cnnConnection As ADODB.Connection = New ADODB.Connection()
		Dim l_rdoWebMonitorCmd As ADODB.Command = New ADODB.Command()
		Dim l_recRecordset As ADODB.Recordset = Nothing
		Dim l_strresult As String = String.Empty

		Dim l_nstream As FileStream = Nothing

		ImplSendTrace = ""
		Try
			InitCommand(l_rdoWebMonitorCmd, True)

			l_cnnConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_cnnConnection.Open(Dsn_Fi)
			InitConnection(l_cnnConnection)

			l_rdoWebMonitorCmd.ActiveConnection = l_cnnConnection

			If Administrating_Privilege Then
				l_strSQLQuery.Append("SELECT NOMFICTRACE FROM HST_TRF WHERE HSTID = ")
				l_strSQLQuery.Append(Long.Parse(p_strHstId))

				l_rdoWebMonitorCmd.CommandText = l_strSQLQuery.ToString
				l_strSQLQuery.Remove(0, l_strSQLQuery.Length)

				l_recRecordset = l_rdoWebMonitorCmd.Execute()

				' An empty string is returned when the HST_TRF row is missing or the recorded path
				' does not exist on disk.
				If Not l_recRecordset.EOF AndAlso System.IO.File.Exists(l_recRecordset.Fields.Item("NOMFICTRACE").Value.ToString) Then
					' FileShare.None makes the open fail if another process holds the file. The
					' resulting exception is raised as a [26017] error.
					l_nstream = File.Open(l_recRecordset.Fields.Item("NOMFICTRACE").Value.ToString, FileMode.Open, FileAccess.Read, FileShare.None)
					Dim l_oReader As StreamReader = New StreamReader(l_nstream)
					' StreamReader detects a byte-order mark and otherwise decodes as UTF-8.
					l_strresult = l_oReader.ReadToEnd()
					l_oReader.Close()
					l_oReader.Dispose()
					l_nstream.Close()
					l_nstream.Dispose()
					l_nstream = Nothing
				End If
				l_recRecordset.Close()
				l_recRecordset = Nothing
			Else
				l_strresult = "YOU DO NOT HAVE ENOUGH PRIVILEGES."
			End If
			ImplSendTrace = l_strresult

		Catch ErrCode As Exception
			'14550 et 14548
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[26017]" & ErrCode.Message & "<!--" & ErrCode.StackTrace & "-->")
			Else
				RaiseComException("[26017]" & ErrCode.Message)
			End If
		Finally
			FreeDbContext(l_recRecordset, l_rdoWebMonitorCmd, l_cnnConnection, 0)
			' The return value was already assigned above, so clearing this local does not change
			' what the caller receives.
			l_strresult = Nothing
			l_strSQLQuery = Nothing
		End Try

	End Function

End Class
