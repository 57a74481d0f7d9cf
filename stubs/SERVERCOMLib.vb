' Stand-in for SERVERCOMLib.File, the client of the maker's file-transfer server, which commands
' other machines and is not rebuilt here. It records the request the code sets up (Requests),
' accepts it, and hands back a new request id for each call.
Namespace SERVERCOMLib

    Public Class File
        Public Property ServerName As String
        Public Property ComputerName As String
        Public Property EntityName As String
        Public Property ServiceName As String
        Public Property Protocol As Integer
        Public Property ClientName As String
        Public Property Reference As String
        Public Property FileID As String
        Public Property RequestID As String

        ''' <summary>The requests asked, as "entity/service/client ref reference", oldest first.</summary>
        Public Shared ReadOnly Requests As New List(Of String)

        ''' <summary>Asks the server to receive the transfer again: accepted.</summary>
        Public Function Recv() As Integer
            Requests.Add(EntityName & "/" & ServiceName & "/" & ClientName & " ref " & Reference)
            RequestID = Guid.NewGuid().ToString("N").Substring(0, 16).ToUpperInvariant()
            Return 1
        End Function

        ''' <summary>Asks the server to send the file again: accepted.</summary>
        Public Function ReSend() As Integer
            Return Recv()
        End Function
    End Class

End Namespace
