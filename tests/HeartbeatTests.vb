Public Class HeartbeatTests
    Inherits AgentTest

    ''' <summary>
    ''' These defaults lie under every account row that WriteList writes, so each row states only
    ''' the columns it changes. Rows that don't name their own take ScriptID 2 (the Linux script)
    ''' and HostID 4.
    ''' </summary>
    Private Const AccountColumns As String = "{'PasswordID':1,'PasswordListID':3,'Title':'','UserName':'','Password':'','CombinedTreePath':'\\Servers','AccountType':'Linux','ScriptID':2,'HostID':4,'HostName':'','URL':'','PrivilegedAccountUserName':'','PrivilegedAccountPassword':'','EnablePassword':'','KeyType':'','PassPhrase':'','PrivateKey':'','SQLInstanceName':'','DatabasePortNumber':'','RemoteConnectionPortNumber':'','GenericField1':'','GenericField2':'','GenericField3':'','GenericField4':'','GenericField5':'','GenericField6':'','GenericField7':'','GenericField8':'','GenericField9':'','GenericField10':'','ADDomainNetBIOS':'','FQDN':'','LDAP':'True'}"

    <Fact>
    Public Sub AccountHeartbeatsRunEachRowsValidationScriptAndPostTheResults()
        Dim Seen = Path.Combine(DataFolder, "seen.txt")
        ' The script writes what the job substituted for [UserName] and [FQDN] into seen.txt.
        ' 'Right''Pass' is PowerShell's form of Right'Pass, so Success needs the quote in the
        ' password to be doubled when it is substituted.
        AddScript("ValidationScripts", 1, "AD", "Set-Content -Path '" & Seen & "' -Value ('[UserName]' + ' ' + '[FQDN]'); if ('[CurrentPassword]' -ceq 'Right''Pass') { 'Success' } else { 'The username or password is incorrect' }")
        ' The script throws for every host but db1. Row 12 therefore has the right password on
        ' db2, yet is expected to post the thrown message with UnknownError True.
        AddScript("ValidationScripts", 2, "Linux", "if ('[HostName]' -ne 'db1') { throw 'Cannot reach [HostName]' }; if ('[UserName]' -eq 'root' -and '[CurrentPassword]' -ceq 'Right') { 'Success' } else { 'The username or password is incorrect' }")
        ' Row 13 names ScriptID 99, which has no validation script. It is expected to post no row
        ' and to send a "Validation Script not found" error report.
        WriteList("accounts", AccountColumns,
                  "{'PasswordID':10,'AccountType':'Active Directory','ScriptID':1,'UserName':'svc','Password':'Right\'Pass','ADDomainNetBIOS':'CORP','FQDN':'dc.corp.local','LDAP':'False'}",
                  "{'PasswordID':11,'UserName':'root','Password':'Wrong','HostName':'db1'}",
                  "{'PasswordID':12,'UserName':'root','Password':'Right','HostName':'db2'}",
                  "{'PasswordID':13,'ScriptID':99}")

        Heartbeats.QueryAccountHeartbeats()

        Dim Rows = Posted("accounts")
        Assert.Equal({"10|True||||False", "11|False|The username or password is incorrect|4|db1|False", "12|False|Cannot reach db2|4|db2|True"},
                     Rows.Select(Function(r) String.Join("|", {"PasswordID", "HeartbeatStatus", "ScriptResults", "HostID", "HostName", "UnknownError"}.Select(Function(c) r(c).ToString()))))
        ' Row 10 has LDAP 'False'. The expected result is a user name prefixed with the NetBIOS
        ' domain, and the FQDN followed by port 636.
        Assert.Equal("CORP\svc dc.corp.local:636", File.ReadAllText(Seen).Trim())
        Assert.Contains("Validation Script not found", ReportedErrors())
    End Sub

    <Fact>
    Public Sub HostHeartbeatsPostSuccessForAnOpenPortAndFailureForAnUnknownHost()
        ' Port 0 gives a free loopback port that accepts connections. It is stopped only after the
        ' job has run, so the job finds it open.
        Dim OpenPort As New TcpListener(IPAddress.Loopback, 0)
        OpenPort.Start()
        WriteList("hosts", "{'HostID':0,'HostName':'','RemoteConnectionPortNumber':''}",
                  "{'HostID':5,'HostName':'localhost','RemoteConnectionPortNumber':'" & CType(OpenPort.LocalEndpoint, IPEndPoint).Port & "'}",
                  "{'HostID':6,'HostName':'nohost.invalid','RemoteConnectionPortNumber':'22'}")

        Heartbeats.QueryHostHeartbeats()
        OpenPort.Stop()

        Assert.Equal("[{""HostID"":5,""Results"":""Success""},{""HostID"":6,""Results"":""Failure""}]", Posted("hosts").ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    <Fact>
    Public Sub AFailedFetchIsReportedAndNothingIsPosted()
        ' No hosts.json in the data folder: the stand-in answers 404
        Heartbeats.QueryHostHeartbeats()

        Assert.Null(Posted("hosts"))
        Assert.Contains("API Call error for QueryHostHeartbeats = NotFound", ReportedErrors())
        Assert.False(GlobalSettings.HostHeartbeatInProgress)
    End Sub

End Class
