''' <summary>
''' Stand-in for the password server that the agent talks to; not the real server. It serves the
''' lists of a data folder's plain JSON files (accounts.json, hosts.json, passwordresets.json,
''' dependencies.json) in the agent's own hex-and-AES envelope, refuses a wrong APIChecksum with 401,
''' answers the status call, and decrypts what the agent posts back into the data folder's results
''' folder (a file a list, and errors.txt for the error reports) and onto the console.
''' Start: Server PREFIX DATAFOLDER APICHECKSUM, such as Server http://localhost:5080/ example/data ChangeThisChecksum
''' </summary>
Public Module StandInServer

    Sub Main(args As String())
        Start(args(0), args(1), args(2))
        Console.WriteLine("Serving " & args(1) & " on " & args(0) & ". Results go to " & Path.Combine(args(1), "results"))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Start(Prefix As String, DataFolder As String, Checksum As String) As HttpListener
        ' The envelope is the agent's own Crypto, keyed from the same checksum
        GlobalSettings.APIChecksum = Checksum

        Dim Listener As New HttpListener()
        Listener.Prefixes.Add(Prefix)
        Listener.Start()

        Dim Worker As New Thread(
            Sub()
                Try
                    Do
                        Dim Context = Listener.GetContext()
                        Try
                            Answer(Context, DataFolder, Checksum)
                        Catch ex As Exception
                            Console.WriteLine("Request failed: " & ex.Message)
                            Context.Response.StatusCode = 500
                            Context.Response.Close()
                        End Try
                    Loop
                Catch ex As HttpListenerException
                    ' The listener was stopped
                End Try
            End Sub)
        Worker.IsBackground = True
        Worker.Start()

        Return Listener
    End Function

    Private Sub Answer(Context As HttpListenerContext, DataFolder As String, Checksum As String)
        ' The list is the path's segment before the SiteID, such as "accounts" in
        ' /api/remoteagentheartbeat/accounts/1
        Dim Segments = Context.Request.Url.AbsolutePath.TrimEnd("/"c).Split("/"c)
        Dim ListName = Segments(Segments.Length - 2)
        Dim ResultsFolder = Path.Combine(DataFolder, "results")
        Dim Body As String = ""

        If Context.Request.Headers("APIChecksum") <> Checksum Then
            Context.Response.StatusCode = 401
        ElseIf ListName = "remoteagentstatus" Then
            Body = "OK"
        ElseIf Context.Request.HttpMethod = "GET" Then
            Dim DataFile = Path.Combine(DataFolder, ListName & ".json")
            If File.Exists(DataFile) Then
                Body = ToHexString(AES_Encrypt(File.ReadAllText(DataFile)))
            Else
                Context.Response.StatusCode = 404
            End If
        Else
            Dim Posted = New StreamReader(Context.Request.InputStream).ReadToEnd()
            Directory.CreateDirectory(ResultsFolder)
            If ListName = "remoteagenterrors" Then
                Dim Message = AES_Decrypt(ToHexBytes(Posted))
                File.AppendAllText(Path.Combine(ResultsFolder, "errors.txt"), Message & Environment.NewLine)
                Console.WriteLine("Error reported: " & Message)
            Else
                Dim Results = JsonConvert.DeserializeObject(Of AgentPostResults)(Posted)
                Dim Rows = AES_Decrypt(ToHexBytes(Results.EncryptedData))
                File.WriteAllText(Path.Combine(ResultsFolder, ListName & ".json"), Rows)
                Console.WriteLine(ListName & " results, elapsed " & Results.ElapsedTime & ": " & Rows)
            End If
        End If

        Dim Bytes = Encoding.UTF8.GetBytes(Body)
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Context.Response.Close()
    End Sub

End Module
