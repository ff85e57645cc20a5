' Runs one cycle of queued password resets for this agent's site. It downloads an encrypted task
' list from the server API, attaches script text from the local SQLite Scripts table, and
' downloads dependency rows whose scripts are filled in the same way. QueryPasswordResets drives
' this path, then hands both tables to ProcessPendingResetTasksStage2, which calls
' SynchronizeAccount for Active Directory accounts and RunPowerShellScript on text built by
' UpdateScriptVariables for everything else. Results are encrypted and posted back to the same API
' URL. If the API is unreachable, they are written to the local ResetResults table and
' ResetsTracking is flagged. GlobalSettings.PasswordResetInProgress is raised at the start of a
' cycle and cleared on each exit path.
Imports System.IO
Imports System.Management.Automation
Imports System.Data.SQLite
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json

''' <summary>
''' All members are Shared, so the class keeps no instance state; it coordinates with the rest of
''' the agent only through GlobalSettings, ResetsTracking and the local database file.
''' </summary>
Public Class PasswordResets

    ''' <summary>
    ''' Blocks the calling thread for the whole cycle, because every HTTP call waits on .Result and
    ''' each reset runs in sequence inside ProcessPendingResetTasksStage2. Any exception raised
    ''' inside the Try, including ones from decryption, SQLite or QueryDependencies, ends the cycle
    ''' in the Catch with both progress flags cleared.
    ''' </summary>
    Public Shared Sub QueryPasswordResets()

        Dim strSQL As String = ""
        Dim iNumOfResetTasks As Integer = 0
        Dim PasswordResetTasksTable As New DataTable
    
        PasswordResetTasksTable.Columns.Add("ResetTaskQueueID").DataType = GetType(Integer)
        PasswordResetTasksTable.Columns.Add("QueuedAt").DataType = GetType(DateTime)
        PasswordResetTasksTable.Columns.Add("PasswordID").DataType = GetType(Integer)
        PasswordResetTasksTable.Columns.Add("Title")
        PasswordResetTasksTable.Columns.Add("UserName")
        PasswordResetTasksTable.Columns.Add("Description")
        PasswordResetTasksTable.Columns.Add("ExpiryDate").DataType = GetType(DateTime)
        PasswordResetTasksTable.Columns.Add("URL")
        PasswordResetTasksTable.Columns.Add("Password")
        PasswordResetTasksTable.Columns.Add("OldPassword")
        PasswordResetTasksTable.Columns.Add("GenericField1")
        PasswordResetTasksTable.Columns.Add("GenericField2")
        PasswordResetTasksTable.Columns.Add("GenericField3")
        PasswordResetTasksTable.Columns.Add("GenericField4")
        PasswordResetTasksTable.Columns.Add("GenericField5")
        PasswordResetTasksTable.Columns.Add("GenericField6")
        PasswordResetTasksTable.Columns.Add("GenericField7")
        PasswordResetTasksTable.Columns.Add("GenericField8")
        PasswordResetTasksTable.Columns.Add("GenericField9")
        PasswordResetTasksTable.Columns.Add("GenericField10")
        PasswordResetTasksTable.Columns.Add("AccountTypeID")
        PasswordResetTasksTable.Columns.Add("AccountType")
        PasswordResetTasksTable.Columns.Add("Notes")
        PasswordResetTasksTable.Columns.Add("PasswordListID").DataType = GetType(Integer)
        PasswordResetTasksTable.Columns.Add("PasswordList")
        PasswordResetTasksTable.Columns.Add("TreePath")
        PasswordResetTasksTable.Columns.Add("ADAccount").DataType = GetType(Boolean)
        PasswordResetTasksTable.Columns.Add("ADDomainNetBIOS")
        PasswordResetTasksTable.Columns.Add("FQDN")
        PasswordResetTasksTable.Columns.Add("ADDomainLDAP")
        PasswordResetTasksTable.Columns.Add("ScheduledReset").DataType = GetType(Boolean)
        PasswordResetTasksTable.Columns.Add("ScriptID")
        PasswordResetTasksTable.Columns.Add("PrivilegedAccountUserName")
        PasswordResetTasksTable.Columns.Add("PrivilegedAccountPassword")
        PasswordResetTasksTable.Columns.Add("KeyType")
        PasswordResetTasksTable.Columns.Add("PassPhrase")
        PasswordResetTasksTable.Columns.Add("PrivateKey")
        PasswordResetTasksTable.Columns.Add("HostID")
        PasswordResetTasksTable.Columns.Add("HostName")
        PasswordResetTasksTable.Columns.Add("HostType")
        PasswordResetTasksTable.Columns.Add("OperatingSystem")
        PasswordResetTasksTable.Columns.Add("SQLInstanceName")
        PasswordResetTasksTable.Columns.Add("DatabasePortNumber")
        PasswordResetTasksTable.Columns.Add("RemoteConnectionPortNumber")
        PasswordResetTasksTable.Columns.Add("DelayPasswordResetTasks")
        PasswordResetTasksTable.Columns.Add("Dependencies")
        PasswordResetTasksTable.Columns.Add("ScriptName")
        PasswordResetTasksTable.Columns.Add("Script")
        PasswordResetTasksTable.Columns.Add("LDAP").DataType = GetType(Boolean)

        ' Local copy of the Scripts table, used only to look up a script's name and text by
        ' ScriptID for tasks and dependencies.
        Dim ScriptsDataTable As New DataTable
        ScriptsDataTable.Columns.Add("ScriptID").DataType = GetType(Integer)
        ScriptsDataTable.Columns.Add("ScriptName")
        ScriptsDataTable.Columns.Add("Script")

        ' Replaced by the table QueryDependencies returns, so these columns only document the
        ' shape that is expected back.
        Dim DependenciesDataTable As New DataTable
        DependenciesDataTable.Columns.Add("TaskID").DataType = GetType(Integer)
        DependenciesDataTable.Columns.Add("DependencyType")
        DependenciesDataTable.Columns.Add("DependencyName")
        DependenciesDataTable.Columns.Add("HostID")
        DependenciesDataTable.Columns.Add("PasswordID")
        DependenciesDataTable.Columns.Add("ScriptID")
        DependenciesDataTable.Columns.Add("ScriptName")
        DependenciesDataTable.Columns.Add("Script")
        DependenciesDataTable.Columns.Add("HostName")
        DependenciesDataTable.Columns.Add("SQLInstanceName")
        DependenciesDataTable.Columns.Add("DatabasePortNumber")
        DependenciesDataTable.Columns.Add("RemoteConnectionPortNumber")
        DependenciesDataTable.Columns.Add("OperatingSystem")

        Dim Timer As Integer = 0
        Timer = System.Environment.TickCount

        ' Declared outside the Try so that the Finally block can dispose them even when an
        ' exception is thrown before they are assigned.
        Dim HttpClient As HttpClient = Nothing
        Dim DownloadResponse As HttpResponseMessage = Nothing

        Try
            ' Other parts of the agent can read this flag to see that a cycle is running; every
            ' branch below sets it back to False.
            GlobalSettings.PasswordResetInProgress = True

            AddLogging("PasswordResets", "Starting querying for scheduled Password Resets.")

            ' The same URL serves both the GET for tasks and the later POST of results, so
            ' changing it affects both calls.
            Dim APIMethodCall As String = GlobalSettings.PasswordstateURL + "/remoteagentresets/passwordresets/" + GlobalSettings.SiteID

            HttpClient = New HttpClient
            HttpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
            DownloadResponse = HttpClient.GetAsync(APIMethodCall).Result

            If DownloadResponse.StatusCode = Net.HttpStatusCode.OK Then

                PasswordResetTasksTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(DownloadResponse.Content.ReadAsStringAsync().Result)))

                iNumOfResetTasks = PasswordResetTasksTable.Rows.Count
                
                ' With zero tasks, nothing is run or posted; control skips to the cleanup and the
                ' "Finished querying" log line.
                If PasswordResetTasksTable.Rows.Count > 0 Then

                    'Need to check if we have any Password reset Scripts at this point in time as well.  If not, we need to report back as an error
                    AddLogging("PasswordResets", "Started processing Password Resets for " + iNumOfResetTasks.ToString() + " different accounts.")
                    ' The database path is built from GlobalSettings.AgentFolder, so each agent
                    ' install reads its own local tables.
                    Using Con As New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                        Con.Open()

                        strSQL = "SELECT * "
                        strSQL += "FROM [Scripts] "
                        Dim Cmd As New SQLiteCommand(strSQL, Con)
                        Dim Reader As SQLiteDataReader
                        Reader = Cmd.ExecuteReader

                        If Reader.HasRows Then
                            While Reader.Read()
                                ' ScriptID is read as text and converted into the Integer column.
                                ' The later lookups compare it again as text, so "12" matches a
                                ' task's ScriptID of "12".
                                ScriptsDataTable.Rows.Add(Reader("ScriptID").ToString(), Reader("ScriptName").ToString(), Reader("Script"))
                            End While
                        End If
                        Reader.Dispose()
                        Cmd.Dispose()
                    End Using

                    ' Without local scripts no reset can run, so the cycle is reported as an
                    ' error. Control still reaches the disposal and the "Finished querying" log
                    ' below, and nothing is posted.
                    If ScriptsDataTable.Rows.Count = 0 Then
                        ' Cannot process any Password Reset Scripts if we don't have any scirpts available

                        GlobalSettings.PasswordResetInProgress = False
                        AddLogging("PasswordResets", "API Call error for QueryPasswordResets - No Password Reset Scripts found. Please Refresh all Remote Tables for the Site Location with SiteID = '" + GlobalSettings.SiteID + "'.")
                        ReportErrorBackToAPI("API Call error for QueryPasswordResets - No Password Reset Scripts found. Please Refresh all Remote Tables for the Site Location with SiteID = '" + GlobalSettings.SiteID + "'.")

                    Else
                        ' Copies the script name and text onto each task by ScriptID. If two
                        ' Scripts rows share an ID, the last one read wins. An ID with no match
                        ' leaves both fields as empty strings.
                        For x = 0 To PasswordResetTasksTable.Rows.Count - 1 Step 1

                            Dim ScriptName = ""
                            Dim Script = ""
                            Dim ScriptID As String = PasswordResetTasksTable.Rows(x)("ScriptID").ToString()

                            ' Tasks whose ScriptID is "0" keep whatever ScriptName and Script
                            ' values the server sent, since no lookup is made for them.
                            If ScriptID <> "0" Then
                                For Each ScriptRow As DataRow In ScriptsDataTable.Rows
                                    If ScriptRow("ScriptID").ToString() = ScriptID Then
                                        ScriptName = ScriptRow("ScriptName").ToString()
                                        Script = ScriptRow("Script").ToString()
                                    End If
                                Next

                                PasswordResetTasksTable.Rows(x)("ScriptName") = ScriptName
                                PasswordResetTasksTable.Rows(x)("Script") = Script
                            End If

                        Next

                        ' Get any Dependencies we need to process
                        DependenciesDataTable = QueryDependencies()

                        If DependenciesDataTable.Rows.Count > 0 Then
                            ' This is the same ScriptID lookup as for tasks. Each dependency
                            ' carries its own script, separate from the task it belongs to.
                            For y = 0 To DependenciesDataTable.Rows.Count - 1 Step 1

                                Dim ScriptName = ""
                                Dim Script = ""
                                Dim ScriptID As String = DependenciesDataTable.Rows(y)("ScriptID").ToString()

                                If ScriptID <> "0" Then
                                    For Each ScriptRow As DataRow In ScriptsDataTable.Rows
                                        If ScriptRow("ScriptID").ToString() = ScriptID Then
                                            ScriptName = ScriptRow("ScriptName").ToString()
                                            Script = ScriptRow("Script").ToString()
                                        End If
                                    Next

                                    DependenciesDataTable.Rows(y)("ScriptName") = ScriptName
                                    DependenciesDataTable.Rows(y)("Script") = Script
                                End If
                            Next

                        End If

                        ' Version 6305, when running a password reset forever, was consuming far too much memory.  Changed processing to not use memory as much
                        ' apart from on the DTs
                        Dim ResetResultsDataTable As New DataTable
                        ResetResultsDataTable.Columns.Add("ResetTaskQueueID").DataType = GetType(Integer)
                        ResetResultsDataTable.Columns.Add("ExecutionTime")
                        ResetResultsDataTable.Columns.Add("Outcome")
                        ResetResultsDataTable.Columns.Add("ScriptName")
                        ResetResultsDataTable.Columns.Add("ScriptResults")
                        ResetResultsDataTable.Columns.Add("HostID")
                        ResetResultsDataTable.Columns.Add("HostName")
                        ResetResultsDataTable.Columns.Add("TaskID")
                        ResetResultsDataTable.Columns.Add("Dependency")
                        ResetResultsDataTable.Columns.Add("DependencyType")
                        ResetResultsDataTable.Columns.Add("DependencyName")
                        ResetResultsDataTable.Columns.Add("DependencyCount")

                        ' Stage2 disposes both tables passed to it, so neither
                        ' PasswordResetTasksTable nor DependenciesDataTable should be read for
                        ' data after this call.
                        ResetResultsDataTable = ProcessPendingResetTasksStage2(PasswordResetTasksTable, DependenciesDataTable)

                        AddLogging("PasswordResets", "Finished processing Password Resets for " + iNumOfResetTasks.ToString() + " different accounts. Results will now be sent back to the API.")

                        ' A short period of time to let the audit logging catch up - not 100% if this is required, however we'll give it a short sleep anyway
                        System.Threading.Thread.Sleep(1000)

                        ' Worked out how long the resets did now take to complete
                        Dim ElapsedTime As String = ""
                        ' For example, 3,725,000 ms gives 3725 seconds and the string "01:02:05".
                        ' Only the Hours, Minutes and Seconds parts are used, so a run of 90,000
                        ' seconds (one day and one hour) formats as "01:00:00".
                        Dim TimeTaken As TimeSpan = TimeSpan.FromSeconds((System.Environment.TickCount - Timer) / 1000.0)
                        ElapsedTime = TimeTaken.Hours.ToString().PadLeft(2, "0"c) + ":" + TimeTaken.Minutes.ToString().PadLeft(2, "0"c) + ":" + TimeTaken.Seconds.ToString().PadLeft(2, "0"c)

                        ' APIAlive decides whether results go straight back to the server or into
                        ' the local ResetResults table for a later push.
                        If APIAlive() Then
                            
                            AddLogging("PasswordResets", "API Alive and about to send back results.")

                            ' The results table goes through JSON, then AES, then hex, which is
                            ' the reverse of the decoding applied to the downloaded tasks.
                            Dim EncryptedHexData As String = Crypto.ToHexString(Crypto.AES_Encrypt(JsonConvert.SerializeObject(ResetResultsDataTable)))

                            ' The POST body is this wrapper serialized as JSON, carrying the
                            ' encrypted hex results and the elapsed-time string.
                            Dim clsPostResults As New AgentPostResults
                            clsPostResults.EncryptedData = EncryptedHexData
                            clsPostResults.ElapsedTime = ElapsedTime
        
                            Dim stringContent As New StringContent(JsonConvert.SerializeObject(clsPostResults), Encoding.UTF8, "application/json")

                            Dim PostBackResponse As HttpResponseMessage = HttpClient.PostAsync(APIMethodCall, stringContent).Result

                            ' A failed POST is logged and reported, but the results are not
                            ' written locally on this path.
                            If PostBackResponse.StatusCode <> Net.HttpStatusCode.OK Then
                                AddLogging("PasswordResets", "QueryPasswordResets - Failed Postback = " + PostBackResponse.ReasonPhrase.ToString())
                                ReportErrorBackToAPI("QueryPasswordResets - Failed Postback = " + PostBackResponse.ReasonPhrase.ToString())
                            End If


                            GlobalSettings.PasswordResetInProgress = False
                            PostBackResponse.Dispose()
                            
                        Else
                            ' Can't talk to the API server, if we are due to push password resets manually, they need to be stored somewhere locally
                            ResetsTracking.ResetsInProgress = True
                            ResetsTracking.ElapsedTime = ElapsedTime

                            ' v6305
                            ' If they are doing the poor configuration of setting this reset job for all hosts, to run forever, upon each reset cycle the last reset task results in 
                            ' stored in the local DB are deleted
                            Using Con As New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")
                                ' Every row is deleted first, so the table only ever holds the
                                ' latest cycle's results and does not grow across repeated cycles.
                                strSQL = "DELETE FROM [ResetResults]"
                                Dim Cmd As New SQLiteCommand(strSQL, Con)
                                Con.Open()
                                Cmd.ExecuteNonQuery()
                                Cmd.Dispose()
                            End Using

                            ' Each result row opens its own connection. The parameters are added
                            ' in the same order as the column list and the ? placeholders, so a
                            ' new column must be added in all three places in the same position.
                            For Each ResetResultRow As DataRow In ResetResultsDataTable.Rows
                                Using Con As New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")

                                    strSQL = "INSERT INTO [ResetResults] (ResetTaskQueueID, ExecutionTime, Outcome, ScriptName, ScriptResults, HostID, HostName, TaskID, Dependency, DependencyType, DependencyName, DependencyCount) "
                                    strSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                                    Dim Cmd As New SQLiteCommand(Con) With {.CommandText = strSQL}
                                    Cmd.Parameters.AddWithValue("ResetTaskQueueID", ResetResultRow("ResetTaskQueueID").ToString())
                                    Cmd.Parameters.AddWithValue("ExecutionTime", ResetResultRow("ExecutionTime").ToString())
                                    Cmd.Parameters.AddWithValue("Outcome", ResetResultRow("Outcome").ToString())
                                    Cmd.Parameters.AddWithValue("ScriptName", ResetResultRow("ScriptName").ToString())
                                    Cmd.Parameters.AddWithValue("ScriptResults", ResetResultRow("ScriptResults").ToString())
                                    Cmd.Parameters.AddWithValue("HostID", ResetResultRow("HostID").ToString())
                                    Cmd.Parameters.AddWithValue("HostName", ResetResultRow("HostName").ToString())
                                    Cmd.Parameters.AddWithValue("TaskID", ResetResultRow("TaskID").ToString())
                                    Cmd.Parameters.AddWithValue("Dependency", ResetResultRow("Dependency").ToString())
                                    Cmd.Parameters.AddWithValue("DependencyType", ResetResultRow("DependencyType").ToString())
                                    Cmd.Parameters.AddWithValue("DependencyName", ResetResultRow("DependencyName").ToString())
                                    Cmd.Parameters.AddWithValue("DependencyCount", ResetResultRow("DependencyCount").ToString())
                                    Con.Open()
                                    Cmd.ExecuteNonQuery()
                                    Con.Close()

                                End Using
                            Next

                        End If

                    End If

                End If

                ' These objects are disposed here on the OK path. The Finally block disposes the
                ' response and client again whichever path was taken.
                DownloadResponse.Dispose()
                HttpClient.Dispose()
                PasswordResetTasksTable.Dispose()
                ScriptsDataTable.Dispose()

                GlobalSettings.PasswordResetInProgress = False

                AddLogging("PasswordResets", "Finished querying for scheduled Password Resets.")

            Else

                'v6304
                ResetsTracking.ResetsInProgress = False

                GlobalSettings.PasswordResetInProgress = False

                ' The status code and reason phrase both come from the failed GET, and the same
                ' text is written to the local log and reported to the API.
                AddLogging("PasswordResets", "API Call error for QueryPasswordResets = " + DownloadResponse.StatusCode.ToString() + ", " + DownloadResponse.ReasonPhrase.ToString())
                ReportErrorBackToAPI("API Call error for QueryPasswordResets = " + DownloadResponse.StatusCode.ToString() + ", " + DownloadResponse.ReasonPhrase.ToString())

            End If

        Catch ex As Exception

            'v6304
            ResetsTracking.ResetsInProgress = False

            GlobalSettings.PasswordResetInProgress = False

            ' The exception is logged here rather than rethrown, so the caller sees a normal
            ' return even when the cycle failed.
            LogHTTPException("QueryPasswordResets", ex, False)

        Finally
            ' The null-conditional calls cover exceptions thrown before the client or response was
            ' assigned.
            DownloadResponse?.Dispose()
            HttpClient?.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Fetches this site's dependency rows using the same header and the same
    ''' hex-then-AES-then-JSON decoding as the task download. On any status other than OK, it
    ''' returns the empty table built below, so callers see zero dependencies and no error is
    ''' logged. Exceptions are not caught here.
    ''' </summary>
    Public Shared Function QueryDependencies() As DataTable

        Dim DependenciesDataTable As New DataTable
        DependenciesDataTable.Columns.Add("TaskID").DataType = GetType(Integer)
        DependenciesDataTable.Columns.Add("DependencyType")
        DependenciesDataTable.Columns.Add("DependencyName")
        DependenciesDataTable.Columns.Add("HostID")
        DependenciesDataTable.Columns.Add("PasswordID")
        DependenciesDataTable.Columns.Add("ScriptID")
        DependenciesDataTable.Columns.Add("ScriptName")
        DependenciesDataTable.Columns.Add("Script")
        DependenciesDataTable.Columns.Add("HostName")
        DependenciesDataTable.Columns.Add("SQLInstanceName")
        DependenciesDataTable.Columns.Add("DatabasePortNumber")
        DependenciesDataTable.Columns.Add("RemoteConnectionPortNumber")
        DependenciesDataTable.Columns.Add("OperatingSystem")

        Dim APIMethodCall As String = GlobalSettings.PasswordstateURL + "/remoteagentresets/dependencies/" + GlobalSettings.SiteID

        Using HttpClient As New HttpClient()
            HttpClient.DefaultRequestHeaders.Add("APIChecksum", GlobalSettings.APIChecksum)
            Using DownloadResponse As HttpResponseMessage = HttpClient.GetAsync(APIMethodCall).Result

                If DownloadResponse.StatusCode = Net.HttpStatusCode.OK Then
                    ' A successful response replaces the empty schema table, so the returned
                    ' columns are the ones present in the server's JSON.
                    DependenciesDataTable = JsonConvert.DeserializeObject(Of DataTable)(Crypto.AES_Decrypt(Crypto.ToHexBytes(DownloadResponse.Content.ReadAsStringAsync().Result)))
                End If

            End Using
        End Using

        Return DependenciesDataTable

    End Function


    ''' <summary>
    ''' Runs each queued task in order and returns one result row per attempt: one for the task's
    ''' own account, plus one for each dependency that is tried. Active Directory tasks go through
    ''' SynchronizeAccount; all others run their script. Dependencies of a task are only tried when
    ''' that task's own reset returned "Success". Both input tables are disposed before returning.
    ''' </summary>
    Public Shared Function ProcessPendingResetTasksStage2(ResetTasksQueueDataTable As DataTable, DependenciesDataTable As DataTable) As DataTable

        ' Version 6305, when running a password reset forever, was consuming far too much memory.  Changed processing to not use memory as much
        ' apart from on the DTs
        Dim ResetResultsDataTable As New DataTable
        ' Every Rows.Add call below passes twelve values in exactly this column order, so adding
        ' or moving a column means changing each of those calls.
        ResetResultsDataTable.Columns.Add("ResetTaskQueueID").DataType = GetType(Integer)
        ResetResultsDataTable.Columns.Add("ExecutionTime")
        ResetResultsDataTable.Columns.Add("Outcome")
        ResetResultsDataTable.Columns.Add("ScriptName")
        ResetResultsDataTable.Columns.Add("ScriptResults")
        ResetResultsDataTable.Columns.Add("HostID")
        ResetResultsDataTable.Columns.Add("HostName")
        ResetResultsDataTable.Columns.Add("TaskID")
        ResetResultsDataTable.Columns.Add("Dependency")
        ResetResultsDataTable.Columns.Add("DependencyType")
        ResetResultsDataTable.Columns.Add("DependencyName")
        ResetResultsDataTable.Columns.Add("DependencyCount")

        ' sResults holds either the literal "Success" or an error text, and only an exact
        ' "Success" counts as a successful reset.
        For Each ResetRow As DataRow In ResetTasksQueueDataTable.Rows
            ' Variables used for querying the results of any Password Resets that are executed below
            Dim sResults As String = ""
            Dim bLoopDependencies As Boolean = True

            'Active Directory Reset Account
            If ResetRow("ADAccount") = "True" Then

                Dim ADResetTimer As Integer = 0
                ADResetTimer = System.Environment.TickCount

                'If we need to reset the primary account first
                If bLoopDependencies = True Then
                    ' SynchronizeAccount returns "Success" or the message of the exception it
                    ' caught. The LDAP column is passed as an object and converted to the Boolean
                    ' parameter.
                    sResults = SynchronizeAccount(ResetRow("UserName").ToString(), ResetRow("Password").ToString(), ResetRow("FQDN").ToString(), ResetRow("ADDomainLDAP").ToString(), ResetRow("PrivilegedAccountUserName").ToString(), ResetRow("PrivilegedAccountPassword").ToString(), ResetRow("LDAP"))
                    ' For example, a TickCount difference of 4500 ms becomes 4.5 and is stored as
                    ' "4.5 seconds".
                    Dim ElapsedTime As Double = (System.Environment.TickCount - ADResetTimer) / 1000.0

                    If sResults = "Success" Then
                        bLoopDependencies = True
                        ' Active Directory results have no host, so HostID is "0", HostName is
                        ' empty and TaskID is "0". Dependency is False, and DependencyCount
                        ' carries the task's Dependencies value.
                        ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ElapsedTime.ToString() + " seconds", "Success", ResetRow("ScriptName").ToString(), "", "0", "", "0", False, "", "", ResetRow("Dependencies").ToString())
                    Else
                        bLoopDependencies = False
                        ' DirectoryEntry.Invoke wraps errors from SetPassword in a
                        ' TargetInvocationException, whose message contains this phrase, so the
                        ' generic text is swapped for guidance about the privileged account's
                        ' rights.
                        If sResults.Contains("target of an invocation") Then
                            sResults = "It appears the Privileged Account Credential being used for this reset does not have sufficient privileges to change the password. Please refer to the KB Article section Password Resets -> Known Errors in the Help Menu -> User Manual for more information."
                            ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ElapsedTime.ToString() + " seconds", "Failure", ResetRow("ScriptName").ToString(), sResults, "0", "", "0", False, "", "", ResetRow("Dependencies").ToString())
                        
                        ' A search that found no account leaves FindOne's Nothing, and calling
                        ' GetDirectoryEntry on it throws a NullReferenceException.
                        ElseIf sResults.Contains("Object reference not set to an instance of an object") Then
                            sResults = "It appears the Active Directory account called " + ResetRow("UserName").ToString() + " for domain " + ResetRow("FQDN").ToString() + "  may not exist in Active Directory anymore."
                            ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ElapsedTime.ToString() + " seconds", "Failure", ResetRow("ScriptName").ToString(), sResults, "0", "", "0", False, "", "", ResetRow("Dependencies").ToString())
                        Else
                            ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ElapsedTime.ToString() + " seconds", "Failure", ResetRow("ScriptName").ToString(), sResults, "0", "", "0", False, "", "", ResetRow("Dependencies").ToString())
                        End If

                    End If

                    ' The pause runs only on this Active Directory branch, only when the task has
                    ' dependencies and a non-zero delay, and whether or not the reset succeeded.
                    ' The value is in seconds, so a delay of 30 sleeps 30,000 ms before the
                    ' dependencies are processed.
                    If ResetRow("Dependencies") <> "0" AndAlso ResetRow("DelayPasswordResetTasks").ToString() <> "0" Then
                        System.Threading.Thread.Sleep(ResetRow("DelayPasswordResetTasks") * 1000)
                    End If
                End If

                ' Resetting all non Active Directory accounts
            Else

                Dim ResetTimer As Integer = 0
                ResetTimer = System.Environment.TickCount

                ' The task's own script is filled with the task's host and connection values.
                ' DependencyName is passed as an empty string because this is the primary account
                ' and not a dependency.
                sResults = RunPowerShellScript(UpdateScriptVariables(ResetRow("Script").ToString(), ResetRow("HostID").ToString(), ResetRow("PasswordID").ToString(), ResetRow("Title").ToString(), ResetRow("UserName").ToString(), ResetRow("URL").ToString(), ResetRow("Password").ToString(), ResetRow("OldPassword").ToString(), ResetRow("GenericField1").ToString(), ResetRow("GenericField2").ToString(), ResetRow("GenericField3").ToString(), ResetRow("GenericField4").ToString(), ResetRow("GenericField5").ToString(), ResetRow("GenericField6").ToString(), ResetRow("GenericField7").ToString(), ResetRow("GenericField8").ToString(), ResetRow("GenericField9").ToString(), ResetRow("GenericField10").ToString(), ResetRow("FQDN").ToString(), ResetRow("PrivilegedAccountUserName").ToString(), ResetRow("PrivilegedAccountPassword").ToString(), ResetRow("ADAccount"), ResetRow("KeyType").ToString(), ResetRow("PassPhrase").ToString(), ResetRow("PrivateKey").ToString(), ResetRow("HostName").ToString(), ResetRow("SQLInstanceName").ToString(), ResetRow("DatabasePortNumber").ToString(), ResetRow("RemoteConnectionPortNumber").ToString(), "", ResetRow("OperatingSystem").ToString(), ResetRow("EnablePassword").ToString()))
                Dim ScriptElapsedTime As Double = (System.Environment.TickCount - ResetTimer) / 1000.0

                If sResults = "Success" Then

                    bLoopDependencies = True
                
                    ' Host-based results record the task's HostID and HostName, with TaskID "0"
                    ' and Dependency False to mark them as primary rows.
                    ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ScriptElapsedTime.ToString() + " seconds", "Success", ResetRow("ScriptName").ToString(), "", ResetRow("HostID").ToString(), ResetRow("HostName").ToString(), "0", False, "", "", ResetRow("Dependencies").ToString())
                Else
                    bLoopDependencies = False

                    ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ScriptElapsedTime.ToString() + " seconds", "Failure", ResetRow("ScriptName").ToString(), sResults, ResetRow("HostID").ToString(), ResetRow("HostName").ToString(), "0", False, "", "", ResetRow("Dependencies").ToString())
                End If
            End If

            ' If this passwordstate record has dependencies associated to it, we need to loop through and reset the accounts listed in the Dependencies table
            If ResetRow("Dependencies").ToString() <> "0" Then

                ' Reset this account now for each Host/Dependency
                If bLoopDependencies = True Then

                    ' The whole dependency table is scanned for each task, and rows are picked by
                    ' PasswordID, so one table serves every task in the cycle.
                    For Each DependencyRow As DataRow In DependenciesDataTable.Rows

                        ' Only apply the reset task for the selected Password record
                        If DependencyRow("PasswordID") = ResetRow("PasswordID") Then

                            Dim DependencyResetTimer As Integer = 0
                            DependencyResetTimer = System.Environment.TickCount

                            ' Need to merge the username depending on whether it is a Host based account or AD account
                            Dim sResetUserName As String = ResetRow("UserName").ToString()

                            ' Scheduled Task dependencies need a qualified account name. AD
                            ' accounts use the NetBIOS domain; host accounts use the first label
                            ' of the dependency's host name.
                            If DependencyRow("DependencyType").ToString() = "Scheduled Task" Then
                                If ResetRow("ADAccount") = "True" Then
                                    sResetUserName = ResetRow("ADDomainNetBIOS").ToString() + "\" + ResetRow("UserName").ToString()
                                Else
                                    ' For example, HostName "srv01.corp.local" and UserName
                                    ' "svc_app" give "srv01\svc_app". A host name with no dot is
                                    ' used whole.
                                    sResetUserName = DependencyRow("HostName").ToString().Split(New Char() {"."c})(0) + "\" + ResetRow("UserName").ToString()
                                End If
                            End If
                            
                            ' This call mixes two sources. Script, HostID, PasswordID, host, SQL
                            ' instance, ports, DependencyName and operating system come from the
                            ' dependency row, while the account, password, generic fields and
                            ' privileged credentials come from the task.
                            sResults = RunPowerShellScript(UpdateScriptVariables(DependencyRow("Script").ToString(), DependencyRow("HostID").ToString(), DependencyRow("PasswordID").ToString(), ResetRow("Title").ToString(), sResetUserName, ResetRow("URL").ToString(), ResetRow("Password").ToString(), ResetRow("OldPassword").ToString(), ResetRow("GenericField1").ToString(), ResetRow("GenericField2").ToString(), ResetRow("GenericField3").ToString(), ResetRow("GenericField4").ToString(), ResetRow("GenericField5").ToString(), ResetRow("GenericField6").ToString(), ResetRow("GenericField7").ToString(), ResetRow("GenericField8").ToString(), ResetRow("GenericField9").ToString(), ResetRow("GenericField10").ToString(), ResetRow("FQDN").ToString(), ResetRow("PrivilegedAccountUserName").ToString(), ResetRow("PrivilegedAccountPassword").ToString(), ResetRow("ADAccount"), ResetRow("KeyType").ToString(), ResetRow("PassPhrase").ToString(), ResetRow("PrivateKey").ToString(), DependencyRow("HostName").ToString(), DependencyRow("SQLInstanceName").ToString(), DependencyRow("DatabasePortNumber").ToString(), DependencyRow("RemoteConnectionPortNumber").ToString(), DependencyRow("DependencyName"), DependencyRow("OperatingSystem").ToString(), ResetRow("EnablePassword").ToString()))
                            Dim ScriptElapsedTime As Double = (System.Environment.TickCount - DependencyResetTimer) / 1000.0

                            If sResults = "Success" Then

                                ' Dependency results carry the dependency's TaskID, Dependency
                                ' True and DependencyCount "0", which is how they are told apart
                                ' from the primary result row of the same ResetTaskQueueID.
                                bLoopDependencies = True

                                ' Create a record in the DB for this specific dependency Password that was resetr
                                ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ScriptElapsedTime.ToString() + " seconds", "Success", DependencyRow("ScriptName").ToString(), "", DependencyRow("HostID").ToString(), DependencyRow("HostName").ToString(), DependencyRow("TaskID").ToString(), True, DependencyRow("DependencyType").ToString(), DependencyRow("DependencyName").ToString(), "0")
                            Else
                                bLoopDependencies = False

                                ' Create a record in the DB for this specific dependency Password that was resetr
                                ResetResultsDataTable.Rows.Add(ResetRow("ResetTaskQueueID").ToString(), ScriptElapsedTime.ToString() + " seconds", "Failure", DependencyRow("ScriptName").ToString(), sResults, DependencyRow("HostID").ToString(), DependencyRow("HostName").ToString(), DependencyRow("TaskID").ToString(), True, DependencyRow("DependencyType").ToString(), DependencyRow("DependencyName").ToString(), "0")
                            End If
                        End If
                    Next

                End If
            End If

        Next

        ' The input tables are disposed here, so the caller must not read data from them after
        ' this method returns.
        ResetTasksQueueDataTable.Dispose()
        DependenciesDataTable.Dispose()

        Return ResetResultsDataTable

    End Function

    ''' <summary>
    ''' Sets a new password on one Active Directory account by binding with the privileged
    ''' credentials, searching for the user, and invoking SetPassword on the entry found. It returns
    ''' "Success" or the message of any exception raised along the way;
    ''' ProcessPendingResetTasksStage2 matches substrings of that message to choose its wording.
    ''' </summary>
    Public Shared Function SynchronizeAccount(UserName As String, NewPassword As String, FQDN As String, ADDomainLDAP As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, LDAP As Boolean) As String

        Dim ADResults As String = "Success" ' Set this in case an AD Script is returned.....meaning they are not using the function below
        ' Secure is the default authentication type, used when the LDAP flag is True.
        Dim EncryptionType As DirectoryServices.AuthenticationTypes = DirectoryServices.AuthenticationTypes.Secure

        Try

            'Setup up the connection
            If Not LDAP Then
                EncryptionType = DirectoryServices.AuthenticationTypes.Encryption
                FQDN = FQDN + ":636"
            End If


            Using ADConnection As New DirectoryServices.DirectoryEntry("LDAP://" + FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword, EncryptionType)
                Dim ADSearcher As DirectoryServices.DirectorySearcher = New DirectoryServices.DirectorySearcher(ADConnection)

                ' Escapes the characters that have meaning in an LDAP search filter. The backslash
                ' is replaced first so the backslashes added by later replacements are not escaped
                ' again; for example "a*(b)" becomes "a\2a\28b\29".
                Dim FilterUserName As String = UserName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")

                ' Does username contain an "@" symbol - if so, we filter on userPrincipalName, if not we filter on SAMAccountName
                If UserName.Contains("@") Then
                    ADSearcher.Filter = "(userPrincipalName=" + FilterUserName + ")"
                Else
                    ADSearcher.Filter = "(SAMAccountName=" + FilterUserName + ")"
                End If
                ' Only cn is loaded into the search result; the full object is fetched by
                ' GetDirectoryEntry on the next step.
                ADSearcher.PropertiesToLoad.Add("cn")

                'Change the Password for the Account
                Dim ADEntry As DirectoryServices.DirectoryEntry = ADSearcher.FindOne().GetDirectoryEntry()
                ' The entry returned by the search is given the same authentication type as the
                ' bind, so the password change uses the Secure or Encryption choice made above.
                ADEntry.AuthenticationType = EncryptionType
                Dim ADParameters = New Object() {NewPassword}
                ' SetPassword is called through ADSI reflection with the new password as its
                ' single argument; no old password is needed, and failures surface as a
                ' TargetInvocationException caught below.
                ADEntry.Invoke("SetPassword", ADParameters)
                ADEntry.Close()

                ADEntry = Nothing
                ADSearcher.Dispose()
                ADSearcher = Nothing

            End Using

        Catch ex As Exception
            ' Only the message text is kept, so the caller cannot see the exception type or any
            ' inner exception detail.
            ADResults = ex.Message
        End Try

        Return ADResults

    End Function


    ''' <summary>
    ''' Builds the runnable script by replacing bracketed tokens in the script text with the values
    ''' passed in, each wrapped by EscapeSingleQuotes except the agent-folder path and the fixed
    ''' licence token. Tokens are case-sensitive and every occurrence is replaced. Callers pass the
    ''' numeric IDs as text, which VB converts to the Integer parameters.
    ''' </summary>
    Public Shared Function UpdateScriptVariables(Script As String, HostID As Integer, PasswordID As Integer, Title As String, UserName As String, URL As String, Password As String, OldPassword As String, GenericField1 As String, GenericField2 As String, GenericField3 As String, GenericField4 As String, GenericField5 As String, GenericField6 As String, GenericField7 As String, GenericField8 As String, GenericField9 As String, GenericField10 As String, FQDN As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String, ADAccount As Boolean, KeyType As String, PrivilegedAccountPassPhrase As String, PrivilegedAccountPrivateKey As String, HostName As String, SQLInstanceName As String, DatabasePortNumber As String, RemoteConnectionPortNumber As String, DependencyName As String, OperatingSystem As String, EnablePassword As String) As String
        
        ' The agent folder is substituted for the bin-folder token without EscapeSingleQuotes,
        ' unlike the other caller-supplied values.
        Dim PasswordstateBinFolderPath As String = GlobalSettings.AgentFolder

        '!!! If you need to add any extra variables here, don't forget to update the function in Hosts.vb - RunDiscoveryScanResults()

        Return Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Script, "[HostName]", EscapeSingleQuotes(HostName)), "[SQLInstanceName]", EscapeSingleQuotes(SQLInstanceName)), "[ServiceName]", EscapeSingleQuotes(SQLInstanceName)), "[DatabasePort]", EscapeSingleQuotes(DatabasePortNumber)), "[RemoteConnectionPort]", EscapeSingleQuotes(RemoteConnectionPortNumber)), "[DependencyName]", EscapeSingleQuotes(DependencyName)), "[PasswordstateBinFolderPath]", PasswordstateBinFolderPath), "[OperatingSystem]", EscapeSingleQuotes(OperatingSystem)), "[PrivilegedAccountUserName]", EscapeSingleQuotes(PrivilegedAccountUserName)), "[PrivilegedAccountPassword]", EscapeSingleQuotes(PrivilegedAccountPassword)), "[EnablePassword]", EscapeSingleQuotes(EnablePassword)), "[KeyType]", EscapeSingleQuotes(KeyType)), "[PrivilegedAccountPassPhrase]", EscapeSingleQuotes(PrivilegedAccountPassPhrase)), "[PrivilegedAccountPrivateKey]", EscapeSingleQuotes(PrivilegedAccountPrivateKey)), "[Title]", EscapeSingleQuotes(Title)), "[UserName]", EscapeSingleQuotes(UserName)), "[NewPassword]", EscapeSingleQuotes(Password)), "[OldPassword]", EscapeSingleQuotes(OldPassword)), "[URL]", EscapeSingleQuotes(URL)), "[FQDN]", EscapeSingleQuotes(FQDN)), "[GenericField1]", EscapeSingleQuotes(GenericField1)), "[GenericField2]", EscapeSingleQuotes(GenericField2)), "[GenericField3]", EscapeSingleQuotes(GenericField3)), "[GenericField4]", EscapeSingleQuotes(GenericField4)), "[GenericField5]", EscapeSingleQuotes(GenericField5)), "[GenericField6]", EscapeSingleQuotes(GenericField6)), "[GenericField7]", EscapeSingleQuotes(GenericField7)), "[GenericField8]", EscapeSingleQuotes(GenericField8)), "[GenericField9]", EscapeSingleQuotes(GenericField9)), "[GenericField10]", EscapeSingleQuotes(GenericField10)), "[ChilkatLicenseKey]", "CHILKAT_LICENSE_KEY_PLACEHOLDER"), "[OpenTimeout]", EscapeSingleQuotes(GlobalSettings.OpenTimeout)), "[OperationTimeout]", EscapeSingleQuotes(GlobalSettings.OperationTimeout)), "[ODPNETFolder]", EscapeSingleQuotes(GlobalSettings.ODPNETFolder))

    End Function

End Class
