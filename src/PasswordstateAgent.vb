''' <summary>
''' The agent: its start, which runs the scheduled jobs every poll interval, and the calls to the
''' server, the logging, the PowerShell host and the local database that the jobs share.
''' </summary>
Public Module PasswordstateAgent

    Sub Main()
        LoadSettings()
        CreateTables()

        AddLogging("Agent", "Started for SiteID = '" & SiteID & "', polling " & PasswordstateURL & " every " & PollInterval.ToString & " seconds.")

        ' A job is only started again once its last run has finished
        Do
            If Not AccountHeartbeatInProgress Then Call New Thread(AddressOf Heartbeats.QueryAccountHeartbeats).Start()
            If Not HostHeartbeatInProgress Then Call New Thread(AddressOf Heartbeats.QueryHostHeartbeats).Start()
            If Not PasswordResetInProgress Then Call New Thread(AddressOf PasswordResets.QueryPasswordResets).Start()
            Thread.Sleep(PollInterval * 1000)
        Loop
    End Sub

    ' Create the tables of the local database when they are missing
    Public Sub CreateTables()
        Dim DatabaseFile As String = AgentFolder + "\App_Data\PasswordstateAgent.db"
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DatabaseFile))

        Using Con As New SQLiteConnection("data source=" + DatabaseFile)
            Con.Open()
            Dim strSQL As String = "CREATE TABLE IF NOT EXISTS [Scripts] (ScriptID INTEGER, ScriptName TEXT, Script TEXT); "
            strSQL += "CREATE TABLE IF NOT EXISTS [ValidationScripts] (ScriptID INTEGER, ScriptName TEXT, Script TEXT); "
            strSQL += "CREATE TABLE IF NOT EXISTS [ResetResults] (ResetTaskQueueID INTEGER, ExecutionTime TEXT, Outcome TEXT, ScriptName TEXT, ScriptResults TEXT, HostID TEXT, HostName TEXT, TaskID TEXT, Dependency TEXT, DependencyType TEXT, DependencyName TEXT, DependencyCount TEXT)"
            Using Cmd As New SQLiteCommand(strSQL, Con)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Query all Validation Scripts held in the local database
    Public Function QueryValidationScripts() As DataTable
        Dim ValidationScripts As New DataTable
        Using Con As New SQLiteConnection("data source=" + AgentFolder + "\App_Data\PasswordstateAgent.db")
            Con.Open()
            Using Cmd As New SQLiteCommand("SELECT ScriptID, ScriptName, Script FROM [ValidationScripts]", Con)
                ValidationScripts.Load(Cmd.ExecuteReader())
            End Using
        End Using
        Return ValidationScripts
    End Function

    ' True only when the API answers its status call with 200
    Public Function APIAlive() As Boolean
        Try
            Using client As New HttpClient()
                client.DefaultRequestHeaders.Add("APIChecksum", APIChecksum)
                Using response = client.GetAsync(PasswordstateURL & "/remoteagentstatus/" & SiteID).Result
                    Return response.StatusCode = Net.HttpStatusCode.OK
                End Using
            End Using
        Catch ex As Exception
            AddLogging("Agent", "API not alive: " & ex.Message)
            Return False
        End Try
    End Function

    ' Send an error message to the API for this site; a failure to send is only logged
    Public Sub ReportErrorBackToAPI(Message As String)
        Try
            Using client As New HttpClient()
                client.DefaultRequestHeaders.Add("APIChecksum", APIChecksum)
                Dim content As New StringContent(ToHexString(AES_Encrypt(Message)), Encoding.UTF8, "text/plain")
                client.PostAsync(PasswordstateURL & "/remoteagenterrors/" & SiteID, content).Result.Dispose()
            End Using
        Catch ex As Exception
            AddLogging("Agent", "Could not report the error back to the API: " & ex.Message)
        End Try
    End Sub

    Public Sub AddLogging(Category As String, Message As String)
        Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & Category & "] " & Message)
    End Sub

    Public Sub LogHTTPException(Method As String, ex As Exception, ReportToAPI As Boolean)
        AddLogging("Error", Method & " - " & ex.Message)
        If ReportToAPI Then ReportErrorBackToAPI(Method & " - " & ex.Message)
    End Sub

    ' Run a script in PowerShell in this process. Returns its output, one object a line, or the
    ' messages of its errors
    Public Function RunPowerShellScript(Script As String) As String
        Try
            Using PowerShellInstance As PowerShell = PowerShell.Create()
                PowerShellInstance.AddScript(Script)
                Dim Output As New StringBuilder
                For Each Item As PSObject In PowerShellInstance.Invoke()
                    If Item IsNot Nothing Then Output.AppendLine(Item.ToString())
                Next
                For Each ErrorItem As ErrorRecord In PowerShellInstance.Streams.Error
                    Output.AppendLine(ErrorItem.ToString())
                Next
                Return Output.ToString().Trim()
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ' Double each single quote, as PowerShell's single-quoted strings need
    Public Function EscapeSingleQuotes(Value As String) As String
        Return Value.Replace("'", "''")
    End Function

End Module
