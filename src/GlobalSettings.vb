''' <summary>
''' The agent's settings, read at start from the appSettings of App.config (copied beside the
''' program as PasswordstateAgentPasswordstate.dll.config), and the flags the scheduled jobs set
''' while they run.
''' </summary>
Public Module GlobalSettings

    ' The program's own folder, ending with a path separator
    Public AgentFolder As String = AppContext.BaseDirectory

    Public PasswordstateURL As String = ""
    Public SiteID As String = ""
    Public APIChecksum As String = ""
    Public OpenTimeout As String = ""
    Public OperationTimeout As String = ""
    Public ODPNETFolder As String = ""
    Public HBPingRequests As Integer = 0
    Public PingPacketSize As Integer = 0
    Public HBPingTimeout As Integer = 0
    Public HBOpenPortTimeout As Integer = 0
    ' Seconds between two starts of the scheduled jobs
    Public PollInterval As Integer = 0

    Public AccountHeartbeatInProgress As Boolean = False
    Public HostHeartbeatInProgress As Boolean = False
    Public PasswordResetInProgress As Boolean = False

    Public Sub LoadSettings()
        Dim Settings = ConfigurationManager.AppSettings
        PasswordstateURL = Settings("PasswordstateURL")
        SiteID = Settings("SiteID")
        APIChecksum = Settings("APIChecksum")
        OpenTimeout = Settings("OpenTimeout")
        OperationTimeout = Settings("OperationTimeout")
        ODPNETFolder = Settings("ODPNETFolder")
        HBPingRequests = Settings("HBPingRequests")
        PingPacketSize = Settings("PingPacketSize")
        HBPingTimeout = Settings("HBPingTimeout")
        HBOpenPortTimeout = Settings("HBOpenPortTimeout")
        PollInterval = Settings("PollInterval")
    End Sub

End Module
