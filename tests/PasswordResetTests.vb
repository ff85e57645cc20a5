Public Class PasswordResetTests
    Inherits AgentTest

    ''' <summary>
    ''' Defaults under every task row: ScriptID '20' picks the cached "Reset Password File" script,
    ''' with HostID 4, ADAccount false and Dependencies '0'.
    ''' </summary>
    Private Const TaskColumns As String = "{'ResetTaskQueueID':0,'QueuedAt':'2026-12-01T08:00:00','PasswordID':0,'Title':'','UserName':'','Description':'','ExpiryDate':'2027-01-01T00:00:00','URL':'','Password':'','OldPassword':'','GenericField1':'','GenericField2':'','GenericField3':'','GenericField4':'','GenericField5':'','GenericField6':'','GenericField7':'','GenericField8':'','GenericField9':'','GenericField10':'','AccountTypeID':'1','AccountType':'Linux','Notes':'','PasswordListID':3,'PasswordList':'Servers','TreePath':'\\Servers','ADAccount':false,'ADDomainNetBIOS':'','FQDN':'','ADDomainLDAP':'','ScheduledReset':false,'ScriptID':'20','PrivilegedAccountUserName':'','PrivilegedAccountPassword':'','KeyType':'','PassPhrase':'','PrivateKey':'','HostID':4,'HostName':'','HostType':'','OperatingSystem':'','SQLInstanceName':'','DatabasePortNumber':'','RemoteConnectionPortNumber':'','DelayPasswordResetTasks':'0','Dependencies':'0','ScriptName':'','Script':'','LDAP':true,'EnablePassword':''}"
    ''' <summary>
    ''' Defaults under every dependency row: ScriptID '30' picks the "Update Dependency" script. The
    ''' tests tie a dependency to its task through PasswordID.
    ''' </summary>
    Private Const DependencyColumns As String = "{'TaskID':0,'DependencyType':'','DependencyName':'','HostID':8,'PasswordID':0,'ScriptID':'30','ScriptName':'','Script':'','HostName':'','SQLInstanceName':'','DatabasePortNumber':'','RemoteConnectionPortNumber':'','OperatingSystem':''}"

    ' The reset script keeps the new password in a file for the host and user, once the old one is right
    Private Function LoadResetScripts() As String
        ' Succeeds only when the substituted [OldPassword] is exactly Old, since -cne compares
        ' case-sensitively. It then writes [NewPassword] to HostName-UserName.txt, so task 1 (db1,
        ' backup) writes db1-backup.txt.
        AddScript("Scripts", 20, "Reset Password File", "if ('[OldPassword]' -cne 'Old') { 'Old password rejected for [UserName]' } else { Set-Content -Path (Join-Path '" & DataFolder & "' '[HostName]-[UserName].txt') -Value '[NewPassword]'; 'Success' }")
        ' Adds one line for each dependency run, recording what the job put in each placeholder.
        AddScript("Scripts", 30, "Update Dependency", "Add-Content -Path '" & Path.Combine(DataFolder, "dependencies.txt") & "' -Value '[DependencyName]|[HostName]|[UserName]|[NewPassword]'; 'Success'")
        Return Path.Combine(DataFolder, "db1-backup.txt")
    End Function

    <Fact>
    Public Sub ResetsRunTheScriptsAndTheDependenciesOfTheTasksThatSucceeded()
        Dim PasswordFile = LoadResetScripts()
        ' Task 1's password New'1 tests quote escaping, and its Dependencies '2' matches two
        ' dependency rows. Task 2's old password Bad makes its script fail.
        WriteList("passwordresets", TaskColumns,
                  "{'ResetTaskQueueID':1,'PasswordID':100,'UserName':'backup','HostName':'db1','Password':'New\'1','OldPassword':'Old','Dependencies':'2'}",
                  "{'ResetTaskQueueID':2,'PasswordID':200,'UserName':'web','HostName':'db2','Password':'New2','OldPassword':'Bad','Dependencies':'1'}")
        ' Dependency 53 belongs to task 2, whose reset fails. It is missing from the expected
        ' rows, so dependencies run only after a successful reset.
        WriteList("dependencies", DependencyColumns,
                  "{'TaskID':51,'PasswordID':100,'DependencyType':'Scheduled Task','DependencyName':'Nightly Backup','HostName':'app1.corp.local'}",
                  "{'TaskID':52,'PasswordID':100,'DependencyType':'Windows Service','DependencyName':'Backup Service','HostName':'app2'}",
                  "{'TaskID':53,'PasswordID':200,'DependencyType':'Windows Service','DependencyName':'Web Service','HostName':'app3'}")

        PasswordResets.QueryPasswordResets()

        Dim Rows = Posted("passwordresets")
        ' Each task's row comes before its dependency rows. DependencyCount is the task's
        ' Dependencies value on the task row and 0 on dependency rows. ScriptResults is expected
        ' to be empty on success and to hold the script's message on failure.
        Assert.Equal({"1|Success|Reset Password File||0|False|2", "1|Success|Update Dependency||51|True|0", "1|Success|Update Dependency||52|True|0", "2|Failure|Reset Password File|Old password rejected for web|0|False|1"},
                     Rows.Select(Function(r) String.Join("|", {"ResetTaskQueueID", "Outcome", "ScriptName", "ScriptResults", "TaskID", "Dependency", "DependencyCount"}.Select(Function(c) r(c).ToString()))))
        Assert.Equal("New'1", File.ReadAllText(PasswordFile).Trim())
        ' The expected user name is app1\backup for the host app1.corp.local, but plain backup for
        ' app2.
        Assert.Equal({"Nightly Backup|app1.corp.local|app1\backup|New'1", "Backup Service|app2|backup|New'1"}, File.ReadAllLines(Path.Combine(DataFolder, "dependencies.txt")))
        Assert.False(GlobalSettings.PasswordResetInProgress)
    End Sub

    <Fact>
    Public Sub ActiveDirectoryResetsSetThePasswordInTheDirectoryThenRunTheDependencies()
        Dim Directory = Path.Combine(DataFolder, "accounts.tsv")
        File.WriteAllLines(Directory, {"admin" & vbTab & "admin@corp.local" & vbTab & "Admin1", "jsmith" & vbTab & "john.smith@corp.local" & vbTab & "Old1", "mary" & vbTab & "mary@corp.local" & vbTab & "Old2"})
        Environment.SetEnvironmentVariable("DIRECTORY_ACCOUNTS_FILE", Directory)
        LoadResetScripts()
        Dim AD = "{'ADAccount':true,'ADDomainNetBIOS':'CORP','FQDN':'dc.corp.local','LDAP':false,'PrivilegedAccountUserName':'CORP\\admin','PrivilegedAccountPassword':'Admin1','ScriptID':'0',"
        WriteList("passwordresets", TaskColumns,
                  AD & "'ResetTaskQueueID':1,'PasswordID':100,'UserName':'jsmith','Password':'New(1)*','Dependencies':'1'}",
                  AD & "'ResetTaskQueueID':2,'PasswordID':200,'UserName':'mary@corp.local','Password':'New2'}",
                  AD & "'ResetTaskQueueID':3,'PasswordID':300,'UserName':'ghost','Password':'New3'}",
                  AD & "'ResetTaskQueueID':4,'PasswordID':400,'UserName':'mary','Password':'New4','PrivilegedAccountPassword':'Wrong'}")
        WriteList("dependencies", DependencyColumns, "{'TaskID':51,'PasswordID':100,'DependencyType':'Scheduled Task','DependencyName':'Nightly Backup','HostName':'app1.corp.local'}")

        PasswordResets.QueryPasswordResets()

        Dim Rows = Posted("passwordresets")
        Assert.Equal({"1|Success|", "1|Success|", "2|Success|", "3|Failure|It appears the Active Directory account called ghost for domain dc.corp.local  may not exist in Active Directory anymore.", "4|Failure|The user name or password is incorrect."},
                     Rows.Select(Function(r) r("ResetTaskQueueID").ToString() & "|" & r("Outcome").ToString() & "|" & r("ScriptResults").ToString()))
        ' Only jsmith and mary change. Task 4 failed at the bind, so mary keeps task 2's New2.
        Assert.Equal({"admin" & vbTab & "admin@corp.local" & vbTab & "Admin1", "jsmith" & vbTab & "john.smith@corp.local" & vbTab & "New(1)*", "mary" & vbTab & "mary@corp.local" & vbTab & "New2"}, File.ReadAllLines(Directory))
        ' Unlike the non-AD test, the dependency's user name is expected with the NetBIOS domain
        ' prefix, CORP\jsmith.
        Assert.Equal({"Nightly Backup|app1.corp.local|CORP\jsmith|New(1)*"}, File.ReadAllLines(Path.Combine(DataFolder, "dependencies.txt")))
    End Sub

    <Fact>
    Public Sub ResultsAreKeptInTheLocalDatabaseWhenTheAPIIsDownAfterTheRun()
        ' The script creates this file when it starts, and it waits until the test creates GoOn.
        Dim Started = Path.Combine(DataFolder, "started")
        Dim GoOn = Path.Combine(DataFolder, "go-on")
        ' The script holds the run until the test has stopped the server
        AddScript("Scripts", 20, "Reset And Wait", "Set-Content -Path '" & Started & "' -Value ''; while (-not (Test-Path '" & GoOn & "')) { Start-Sleep -Milliseconds 50 }; 'Success'")
        WriteList("passwordresets", TaskColumns, "{'ResetTaskQueueID':1,'PasswordID':100,'UserName':'backup','HostName':'db1'}")
        WriteList("dependencies", DependencyColumns)

        ' The job runs on its own thread so that the test can stop the server while the script is
        ' waiting.
        Dim Job As New Threading.Thread(AddressOf PasswordResets.QueryPasswordResets)
        Job.Start()
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(Started), 60000))
        Server.Stop()
        File.WriteAllText(GoOn, "")
        Job.Join()

        Using Con As New SQLiteConnection("data source=" + GlobalSettings.AgentFolder + "\App_Data\PasswordstateAgent.db")
            Con.Open()
            Dim Stored As New Data.DataTable
            Stored.Load(New SQLiteCommand("SELECT ResetTaskQueueID, Outcome, ScriptName FROM [ResetResults]", Con).ExecuteReader())
            ' The stored row shows that the result was kept locally because the post could not
            ' reach the stopped server.
            Assert.Equal("1|Success|Reset And Wait", String.Join("|", Stored.Rows(0).ItemArray))
            Assert.Equal(1, Stored.Rows.Count)
        End Using
        Assert.Null(Posted("passwordresets"))
        ' The flag is expected to stay True while the results are held in ResetResults.
        Assert.True(ResetsTracking.ResetsInProgress)
    End Sub

    <Fact>
    Public Sub WithNoCachedScriptsNothingRunsAndTheErrorIsReported()
        Dim Marker = Path.Combine(DataFolder, "ran.txt")
        ' The task row carries its own Script text, but ScriptID '0' and the Scripts table is
        ' empty. The expected outcome is that this text is never run and no row is posted.
        WriteList("passwordresets", TaskColumns, "{'ResetTaskQueueID':1,'PasswordID':100,'ScriptID':'0','Script':'Set-Content -Path \'" & Marker & "\' -Value 1; \'Success\''}")
        WriteList("dependencies", DependencyColumns)

        PasswordResets.QueryPasswordResets()

        Assert.False(File.Exists(Marker))
        Assert.Null(Posted("passwordresets"))
        Assert.Contains("No Password Reset Scripts found", ReportedErrors())
    End Sub

End Class
