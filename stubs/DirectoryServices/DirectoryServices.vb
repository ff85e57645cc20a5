' Stand-in for the Active Directory server and its Windows-only client library
' System.DirectoryServices; not the real library. It is built as System.DirectoryServices
' 11.0.0.0, so that the agent compiles and runs against it in place of the package's assembly, and
' holds only what the agent's SynchronizeAccount calls. The directory is a plain text file named by
' the environment variable DIRECTORY_ACCOUNTS_FILE, one account a line: its sAMAccountName,
' userPrincipalName and password, separated by tabs.

Public Enum AuthenticationTypes
    Secure = 1
    Encryption = 2
End Enum

Public Class DirectoryEntry
    Implements IDisposable

    Friend ReadOnly UserName As String
    Friend ReadOnly Password As String
    ' The sAMAccountName of an entry that a search found
    Friend Account As String

    Public Property AuthenticationType As AuthenticationTypes

    Public Sub New(Path As String, UserName As String, Password As String, AuthenticationType As AuthenticationTypes)
        Me.UserName = UserName
        Me.Password = Password
        Me.AuthenticationType = AuthenticationType
    End Sub

    ' The directory's accounts, each as its sAMAccountName, userPrincipalName and password
    Friend Shared Function Accounts() As String()()
        Return File.ReadAllLines(Environment.GetEnvironmentVariable("DIRECTORY_ACCOUNTS_FILE")).Where(Function(Line) Line <> "").Select(Function(Line) Line.Split(vbTab)).ToArray()
    End Function

    ' Only SetPassword, which writes the new password into the directory's file
    Public Function Invoke(MethodName As String, ParamArray Args() As Object) As Object
        If MethodName <> "SetPassword" Then Throw New NotSupportedException(MethodName)
        Dim Lines = Accounts().Select(Function(A) String.Join(vbTab, A(0), A(1), If(A(0) = Account, Args(0).ToString(), A(2))))
        File.WriteAllLines(Environment.GetEnvironmentVariable("DIRECTORY_ACCOUNTS_FILE"), Lines)
        Return Nothing
    End Function

    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class DirectorySearcher
    Implements IDisposable

    Private ReadOnly SearchRoot As DirectoryEntry

    Public Property Filter As String
    Public ReadOnly Property PropertiesToLoad As New Specialized.StringCollection

    Public Sub New(SearchRoot As DirectoryEntry)
        Me.SearchRoot = SearchRoot
    End Sub

    ' Binds as the search root's account, then finds the account of a one-term filter such as
    ' (SAMAccountName=jsmith) or (userPrincipalName=jsmith@corp.local), or returns Nothing
    Public Function FindOne() As SearchResult
        Dim Accounts = DirectoryEntry.Accounts()

        ' The logon name may be the sAMAccountName, DOMAIN\sAMAccountName or the userPrincipalName
        Dim LogonName = SearchRoot.UserName.Split("\"c).Last()
        If Not Accounts.Any(Function(A) (A(0).Equals(LogonName, StringComparison.OrdinalIgnoreCase) OrElse A(1).Equals(LogonName, StringComparison.OrdinalIgnoreCase)) AndAlso A(2) = SearchRoot.Password) Then
            Throw New COMException("The user name or password is incorrect.")
        End If

        Dim Term = Filter.Substring(1, Filter.Length - 2).Split("="c, 2)
        ' Undo the \XX escapes of the filter's value
        Dim Value = Regex.Replace(Term(1), "\\([0-9a-fA-F]{2})", Function(M) ChrW(Convert.ToInt32(M.Groups(1).Value, 16)))
        Dim Column = If(Term(0).Equals("userPrincipalName", StringComparison.OrdinalIgnoreCase), 1, 0)
        Dim Found = Accounts.FirstOrDefault(Function(A) A(Column).Equals(Value, StringComparison.OrdinalIgnoreCase))
        If Found Is Nothing Then Return Nothing

        Return New SearchResult(New DirectoryEntry("", SearchRoot.UserName, SearchRoot.Password, SearchRoot.AuthenticationType) With {.Account = Found(0)})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class SearchResult

    Private ReadOnly Entry As DirectoryEntry

    Friend Sub New(Entry As DirectoryEntry)
        Me.Entry = Entry
    End Sub

    Public Function GetDirectoryEntry() As DirectoryEntry
        Return Entry
    End Function

End Class
