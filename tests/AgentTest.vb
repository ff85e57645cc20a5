' The jobs share the agent's module state, so the tests run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What each test starts from: a new agent folder with the local database made by the start's own
''' code, and stubs/Server on a free loopback port serving a new data folder.
''' </summary>
Public MustInherit Class AgentTest
    Implements IDisposable

    Protected ReadOnly DataFolder As String
    Protected ReadOnly Server As HttpListener

    Protected Sub New()
        Dim Folder = Directory.CreateTempSubdirectory().FullName
        DataFolder = Path.Combine(Folder, "data")
        Directory.CreateDirectory(DataFolder)

        Dim Port = FreePort()
        GlobalSettings.AgentFolder = Folder & "/"
        GlobalSettings.PasswordstateURL = "http://localhost:" & Port & "/api"
        GlobalSettings.SiteID = "7"
        GlobalSettings.HBPingRequests = 1
        GlobalSettings.PingPacketSize = 32
        GlobalSettings.HBPingTimeout = 500
        GlobalSettings.HBOpenPortTimeout = 5000
        Server = StandInServer.Start("http://localhost:" & Port & "/", DataFolder, "test-checksum")
        CreateTables()
    End Sub

    Private Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    ' Write a list for the stand-in to serve: each row is the defaults with the row's own values
    ' put over them. Both are JSON objects, which may use single quotes.
    Protected Sub WriteList(Name As String, Defaults As String, ParamArray Rows() As String)
        Dim List As New JArray
        For Each Row In Rows
            Dim Item = JObject.Parse(Defaults)
            Item.Merge(JObject.Parse(Row))
            List.Add(Item)
        Next
        File.WriteAllText(Path.Combine(DataFolder, Name & ".json"), List.ToString())
    End Sub

    Protected Sub AddScript(Table As String, ScriptID As Integer, ScriptName As String, Script As String)
        Using Con As New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")
            Con.Open()
            Dim Cmd As New SQLiteCommand("INSERT INTO [" & Table & "] (ScriptID, ScriptName, Script) VALUES (@ScriptID, @ScriptName, @Script)", Con)
            Cmd.Parameters.AddWithValue("@ScriptID", ScriptID)
            Cmd.Parameters.AddWithValue("@ScriptName", ScriptName)
            Cmd.Parameters.AddWithValue("@Script", Script)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' The rows the stand-in received for a list, or Nothing when none were posted
    Protected Function Posted(Name As String) As JArray
        Dim ResultsFile = Path.Combine(DataFolder, "results", Name & ".json")
        Return If(File.Exists(ResultsFile), JArray.Parse(File.ReadAllText(ResultsFile)), Nothing)
    End Function

    Protected Function ReportedErrors() As String
        Dim ErrorsFile = Path.Combine(DataFolder, "results", "errors.txt")
        Return If(File.Exists(ErrorsFile), File.ReadAllText(ErrorsFile), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

End Class
