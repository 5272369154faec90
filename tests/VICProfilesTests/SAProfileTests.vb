Imports System.Net

' SAPROFILE commands as a request reaches them, against the directory of LdapServer.
Public Class SAProfileTests
    Implements IClassFixture(Of LdapServer)

    Private ReadOnly Users As String
    Private ReadOnly Groups As String
    ''' <summary>
    ''' This SID appears after a tab in the answers that name the first user.
    ''' </summary>
    Private Const AliceSid As String = "S-1-5-21-1004336348-1177238915-682003330-1104"

    Public Sub New(Ldap As LdapServer)
        ' Each location is the server's host:port, a slash, then the base DN.
        Users = Ldap.Server & "/ou=Users,dc=vic,dc=test"
        Groups = Ldap.Server & "/ou=Groups,dc=vic,dc=test"
        Port()
    End Sub

    ' Runs one SAPROFILE command with ProfileType SSO parameters (name, value, name, value...) and
    ' returns the result the log records for it.
    Private Function Run(Cmd As String, ParamArray Fields As String()) As String
        Dim Value As String = "SAPROFILE|" & Cmd
        ' Fields come in name/value pairs, so an odd count indexes past the end. Each pair becomes
        ' one parameter: SSO, the name and the value, separated by Chr(8).
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Value &= "|SSO" & Chr(8) & Fields(i) & Chr(8) & Fields(i + 1)
        Next
        ' Only log text written after this point is searched, so entries from earlier commands
        ' cannot be mistaken for this one.
        Dim Before As Integer = LogText().Length
        Ask("debug=PARAMSON&cmd1=" & WebUtility.UrlEncode(Value))
        Dim Logged As String = LogText().Substring(Before)
        Dim At As Integer = Logged.IndexOf("Command:" & Cmd & ";")
        ' The new log text is the failure message, so a missing entry shows what was logged
        ' instead.
        Assert.True(At >= 0, Logged)
        ' The 7 skips 'Result:'; the result runs up to the first CRLF after it.
        Logged = Logged.Substring(Logged.IndexOf("Result:", At) + 7)
        Return Logged.Substring(0, Logged.IndexOf(vbCrLf))
    End Function

    Private Function Authenticate(User As String, Password As String) As String
        ' UsersAllowed is empty, so only membership of Clerks decides whether the user is allowed.
        Return Run("AUTHENTICATE", "DistinguishedADLocationforUsers", Users, "UserID", User, "Password", Password, "UsersAllowed", "", "GroupsAllowed", "Clerks")
    End Function

    <Fact>
    Public Sub AuthenticateUserInAllowedGroup()
        ' Chr(7) separates the answer's kind from its value, which is the user and then, after a
        ' tab, the SID.
        Assert.Equal("ADAuthenticatedUser" & Chr(7) & "VIC\alice" & vbTab & AliceSid, Authenticate("VIC\alice", "alice-pw"))
    End Sub

    <Fact>
    Public Sub AuthenticateUserNotInAllowedGroupIsRefused()
        Assert.Equal("ADAuthenticatedUser" & Chr(7) & "Not Authenticated or Not Allowed", Authenticate("VIC\bob", "bob-pw"))
    End Sub

    <Fact>
    Public Sub AuthenticateWrongPasswordIsRefused()
        Assert.Equal("ADAuthenticatedUser" & Chr(7) & "Not Authenticated or Not Allowed", Authenticate("VIC\alice", "bob-pw"))
    End Sub

    <Fact>
    Public Sub GetGroups()
        Assert.Equal("Clerks,Guests", Run("GETGROUPS", "DistinguishedADLocationforGroups", Groups))
    End Sub

    <Fact>
    Public Sub GetComputers()
        ' The computers' location is the users' location with ou=Users replaced by ou=Computers.
        Assert.Equal("FRONTDESK1", Run("GETCOMPUTERS", "DistinguishedADLocationforComputers", Users.Replace("ou=Users", "ou=Computers")))
    End Sub

    <Fact>
    Public Sub GetUsersOfGroup()
        Dim Result As String = Run("GETUSERSOFGROUP", "DistinguishedADLocationforGroups", Groups, "DistinguishedADLocationforUsers", Users, "GroupName", "Clerks", "Filter", "")
        Assert.StartsWith("ADDomainUsers" & Chr(7), Result)
        Assert.Contains("\alice" & vbTab & AliceSid, Result)
        Assert.DoesNotContain("\bob", Result)
    End Sub

    ' Domain Users are all enabled users under the users' location; carol's account is disabled.
    <Fact>
    Public Sub GetUsersOfDomainUsersLeavesOutDisabledAccounts()
        Dim Result As String = Run("GETUSERSOFGROUP", "DistinguishedADLocationforGroups", Groups, "DistinguishedADLocationforUsers", Users, "GroupName", "Domain Users", "Filter", "")
        Assert.Contains("\bob" & vbTab, Result)
        Assert.DoesNotContain("\carol", Result)
    End Sub

    <Fact>
    Public Sub LoggedOnUserInAllowedGroup()
        ' The groups location is the domain root, made by removing ou=Users from the users' path.
        Dim Result As String = Run("LOGGEDONUSER", "DistinguishedADLocationforGroups", Users.Replace("ou=Users,", ""), "UsersAllowed", "", "GroupsAllowed", "Clerks")
        ' The expected account is the one running the tests, because LdapServer wrote
        ' Environment.UserName into the directory in place of CONSOLEUSER.
        Assert.Equal("ADBypassUser" & Chr(7) & Environment.MachineName & "\" & Environment.UserName & vbTab & "S-1-5-21-1004336348-1177238915-682003330-1106", Result)
    End Sub

    <Fact>
    Public Sub LoggedOnUserNotInAllowedUsersIsRefused()
        ' No groups are allowed and only an account named nobody is, so the logged-on account is
        ' refused.
        Assert.Equal("ADBypassUser" & Chr(7) & "Authentication Failed", Run("LOGGEDONUSER", "DistinguishedADLocationforGroups", Users.Replace("ou=Users,", ""), "UsersAllowed", "nobody", "GroupsAllowed", ""))
    End Sub

    <Fact>
    Public Sub GetRootDSE()
        Assert.Equal("dc=vic,dc=test", Run("GETROOTDSE"))
    End Sub

    <Fact>
    Public Sub ParametersAreLoggedMasked()
        Dim Before As Integer = LogText().Length
        Authenticate("VIC\alice", "alice-pw")
        Dim Logged As String = LogText().Substring(Before)
        ' The password parameter is logged as asterisks, and its text appears nowhere in the new
        ' log text.
        Assert.Contains("Parm#1 = Potential Sensitive Info:*************", Logged)
        Assert.DoesNotContain("alice-pw", Logged)
    End Sub
End Class
