Imports MySqlConnector

' The classes share one database: run them one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: a facade set up as a page sets it, on the MariaDB stand-in
''' (WEBMONITOR_DSN, as for the start), and a way to put rows in place.</summary>
Public Module TestDb
    Public ReadOnly Dsn As String = If(Environment.GetEnvironmentVariable("WEBMONITOR_DSN"), "Server=127.0.0.1;Port=3306;Database=WEBMONITOR;User ID=wm;Password=wm")

    Public Function NewFacade(Optional ByVal p_strEntity As String = "ENT1", Optional ByVal p_strUser As String = "USR1") As Global.WEBMONITOR.WEBMONITOR
        Return New Global.WEBMONITOR.WEBMONITOR With {.DsnFi = Dsn, .DsnFiType = 2, .EntityName = p_strEntity, .UserName = p_strUser, .DbTO = 30,
            .ReadingPrivilege = True, .WrittingPrivilege = True, .ValidatingPrivilege = True, .AdministratingPrivilege = True,
            .Language = "1", .ServiceName = "SVC", .FunctionName = "FN", .InstallPath = IO.Path.GetTempPath()}
    End Function

    ''' <summary>Runs each statement; ? marks take the values in order.</summary>
    Public Function Sql(ByVal p_strSql As String, ParamArray p_arrValues As Object()) As Object
        Using l_oConn As New MySqlConnection(Dsn)
            l_oConn.Open()
            Using l_oCmd As New MySqlCommand(p_strSql, l_oConn)
                For Each l_objValue In p_arrValues
                    l_oCmd.Parameters.Add(New MySqlParameter With {.Value = l_objValue})
                Next
                Return l_oCmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Module
