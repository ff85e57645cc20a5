' Runs scheduled heartbeat checks for a remote agent: it downloads work lists from an API, checks
' each account or host locally, and posts the results back. For accounts, QueryAccountHeartbeats
' turns the response into a DataTable and looks up each row's validation script with
' ReturnValidationScript. It then fills the script's placeholders from the row, runs it through
' RunPowerShellScript and sorts the returned text into a results table. For hosts,
' QueryHostHeartbeats asks HostOnline about each row, which tries Ping first and falls back to a
' TCP connect through HostPortOpen. Both query methods set a shared in-progress flag at the start,
' clear it on every exit path, and send results only after APIAlive returns true; payloads in both
' directions pass through hex conversion and AES_Encrypt or AES_Decrypt around the JSON.
Imports Newtonsoft.Json
Imports System.IO
Imports System.IO.Path
Imports System.Data
Imports System.Data.SQLite
Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Management.Automation
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Public Class Heartbeats

    ' Query for what Accounts need a scheduled Account Heartbeat
    Public Shared Sub QueryAccountHeartbeats()
        ' Holds the raw text returned by the most recent script run and is overwritten for every
        ' row.
        Dim ValidationResult As String = ""
        ' Only set in the Active Directory branch; other account types put the row's UserName into
        ' the script directly.
        Dim UserName As String = ""

        Dim TotalAccountsToProcess As Integer = 0

        ' Create DataTable to return to API - unfortunately this cannot be type specific, otherwise the JSON Deserialization on the other side fails, hence all string values
        Dim ResultsDataTable As New DataTable
        ' Rows.Add fills these columns by position, so every Rows.Add call below must pass its ten
        ' values in exactly this order; the string values given for the two Int32 columns are
        ' converted by the DataTable on insert.
        ResultsDataTable.Columns.Add("PasswordID").DataType = GetType(System.Int32)
        ResultsDataTable.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
        ResultsDataTable.Columns.Add("UserName")
        ResultsDataTable.Columns.Add("CombinedTreePath")
        ResultsDataTable.Columns.Add("HeartbeatStatus")
        ResultsDataTable.Columns.Add("ScriptResults")
        ResultsDataTable.Columns.Add("HostID")
        ResultsDataTable.Columns.Add("HostName")
        ResultsDataTable.Columns.Add("AccountType")
        ResultsDataTable.Columns.Add("UnknownError")

        ' Query all Validation Scripts
        ' Scripts are loaded once before the loop, and each account row looks its script up in
        ' this table.
        Dim AllValidationScripts As DataTable = QueryValidationScripts()

        ' Environment.TickCount counts milliseconds and is captured before the GET, so the
        ' reported elapsed time covers the download, the script runs and the one-second pause.
        Dim ElapsedTicks As Integer = 0
        ElapsedTicks = Environment.TickCount

        ' Declared outside the Try so the Finally block can dispose them whichever path ran.
        Dim client As HttpClient = Nothing
        Dim response As HttpResponseMessage = Nothing

        Try
            ' Mark the flag so we don't start another Scheduled Heartbeat
            AccountHeartbeatInProgress = True

            ' Substituted into each script's bin-folder placeholder without quote escaping, unlike
            ' the row values.
            Dim PasswordstateBinFolderPath As String = AgentFolder

            AddLogging("Heartbeat", "Starting querying for scheduled Account Heartbeats.")

            ' The same URL is used for the GET that fetches work and for the POST of results; the
            ' checksum header goes into the client defaults, so both requests carry it.
            Dim Url = PasswordstateURL & "/remoteagentheartbeat/accounts/" & SiteID
            client = New HttpClient()
            client.DefaultRequestHeaders.Add("APIChecksum", APIChecksum)

            ' .Result blocks the calling thread until the response arrives; a transport failure
            ' surfaces as an exception handled by the Catch below.
            response = client.GetAsync(Url).Result

            If response.StatusCode = HttpStatusCode.OK Then
                Dim responseBody = response.Content.ReadAsStringAsync().Result
                ' The body is a hex string that is turned into bytes, decrypted to JSON text and
                ' deserialized into a DataTable whose columns are read by name below, so a missing
                ' column raises an exception that ends the whole run in the Catch.
                Dim HeartbeatsToProcess As DataTable = JsonConvert.DeserializeObject(Of DataTable)(AES_Decrypt(ToHexBytes(responseBody)))
                TotalAccountsToProcess = HeartbeatsToProcess.Rows.Count

                If HeartbeatsToProcess.Rows.Count > 0 Then
                    AddLogging("Heartbeat", "Started processing Account Heartbeats for " & TotalAccountsToProcess.ToString & " different accounts.")

                    For Each row As DataRow In HeartbeatsToProcess.Rows
                        ' A row whose ScriptID matches no loaded script gets an empty string back,
                        ' which the next check treats as an error; that row adds nothing to the
                        ' results table and the loop moves on.
                        Dim ValidationScript = ReturnValidationScript(AllValidationScripts, row.Item("ScriptID"))

                        If ValidationScript = "" Then
                            AddLogging("Heartbeat", "API Call error for QueryAccountHeartbeats - Validation Script not found. Please Refresh all Remote Tables for the Site Location with SiteID = '" & SiteID & "'.")
                            ReportErrorBackToAPI("API Call error for QueryAccountHeartbeats - Validation Script not found. Please Refresh all Remote Tables for the Site Location with SiteID = '" & SiteID & "'.")
                        ElseIf row.Item("AccountType").ToString = "Active Directory" Then
                            ' Active Directory accounts fill only this subset of placeholders;
                            ' [FQDN] is filled separately once the port suffix is decided.
                            Dim KeyTypeScript As String = Replace(ValidationScript, "[PasswordstateBinFolderPath]", PasswordstateBinFolderPath)

                            ' A name containing "@" is passed through as written; otherwise it is
                            ' qualified with the NetBIOS domain, so UserName "svc01" with
                            ' ADDomainNetBIOS "CORP" becomes "CORP\svc01".
                            If row.Item("UserName").ToString.Contains("@") Then
                                UserName = row.Item("UserName").ToString
                            Else
                                UserName = row.Item("ADDomainNetBIOS").ToString & "\" & row.Item("UserName").ToString
                            End If

                            ' Each Replace wraps the previous one, so the innermost token is
                            ' applied first; the values go through EscapeSingleQuotes before
                            ' insertion.
                            Dim FinalScript As String = Replace(Replace(Replace(Replace(Replace(KeyTypeScript, "[UserName]", EscapeSingleQuotes(UserName)), "[CurrentPassword]", EscapeSingleQuotes(row.Item("Password"))), "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY"), "[OpenTimeout]", EscapeSingleQuotes(GlobalSettings.OpenTimeout)), "[OperationTimeout]", EscapeSingleQuotes(GlobalSettings.OperationTimeout))

                            Dim ADFQDN As String = row.Item("FQDN").ToString
                            ' A row whose LDAP field is the string "False" gets port 636 appended,
                            ' so "dc1.corp.local" becomes "dc1.corp.local:636"; any other value,
                            ' including an empty one, leaves the name unchanged.
                            If row.Item("LDAP").ToString = "False" Then ADFQDN = ADFQDN & ":636"

                            ValidationResult = RunPowerShellScript(Replace(FinalScript, "[FQDN]", EscapeSingleQuotes(ADFQDN)))

                            ' Exactly "success" in any letter case marks the heartbeat as passed.
                            ' An incorrect-credentials message is a known failure with
                            ' UnknownError "False". Any other text is a failure with UnknownError
                            ' "True", which separates it from a wrong password.
                            If ValidationResult.ToLower = "success" Then
                                ' For Active Directory rows, the script output on success and the
                                ' HostID and HostName columns are left empty.
                                ResultsDataTable.Rows.Add(row.Item("PasswordID").ToString, row.Item("PasswordListID").ToString, row.Item("UserName").ToString, row.Item("CombinedTreePath").ToString, "True", "", "", "", row.Item("AccountType").ToString, "False")
                            ElseIf ValidationResult.ToLower.Contains("username or password is incorrect") Then
                                ResultsDataTable.Rows.Add(row.Item("PasswordID").ToString, row.Item("PasswordListID").ToString, row.Item("UserName").ToString, row.Item("CombinedTreePath").ToString, "False", ValidationResult, "", "", row.Item("AccountType").ToString, "False")
                            Else
                                ResultsDataTable.Rows.Add(row.Item("PasswordID").ToString, row.Item("PasswordListID").ToString, row.Item("UserName").ToString, row.Item("CombinedTreePath").ToString, "False", ValidationResult, "", "", row.Item("AccountType").ToString, "True")
                            End If
                        Else
                            ' Uses the same nested-Replace pattern with the full placeholder set;
                            ' [ServiceName] is filled from SQLInstanceName, and [KeyType] is
                            ' inserted without escaping.
                            Dim FinalScript As String = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(ValidationScript, "[PasswordstateBinFolderPath]", PasswordstateBinFolderPath), "[UserName]", EscapeSingleQuotes(row.Item("UserName").ToString)), "[CurrentPassword]", EscapeSingleQuotes(row.Item("Password"))), "[PrivilegedAccountUserName]", EscapeSingleQuotes(row.Item("PrivilegedAccountUserName"))), "[PrivilegedAccountPassword]", EscapeSingleQuotes(row.Item("PrivilegedAccountPassword"))), "[EnablePassword]", EscapeSingleQuotes(row.Item("EnablePassword"))), "[KeyType]", row.Item("KeyType")), "[PrivilegedAccountPassPhrase]", EscapeSingleQuotes(row.Item("PassPhrase"))), "[PrivilegedAccountPrivateKey]", EscapeSingleQuotes(row.Item("PrivateKey"))), "[HostName]", EscapeSingleQuotes(row.Item("HostName").ToString)), "[SQLInstanceName]", EscapeSingleQuotes(row.Item("SQLInstanceName").ToString)), "[ServiceName]", EscapeSingleQuotes(row.Item("SQLInstanceName").ToString)), "[DatabasePort]", EscapeSingleQuotes(row.Item("DatabasePortNumber").ToString)), "[RemoteConnectionPort]", EscapeSingleQuotes(row.Item("RemoteConnectionPortNumber").ToString)), "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY"), "[OpenTimeout]", EscapeSingleQuotes(GlobalSettings.OpenTimeout)), "[OperationTimeout]", EscapeSingleQuotes(GlobalSettings.OperationTimeout)), "[ODPNETFolder]", EscapeSingleQuotes(GlobalSettings.ODPNETFolder)), "[Title]", EscapeSingleQuotes(row.Item("Title").ToString)), "[URL]", EscapeSingleQuotes(row.Item("URL").ToString)), "[GenericField1]", EscapeSingleQuotes(row.Item("GenericField1").ToString)), "[GenericField2]", EscapeSingleQuotes(row.Item("GenericField2").ToString)), "[GenericField3]", EscapeSingleQuotes(row.Item("GenericField3").ToString)), "[GenericField4]", EscapeSingleQuotes(row.Item("GenericField4").ToString)), "[GenericField5]", EscapeSingleQuotes(row.Item("GenericField5").ToString)), "[GenericField6]", EscapeSingleQuotes(row.Item("GenericField6").ToString)), "[GenericField7]", EscapeSingleQuotes(row.Item("GenericField7").ToString)), "[GenericField8]", EscapeSingleQuotes(row.Item("GenericField8").ToString)), "[GenericField9]", EscapeSingleQuotes(row.Item("GenericField9").ToString)), "[GenericField10]", EscapeSingleQuotes(row.Item("GenericField10").ToString))

                            ValidationResult = RunPowerShellScript(FinalScript)

                            If ValidationResult.ToLower = "success" Then
                                ' Unlike the Active Directory branch, these rows keep the script
                                ' output even on success and carry HostID and HostName.
                                ResultsDataTable.Rows.Add(row.Item("PasswordID").ToString, row.Item("PasswordListID").ToString, row.Item("UserName").ToString, row.Item("CombinedTreePath").ToString, "True", ValidationResult, row.Item("HostID").ToString, row.Item("HostName").ToString, row.Item("AccountType").ToString, "False")
                            ElseIf ValidationResult.ToLower.Contains("username or password is incorrect") Then
                                ResultsDataTable.Rows.Add(row.Item("PasswordID").ToString, row.Item("PasswordListID").ToString, row.Item("UserName").ToString, row.Item("CombinedTreePath").ToString, "False", ValidationResult, row.Item("HostID").ToString, row.Item("HostName").ToString, row.Item("AccountType").ToString, "False")
                            Else
                                ResultsDataTable.Rows.Add(row.Item("PasswordID").ToString, row.Item("PasswordListID").ToString, row.Item("UserName").ToString, row.Item("CombinedTreePath").ToString, "False", ValidationResult, row.Item("HostID").ToString, row.Item("HostName").ToString, row.Item("AccountType").ToString, "True")
                            End If
                        End If
                    Next

                    AddLogging("Heartbeat", "Finished processing Account Heartbeats for " & TotalAccountsToProcess.ToString & " different accounts. Results will now be sent back to the API.")
                End If

                ' Pause here to make sure each scheduled heartbeat job is kicked off at different times
                Thread.Sleep(1000)

                Dim ElapsedTime As String = ""
                ' The tick difference divided by 1000 is a Double, so fractions are kept;
                ' 3,725,400 ms gives 3725.4 s, which is formatted below as "01:02:05".
                Dim ElapsedTimeSpan = TimeSpan.FromSeconds(((Environment.TickCount - ElapsedTicks) / 1000))
                ' Each part is zero-padded to two digits; TimeSpan.Hours does not include whole
                ' days.
                ElapsedTime = ElapsedTimeSpan.Hours.ToString.PadLeft(2, "0") & ":" & ElapsedTimeSpan.Minutes.ToString.PadLeft(2, "0") & ":" & ElapsedTimeSpan.Seconds.ToString.PadLeft(2, "0")

                ' Make sure we can contact the API site before sending results back
                If PasswordstateAgent.APIAlive() Then
                    AddLogging("Heartbeat", "API Alive and about to send back results.")

                    ' The results table is serialized to JSON, encrypted and hex-encoded,
                    ' mirroring how the downloaded list was decoded.
                    Dim SerialisedResults As String = ToHexString(AES_Encrypt(JsonConvert.SerializeObject(ResultsDataTable)))

                    ' The wrapper carries the encrypted payload and the elapsed time string, and
                    ' is itself sent as plain JSON.
                    Dim myAgentPostResults As AgentPostResults = New AgentPostResults()
                    myAgentPostResults.EncryptedData = SerialisedResults
                    myAgentPostResults.ElapsedTime = ElapsedTime

                    Dim content = New StringContent(JsonConvert.SerializeObject(myAgentPostResults), Encoding.UTF8, "application/json")

                    ' A non-OK reply is logged and reported, but the cleanup steps after it still
                    ' run.
                    Dim result = client.PostAsync(Url, content).Result()
                    If result.StatusCode <> HttpStatusCode.OK Then
                        AddLogging("Heartbeat", "QueryAccountHeartbeats - Failed Postback = " & result.ReasonPhrase.ToString)
                        ReportErrorBackToAPI("QueryAccountHeartbeats - Failed Postback = " & result.ReasonPhrase.ToString)
                    End If

                    ' Mark the falg so we know it's safe to start another Scheduled Heartbeat
                    AccountHeartbeatInProgress = False

                    result.Dispose()
                End If

                ' These are disposed here on the success path and again in Finally; a second
                ' Dispose on the same object has no further effect.
                response.Dispose()
                client.Dispose()
                HeartbeatsToProcess.Dispose()

                AllValidationScripts.Dispose()

                AddLogging("Heartbeat", "Finished querying for scheduled Account Heartbeats.")
            Else
                ' Mark the falg so we know it's safe to start another Scheduled Heartbeat
                AccountHeartbeatInProgress = False

                ' A non-OK GET response skips all processing and only logs and reports the status
                ' code and reason.
                AddLogging("Heartbeat", "API Call error for QueryAccountHeartbeats = " & response.StatusCode.ToString & ", " & response.ReasonPhrase.ToString)
                ReportErrorBackToAPI("API Call error for QueryAccountHeartbeats = " & response.StatusCode.ToString & ", " & response.ReasonPhrase.ToString)
            End If

            ' Mark the falg so we know it's safe to start another Scheduled Heartbeat
            AccountHeartbeatInProgress = False

        Catch ex As Exception
            ' Mark the falg so we know it's safe to start another Scheduled Heartbeat
            AccountHeartbeatInProgress = False

            ' Any exception, including a decryption or deserialization failure or a missing
            ' column, ends the whole run here, and rows already processed are not posted.
            LogHTTPException("QueryAccountHeartbeats", ex, False)
        Finally
            ' The null-conditional calls cover an exception thrown before the client or response
            ' was assigned.
            response?.Dispose()
            client?.Dispose()
        End Try
    End Sub

    ' Return Validation Script
    Public Shared Function ReturnValidationScript(dataTable As DataTable, ScriptID As String) As String
        ' Scans the rows in order and compares ScriptID with each row's ScriptID as text. The
        ' first match wins, so duplicate IDs resolve to the earliest row, and no match returns an
        ' empty string.
        Dim ValidationScript As String = ""
        For Each Row As DataRow In dataTable.Rows
            If ScriptID = Row.Item("ScriptID").ToString Then
                ValidationScript = Row.Item("Script").ToString
                Return ValidationScript
            End If
        Next
        Return ValidationScript
    End Function

    ' Query for what Host need a scheduled Host Heartbeat
    Public Shared Sub QueryHostHeartbeats()
        Dim TotalHostsToProcess As Integer = 0

        ' Create DataTable to post back to API - unfortunately this cannot be type specific, otherwise the JSON Deserialization on the other side fails, hence all string values
        Dim HostsDataTable As New DataTable
        ' HostID is Int32 and Results holds "Success" or "Failure"; rows are added by position in
        ' this order.
        HostsDataTable.Columns.Add("HostID").DataType = GetType(System.Int32)
        HostsDataTable.Columns.Add("Results")

        Dim ElapsedTicks As Integer = 0
        ElapsedTicks = Environment.TickCount

        Dim client As HttpClient = Nothing
        Dim response As HttpResponseMessage = Nothing

        Try
            ' Mark the flag so we don't start another Scheduled Heartbeat
            HostHeartbeatInProgress = True

            AddLogging("Heartbeat", "Starting querying for scheduled Host Heartbeats.")

            Dim Url = PasswordstateURL & "/remoteagentheartbeat/hosts/" & SiteID
            client = New HttpClient()
            client.DefaultRequestHeaders.Add("APIChecksum", APIChecksum)

            response = client.GetAsync(Url).Result

            If response.StatusCode = HttpStatusCode.OK Then
                Dim responseBody = response.Content.ReadAsStringAsync().Result
                ' Decoded the same way as the account list; each row needs the HostName,
                ' RemoteConnectionPortNumber and HostID columns.
                Dim HeartbeatsToProcess As DataTable = JsonConvert.DeserializeObject(Of DataTable)(AES_Decrypt(ToHexBytes(responseBody)))
                TotalHostsToProcess = HeartbeatsToProcess.Rows.Count

                If HeartbeatsToProcess.Rows.Count > 0 Then
                    AddLogging("Heartbeat", "Started processing Host Heartbeats for " & TotalHostsToProcess.ToString & " different hosts.")

                    For Each row As DataRow In HeartbeatsToProcess.Rows
                        ' Adds one result row per host, with no retries beyond the attempts Ping
                        ' and HostPortOpen make themselves.
                        If HostOnline(row.Item("HostName").ToString, row.Item("RemoteConnectionPortNumber").ToString) Then
                            HostsDataTable.Rows.Add(row.Item("HostID").ToString, "Success")
                        Else
                            HostsDataTable.Rows.Add(row.Item("HostID").ToString, "Failure")
                        End If
                    Next

                    AddLogging("Heartbeat", "Finished processing Hosts Heartbeats for " & TotalHostsToProcess.ToString & " different hosts. Results will now be sent back to the API.")
                End If

                ' Pause here to make sure each scheduled heartbeat job is kicked off at different times
                Thread.Sleep(1000)

                Dim ElapsedTime As String = ""
                ' Uses the same elapsed-time calculation as the account heartbeat.
                Dim ElapsedTimeSpan = TimeSpan.FromSeconds(((Environment.TickCount - ElapsedTicks) / 1000))
                ElapsedTime = ElapsedTimeSpan.Hours.ToString.PadLeft(2, "0") & ":" & ElapsedTimeSpan.Minutes.ToString.PadLeft(2, "0") & ":" & ElapsedTimeSpan.Seconds.ToString.PadLeft(2, "0")

                ' Make sure we can contact the API site before sending results back
                If PasswordstateAgent.APIAlive() Then
                    AddLogging("Heartbeat", "API Alive and about to send back results.")

                    Dim SerialisedResults As String = ToHexString(AES_Encrypt(JsonConvert.SerializeObject(HostsDataTable)))

                    Dim myAgentPostResults As AgentPostResults = New AgentPostResults()
                    myAgentPostResults.EncryptedData = SerialisedResults
                    myAgentPostResults.ElapsedTime = ElapsedTime

                    Dim content = New StringContent(JsonConvert.SerializeObject(myAgentPostResults), Encoding.UTF8, "application/json")

                    ' Posted to the same URL as the GET, using the client that holds the checksum
                    ' header.
                    Dim result = client.PostAsync(Url, content).Result()
                    If result.StatusCode <> HttpStatusCode.OK Then
                        AddLogging("Heartbeat", "QueryHostHeartbeats - Failed Postback = " & result.ReasonPhrase.ToString)
                        ReportErrorBackToAPI("QueryHostHeartbeats - Failed Postback = " & result.ReasonPhrase.ToString)
                    End If

                    ' Mark the flag so we know it's safe to start another Scheduled Heartbeat
                    HostHeartbeatInProgress = False

                    result.Dispose()
                End If

                response.Dispose()
                client.Dispose()
                HeartbeatsToProcess.Dispose()

                AddLogging("Heartbeat", "Finished querying for scheduled Host Heartbeats.")
            Else
                ' Mark the flag so we know it's safe to start another Scheduled Heartbeat
                HostHeartbeatInProgress = False

                AddLogging("Heartbeat", "API Call error for QueryHostHeartbeats = " & response.StatusCode.ToString & ", " & response.ReasonPhrase.ToString)
                ReportErrorBackToAPI("API Call error for QueryHostHeartbeats = " & response.StatusCode.ToString & ", " & response.ReasonPhrase.ToString)
            End If

            ' Mark the flag so we know it's safe to start another Scheduled Heartbeat
            HostHeartbeatInProgress = False

        Catch ex As Exception
            ' Mark the flag so we know it's safe to start another Scheduled Heartbeat
            HostHeartbeatInProgress = False

            LogHTTPException("QueryHostHeartbeats", ex, False)
        Finally
            response?.Dispose()
            client?.Dispose()
        End Try
    End Sub

    ' Perform heartbeat checks of a Host
    Public Shared Function HostOnline(HostName As String, RemoteConnectionPort As String) As Boolean
        ' Ping runs first, and the TCP port check runs only when every ping attempt failed, so a
        ' host that answers either probe counts as online.
        Dim OnlineStatus = Ping(HostName)

        If Not OnlineStatus Then
            If HostPortOpen(HostName, RemoteConnectionPort) Then
                OnlineStatus = True
            Else
                OnlineStatus = False
            End If
        End If

        Return OnlineStatus
    End Function

    ' Ping the Host to be checked
    Public Shared Function Ping(HostName As String) As Boolean
        ' Makes up to HBPingRequests attempts; if that count is zero or less the loop never runs
        ' and the host is reported offline.
        Dim Online As Boolean = False

        Dim i As Integer = 0
        While i < HBPingRequests
            Try
                ' After the first successful reply, later iterations skip the send, so pinging
                ' stops while the loop still counts to the limit; a success is never reset by a
                ' later attempt.
                If Not Online Then
                    Using myPing As New NetworkInformation.Ping
                        ' A VB array declaration gives the upper bound, so this buffer holds
                        ' PingPacketSize + 1 zero bytes.
                        Dim myPingBuffer(PingPacketSize) As Byte

                        ' HBPingTimeout is the per-attempt timeout in milliseconds; the
                        ' PingOptions arguments set the TTL and leave fragmentation allowed.
                        Dim myPingReply = myPing.Send(HostName, HBPingTimeout, myPingBuffer, New PingOptions(600, False))

                        ' Any status other than Success, including TimedOut, counts as offline for
                        ' this attempt.
                        If Not IsNothing(myPingReply) Then
                            Select Case myPingReply.Status
                                Case IPStatus.Success
                                    Online = True
                                Case IPStatus.TimedOut
                                    Online = False
                                Case Else
                                    Online = False
                            End Select
                        Else
                            Online = False
                        End If
                    End Using
                End If

            Catch ex As Exception
                ' An exception from Send, such as a host name that cannot be resolved, counts as a
                ' failed attempt, and the loop goes on to the next one.
                Online = False
            End Try

            i += 1
        End While

        Return Online
    End Function

    ' Check if port is open on server for heartbeat
    Public Shared Function HostPortOpen(HostName As String, RemoteConnectionPort As String) As Boolean
        Dim PortIsOpen As Boolean = False

        Try
            Using tcp As New TcpClient()
                ' RemoteConnectionPort arrives as text and is converted to an Integer for
                ' BeginConnect; a non-numeric value throws, and the Catch reports it as a closed
                ' port.
                Dim ar = tcp.BeginConnect(HostName, RemoteConnectionPort, Nothing, Nothing)
                ' Waits at most HBOpenPortTimeout milliseconds; on timeout the pending connect is
                ' left unfinished and the Using block disposes the client.
                If Not ar.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(HBOpenPortTimeout)) Then
                    PortIsOpen = False
                Else
                    ' EndConnect rethrows a refused or failed connection, which the Catch turns
                    ' into False, so True means the TCP connection actually completed.
                    tcp.EndConnect(ar)
                    PortIsOpen = True
                End If
            End Using
        Catch ex As Exception
            PortIsOpen = False
        End Try

        Return PortIsOpen
    End Function

End Class
