' Stand-in for Microsoft ADO (ADODB), the COM data-access library the Impl classes use: no COM
' here. Only the members the code calls, handing on to MySqlConnector against the MariaDB
' stand-in (stubs/mariadb.sh). Recordsets are client-side copies of the rows; the `?` markers of
' a Command are bound to its parameters in Append order. Enum values are ADO's.
' Three Oracle forms that MariaDB can't run, even in sql_mode=ORACLE, are written in MariaDB's
' words before the SQL is sent (see Command.ToMariaDb): TO_CHAR(d,'DY','NLS_DATE_LANGUAGE=AMERICAN'),
' SYSDATE - 7*n (days) and TO_CHAR(d,'IW') (ISO week).
Imports System.Data
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace ADODB

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum ExecuteOptionEnum
        adExecuteNoRecords = 128
    End Enum

    Public Enum IsolationLevelEnum
        adXactReadUncommitted = 256
        adXactCursorStability = 4096
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum DataTypeEnum
        adDouble = 5
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
    End Enum

    Public Class Connection
        Private m_oConn As MySqlConnection
        Friend Transaction As MySqlTransaction
        Private m_iLevel As Integer

        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        Public Property IsolationLevel As IsolationLevelEnum = IsolationLevelEnum.adXactCursorStability

        ''' <summary>
        ''' The connection string is read as a MySqlConnector connection string, not an OLE DB one
        ''' as in ADO, and Options is ignored here, whereas ADO accepts adAsyncConnect.
        ''' </summary>
        Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            Dim l_oBuilder As New MySqlConnectionStringBuilder(ConnectionString)
            If Not String.IsNullOrEmpty(UserID) Then l_oBuilder.UserID = UserID
            If Not String.IsNullOrEmpty(Password) Then l_oBuilder.Password = Password
            m_oConn = New MySqlConnection(l_oBuilder.ConnectionString)
            m_oConn.Open()
        End Sub

        Public ReadOnly Property State As Integer
            Get
                Return If(m_oConn IsNot Nothing AndAlso m_oConn.State = Data.ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Friend ReadOnly Property Native As MySqlConnection
            Get
                If State <> ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                Return m_oConn
            End Get
        End Property

        Public Function BeginTrans() As Integer
            If Transaction Is Nothing Then
                Transaction = Native.BeginTransaction(If(IsolationLevel = IsolationLevelEnum.adXactReadUncommitted, Data.IsolationLevel.ReadUncommitted, Data.IsolationLevel.ReadCommitted))
            End If
            m_iLevel += 1
            Return m_iLevel
        End Function

        Public Sub CommitTrans()
            If Transaction Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            m_iLevel -= 1
            If m_iLevel = 0 Then Transaction.Commit() : Transaction = Nothing
        End Sub

        ''' <summary>
        ''' This stub rolls back the whole outermost transaction and sets the level back to 0. In
        ''' ADO, RollbackTrans ends only the most recently opened nesting level.
        ''' </summary>
        Public Sub RollbackTrans()
            If Transaction Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
            Transaction.Rollback()
            Transaction = Nothing
            m_iLevel = 0
        End Sub

        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim l_oCmd As New Command With {.ActiveConnection = Me, .CommandText = CommandText}
            Return l_oCmd.Execute(RecordsAffected, , Options)
        End Function

        Public Sub Close()
            If Transaction IsNot Nothing Then Transaction.Dispose() : Transaction = Nothing
            m_iLevel = 0
            If m_oConn IsNot Nothing Then m_oConn.Close()
        End Sub
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    Public Class Parameter
        Public Property Name As String
        Public Property Type As Integer
        Public Property Direction As Integer
        Public Property Size As Integer
        Public Property Value As Object
        Public Property NumericScale As Byte
        Public Property Precision As Byte
    End Class

    Public Class Parameters
        Private ReadOnly m_lstItems As New List(Of Parameter)

        Public Sub Append(ByVal Object1 As Parameter)
            m_lstItems.Add(Object1)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_lstItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Parameter
            Get
                Return m_lstItems(IndexOf(Index))
            End Get
        End Property

        Public Sub Delete(ByVal Index As Object)
            m_lstItems.RemoveAt(IndexOf(Index))
        End Sub

        Private Function IndexOf(ByVal Index As Object) As Integer
            If TypeOf Index Is String Then
                Dim l_iPos As Integer = m_lstItems.FindIndex(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If l_iPos < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(Index))
                Return l_iPos
            End If
            Return CInt(Index)
        End Function
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String
        Public Property CommandTimeout As Integer = 30
        ''' <summary>
        ''' Prepared is stored but never read, so the command is not prepared. In ADO, True asks the
        ''' provider to compile the command before it first runs.
        ''' </summary>
        Public Property Prepared As Boolean
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = 0, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function

        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim l_oConn As MySqlConnection = ActiveConnection.Native
            Using l_oCmd As New MySqlCommand(ToMariaDb(CommandText), l_oConn, ActiveConnection.Transaction)
                l_oCmd.CommandTimeout = CommandTimeout
                Dim l_arrValues() As Object = If(TryCast(Parameters, Object()), Enumerable.Range(0, Me.Parameters.Count).Select(Function(i) Me.Parameters(i).Value).ToArray())
                For Each l_objValue As Object In l_arrValues
                    ' Only each parameter's Value is bound, by position. The Type, Size and
                    ' Direction passed to CreateParameter are not used here, whereas ADO converts
                    ' each value to the declared Type.
                    l_oCmd.Parameters.Add(New MySqlParameter With {.Value = If(l_objValue, DBNull.Value)})
                Next
                If (Options And ExecuteOptionEnum.adExecuteNoRecords) = ExecuteOptionEnum.adExecuteNoRecords AndAlso Options <> -1 Then
                    RecordsAffected = l_oCmd.ExecuteNonQuery()
                    Return Nothing
                End If
                ' All rows are copied into the Recordset at once, whatever the connection's
                ' CursorLocation says. With ADO's default server cursor, rows are fetched only as
                ' the cursor moves.
                Using l_oReader As MySqlDataReader = l_oCmd.ExecuteReader()
                    Dim l_oRs As New Recordset(l_oReader)
                    RecordsAffected = l_oReader.RecordsAffected
                    Return l_oRs
                End Using
            End Using
        End Function

        ''' <summary>Oracle's day abbreviation, date less 7*n days and ISO week, as MariaDB writes them; nothing else changes.</summary>
        Private Shared Function ToMariaDb(ByVal p_strSql As String) As String
            ' Only an argument with no parentheses or commas is rewritten, so
            ' TO_CHAR(TRUNC(d),'IW') reaches the server unchanged. ADO itself never alters the
            ' command text.
            p_strSql = Regex.Replace(p_strSql, "to_char\(([^(),]+),'DY','NLS_DATE_LANGUAGE=AMERICAN'\)", "ELT(WEEKDAY($1)+1,'MON','TUE','WED','THU','FRI','SAT','SUN')", RegexOptions.IgnoreCase)
            p_strSql = Regex.Replace(p_strSql, "SYSDATE - 7\*(\d+)", "SYSDATE - INTERVAL 7*$1 DAY", RegexOptions.IgnoreCase)
            Return Regex.Replace(p_strSql, "to_char\(([^(),]+),'IW'\)", "DATE_FORMAT($1,'%v')", RegexOptions.IgnoreCase)
        End Function
    End Class

    Public Class CommandClass
        Inherits Command
    End Class

    Public Class Field
        Private ReadOnly m_oRs As Recordset
        Private ReadOnly m_iIndex As Integer

        Friend Sub New(ByVal p_oRs As Recordset, ByVal p_iIndex As Integer)
            m_oRs = p_oRs
            m_iIndex = p_iIndex
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_oRs.Names(m_iIndex)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return m_oRs.CurrentRow(m_iIndex)
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly m_oRs As Recordset

        Friend Sub New(ByVal p_oRs As Recordset)
            m_oRs = p_oRs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_oRs.Names.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    Dim l_iPos As Integer = m_oRs.Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If l_iPos < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(Index))
                    Return New Field(m_oRs, l_iPos)
                End If
                If CInt(Index) < 0 OrElse CInt(Index) >= Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(Index))
                Return New Field(m_oRs, CInt(Index))
            End Get
        End Property
    End Class

    Public Class Recordset
        Friend ReadOnly Names As New List(Of String)
        Private ReadOnly m_lstRows As New List(Of Object())
        Private m_iPos As Integer
        Private m_blnOpen As Boolean

        Friend Sub New(ByVal p_oReader As MySqlDataReader)
            m_blnOpen = p_oReader.FieldCount > 0
            For l_i As Integer = 0 To p_oReader.FieldCount - 1
                Names.Add(p_oReader.GetName(l_i))
            Next
            While p_oReader.Read()
                Dim l_arrRow(p_oReader.FieldCount - 1) As Object
                p_oReader.GetValues(l_arrRow)
                m_lstRows.Add(l_arrRow)
            End While
        End Sub

        Public ReadOnly Property State As Integer
            Get
                Return If(m_blnOpen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                CheckOpen()
                Return New Fields(Me)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                CheckOpen()
                Return m_iPos >= m_lstRows.Count
            End Get
        End Property

        Friend ReadOnly Property CurrentRow As Object()
            Get
                If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return m_lstRows(m_iPos)
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            m_iPos += 1
        End Sub

        Public Sub Move(ByVal NumRecords As Integer)
            CheckOpen()
            ' As ADO: an error on an empty Recordset, or when moving forward from EOF.
            If m_lstRows.Count = 0 OrElse (EOF AndAlso NumRecords > 0) Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            ' A move before the first row stops on the first row, because this stub has no BOF
            ' position. ADO instead sets BOF when the cursor moves before the first record.
            m_iPos = Math.Max(0, Math.Min(m_lstRows.Count, m_iPos + NumRecords))
        End Sub

        ''' <summary>ADO's array: (field, row), from the current row on; the cursor moves past them.</summary>
        Public Function GetRows(Optional ByVal Rows As Integer = -1) As Object(,)
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Dim l_iCount As Integer = m_lstRows.Count - m_iPos
            If Rows >= 0 Then l_iCount = Math.Min(Rows, l_iCount)
            Dim l_arrResult(Names.Count - 1, l_iCount - 1) As Object
            For l_iRow As Integer = 0 To l_iCount - 1
                For l_iField As Integer = 0 To Names.Count - 1
                    l_arrResult(l_iField, l_iRow) = m_lstRows(m_iPos + l_iRow)(l_iField)
                Next
            Next
            m_iPos += l_iCount
            Return l_arrResult
        End Function

        Public Sub Close()
            CheckOpen()
            m_blnOpen = False
        End Sub

        Private Sub CheckOpen()
            If Not m_blnOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        End Sub
    End Class

End Namespace
