Imports System.Runtime.InteropServices
Imports System.IO
Imports vicCmdProcessor
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Imports System.Management
Imports System.DirectoryServices

''' <summary>
''' Runs directory commands for a host object: ProcessCmds receives a dataset of command rows and
''' variable rows, picks the commands of one group and identifier, runs them in cOrder order, and
''' returns a status string. Before any command runs, it finds the owner of an explorer.exe process
''' through WMI and uses that as the console user, falling back to My.User.Name. For SAPROFILE
''' commands it splits backspace-delimited variables into ProfileType/FieldName/FieldValue rows, and
''' each handler reads its settings from those rows: directory locations, credentials, allow lists,
''' group names and filters. The handlers authenticate a user, list groups, computers or group
''' members, check the console user against allow lists, or read the default naming context, passing
''' user-supplied filter values through EscapeLdapFilterValue. Each result is a label, a Chr(7)
''' separator and tab- or comma-separated data, and only the last matching command's result is
''' returned.
''' </summary>
Public Class SAProfile
    ''' <summary>
    ''' Held as a late-bound Object, so calls such as LogitMsg are resolved only at run time and
    ''' fail then if the parent lacks the member.
    ''' </summary>
    Friend MainClassObj As Object
    ''' <summary>
    ''' Keeps the parent reference for later callbacks and logs the creation at level 3 through it.
    ''' </summary>
    Sub New(ByVal iParentObj As Object)
        'The ParentObj parameter is passed in by the MainClass constructor and
        'is a special reference to the MainClass object instantiating this class.
        MainClassObj = iParentObj
        'Example of calling a method back to the MainClass instance
        MainClassObj.LogitMsg(3, "New UDPSender Class Created")
    End Sub
    ''' <summary>
    ''' Returns Nothing for any input; the real command handling is in ProcessCmds.
    ''' </summary>
    Public Function ProcessCmd(ByVal Cmd As String, Params() As DataRow) As String
        Cmd.ToUpper()
        Return Nothing
    End Function
    ''' <summary>
    ''' Cmd rows come from Tables(0) and variable rows from Tables(1) of ivicCmdDataset. Only rows
    ''' whose CmdGroup, Identifier and unset CmdProcessed all match are run. The method has no
    ''' declared return type, so it returns Object, carrying the String in Results.
    ''' </summary>
    Function ProcessCmds(ByVal CmdGroup As String, ByVal IdentifierToRun As Integer, ByVal ivicCmdDataset As DataSet)
        Dim Results As String = Nothing
        Dim ivicCmds As New DataTable
        'this is the table that all profiles should have
        Dim TTProfile As New TTProfileTable
        'returns a empty table with defined columns 
        TTProfile.BuildTTProfileTable()
        Dim ivicCmd As DataRowView

        ' Rows added below stay in this table for the rest of the call, so variables from earlier
        ' SAPROFILE commands are still present when later commands run. Because each handler reads
        ' the first row of a FieldName, the first value added for a field wins.
        Dim ivicIVarsTable As DataTable = TTProfile.GetTTProfileTable 'this is our running profile table either empty or loaded from the DB
        ' Each row is expected to have an Identifier that ties it to a command and a VARChar
        ' holding a backspace-delimited triple.
        Dim ivicvarsTable As DataTable = ivicCmdDataset.Tables(1) 'ivic variables
        'dataset to be filled with info read in
        Dim ivicInfoRows As DataRow
        Dim ProfileItem As String
        Dim ConsoleUser As String = ""
        'this code block gets the user name of the person logged into the console. Then it uses that info
        'to look up the security id for that user.
        Dim coll As ManagementObjectCollection
        ' WMI lookup of the interactive shell process, whose owner is taken as the user at the
        ' console.
        Dim q As String = "Select * from Win32_Process where Name = 'explorer.exe' "
        Dim mos As ManagementObjectSearcher = New ManagementObjectSearcher(q)
        coll = mos.Get
        ' Three slots for the out values of GetOwner. The code reads index 0 as the user part and
        ' index 1 as the domain part.
        Dim info As String() = New String(2) {}
        ' The owner of the first process returned is used, so with several sessions the console
        ' user depends on the order WMI returns them.
        For Each proc As ManagementObject In coll
            proc.InvokeMethod("GetOwner", info)

            If proc("Name") = "explorer.exe" Then
                ConsoleUser = info(1) & "\" & info(0)
                Exit For
            End If
        Next

        ' Used when no explorer.exe process was found, such as when nobody is logged on at the
        ' console.
        If ConsoleUser = "" Then
            ConsoleUser = My.User.Name
        End If

        Dim ivicDataSortedView As New DataView(ivicCmdDataset.Tables(0))
        ' Commands run strictly by cOrder because a later command may depend on variables an
        ' earlier one loaded.
        ivicDataSortedView.Sort = "cOrder ASC" 'needs to be done in order because of things like load profile
        For Each ivicCmd In ivicDataSortedView
            ' Each matching command resets Results to "OK". A command whose ProfileType or Cmd
            ' matches no handler returns that value.
            If ivicCmd("CmdGroup") = CmdGroup And Not ivicCmd("CmdProcessed") And ivicCmd("Identifier") = IdentifierToRun Then
                Results = "OK"

                ' Only SAPROFILE commands add variables. Every variable row with the same
                ' Identifier is appended, and because every command here shares IdentifierToRun, a
                ' second SAPROFILE command appends the same rows again.
                If ivicCmd("Target") = "SAPROFILE" Then 'we need to check and see if there are parameters that need to be set
                    For Each ivicVar In ivicvarsTable.Rows
                        If ivicVar("Identifier") = ivicCmd("Identifier") Then
                            ProfileItem = (ivicVar("VARChar"))
                            ivicInfoRows = ivicIVarsTable.NewRow()
                            ivicInfoRows("ProfileType") = ProfileItem.Split(ControlChars.Back)(0)
                            ivicInfoRows("FieldName") = ProfileItem.Split(ControlChars.Back)(1)
                            ivicInfoRows("FieldValue") = ProfileItem.Split(ControlChars.Back)(2)
                            ivicIVarsTable.Rows.Add(ivicInfoRows)
                        End If
                    Next
                End If
                ' With any variable rows present, the profile type of the first row decides the
                ' handler. With no rows, only GETROOTDSE is handled.
                If ivicIVarsTable.Rows.Count > 0 Then
                    Select Case ivicIVarsTable.Select()(0)("ProfileType").ToUpper()
                        ' "SSO" or an empty type both select the directory handlers. Any other
                        ' type falls to Case Else and leaves Results as "OK".
                        Case = "SSO", ""
                            Try
                                Select Case ivicCmd("Cmd").ToUpper
                                    Case "AUTHENTICATE"
                                        ' Expects a user ID and password, a user search location,
                                        ' and two comma-separated allow lists.
                                        Dim DistinguishedADLocationforUsers As String
                                        Dim Pwd = ""
                                        Dim Userid = ""
                                        Dim UsersAllowed As String = ""
                                        Dim GroupsAllowed As String = ""
                                        Try
                                            ' All five fields must exist, even if empty. A missing
                                            ' one makes Select(...)(0) throw, which the Catch
                                            ' below reports as "Not Authenticated" with code
                                            ' 15-0001.
                                            DistinguishedADLocationforUsers = ivicIVarsTable.Select("FieldName = 'DistinguishedADLocationforUsers'")(0)("FieldValue")
                                            Userid = ivicIVarsTable.Select("FieldName = 'UserID'")(0)("FieldValue")
                                            Pwd = ivicIVarsTable.Select("FieldName = 'Password'")(0)("FieldValue")
                                            UsersAllowed = ivicIVarsTable.Select("FieldName = 'UsersAllowed'")(0)("FieldValue")
                                            GroupsAllowed = ivicIVarsTable.Select("FieldName = 'GroupsAllowed'")(0)("FieldValue")

                                            ' The credentials are checked first through a
                                            ' machine-context PrincipalContext. The directory is
                                            ' only searched when they validate.
                                            Dim pc As New System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Machine)
                                            If pc.ValidateCredentials(Userid, Pwd) Then
                                                Dim de As New DirectoryEntry("LDAP://" + DistinguishedADLocationforUsers)
                                                ' Reading NativeObject forces the bind, so a bad
                                                ' location fails here and is reported by the Catch.
                                                Dim NativeObject As Object = de.NativeObject
                                                Dim ds As New DirectorySearcher(de)
                                                ' Userid must be in DOMAIN\name form; only the part
                                                ' after the backslash is searched. An ID with no
                                                ' backslash throws on index 1 and is reported as
                                                ' 15-0001.
                                                ds.Filter = "(SAMAccountName=" + EscapeLdapFilterValue(Userid.Split("\")(1)) + ")"
                                                ds.PropertiesToLoad.Add("cn")
                                                ds.PropertiesToLoad.Add("memberOf")
                                                ds.PropertiesToLoad.Add("objectSid")
                                                ds.PageSize = 1000
                                                Dim dsresult As SearchResult
                                                dsresult = ds.FindOne
                                                ' If FindOne finds no account, dsresult is Nothing
                                                ' and this line throws, giving the 15-0001 message
                                                ' instead of a result.
                                                Dim sidArray As Byte() = CType(dsresult.Properties("objectSid")(0), Byte())
                                                Dim oSid As New System.Security.Principal.SecurityIdentifier(sidArray, 0)

                                                Dim User_Present As Boolean = False
                                                Dim User_counter As Short
                                                Dim group_Counter As Short

                                                ' Entries are compared exactly and case-sensitively
                                                ' with the whole Userid, with no trimming.
                                                ' "DOMAIN\a,DOMAIN\b" admits "DOMAIN\b", but
                                                ' "DOMAIN\a, DOMAIN\b" does not, because of the
                                                ' leading space.
                                                If UsersAllowed <> "" Then
                                                    For User_counter = 0 To UsersAllowed.Split(",").Count - 1
                                                        If Userid = UsersAllowed.Split(",")(User_counter) Then
                                                            User_Present = True
                                                        End If
                                                    Next
                                                End If
                                                If User_Present = False And GroupsAllowed <> "" Then
                                                    'we havent verified that we can let this user in so lets check the groups
                                                    For i As Short = 0 To dsresult.Properties("memberOf").Count - 1
                                                        For group_Counter = 0 To GroupsAllowed.Split(",").Count - 1
                                                            ' An "EVERYONE" entry admits the user on the first
                                                            ' pass through the memberOf values. That only
                                                            ' happens if the account has at least one memberOf
                                                            ' value to loop over.
                                                            If dsresult.Properties("memberOf")(i).split(",")(0).split("=")(1).ToUpper = GroupsAllowed.Split(",")(group_Counter).ToUpper Or GroupsAllowed.Split(",")(group_Counter).ToUpper = "EVERYONE" Then
                                                                User_Present = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If User_Present Then
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                ' With both allow lists empty, any user whose
                                                ' credentials validated is admitted.
                                                If UsersAllowed = "" And GroupsAllowed = "" Then
                                                    'we are good to let them in
                                                    User_Present = True
                                                End If
                                                If dsresult IsNot Nothing And User_Present Then
                                                    ' Success gives "ADAuthenticatedUser", Chr(7), the
                                                    ' user ID, a tab and the SID in S-1-... string form.
                                                    Results = "ADAuthenticatedUser" + Chr(7) + Userid + vbTab + oSid.ToString
                                                Else
                                                    Results = "ADAuthenticatedUser" + Chr(7) + "Not Authenticated or Not Allowed"
                                                End If
                                                ' The searcher and entry are disposed only on this
                                                ' path; an exception above skips these calls.
                                                ds.Dispose()
                                                de.Dispose()
                                            Else
                                                Results = "ADAuthenticatedUser" + Chr(7) + "Not Authenticated or Not Allowed"
                                            End If
                                            pc.Dispose()
                                        Catch ex As Exception
                                            Results = "ADAuthenticatedUser" + Chr(7) + "Not Authenticated " + ex.Message + " (15-0001)"
                                        End Try

                                    ' Reads only the DistinguishedADLocationforGroups field. It
                                    ' returns a bare comma-separated list on success, with no
                                    ' label, but a labelled message on failure.
                                    Case "GETGROUPS"
                                        'This code gets a list of groups in AD based on the name in the parameter
                                        Dim DistinguishedLocationForGroups As String = ""
                                        Dim GroupsResult As SearchResultCollection
                                        Dim ReturnValue As String = ""
                                        Try
                                            DistinguishedLocationForGroups = ivicIVarsTable.Select("FieldName = 'DistinguishedADLocationforGroups'")(0)("FieldValue")
                                            Dim de As New DirectoryEntry("LDAP://" + DistinguishedLocationForGroups)
                                            Dim ds As New DirectorySearcher(de)
                                            ds.Filter = "(objectCategory=group)"
                                            ds.PageSize = 1000
                                            ' FindAll follows paging in blocks of 1000, so
                                            ' containers larger than one page are still fully
                                            ' listed.
                                            GroupsResult = ds.FindAll
                                            Dim counter As Integer
                                            For counter = 0 To GroupsResult.Count - 1
                                                If ReturnValue = "" Then
                                                    ReturnValue = GroupsResult(counter).Path.Split(",")(0).Split("=")(1)
                                                Else
                                                    ReturnValue = ReturnValue & "," & GroupsResult(counter).Path.Split(",")(0).Split("=")(1)
                                                End If
                                            Next
                                            GroupsResult.Dispose()
                                            ds.Dispose()
                                            de.Dispose()
                                            Results = ReturnValue
                                        Catch ex As Exception
                                            ' Failures share code 15-0007 with GETCOMPUTERS; the
                                            ' GETGROUPS prefix tells them apart.
                                            Results = "GETGROUPS" + Chr(7) + ex.Message + " (15-0007)"
                                        End Try
                                    ' Same steps as GETGROUPS, but over computer objects under the
                                    ' DistinguishedADLocationforComputers field.
                                    Case "GETCOMPUTERS"
                                        'This code gets a list of computers in AD based on the location in the parameter
                                        Dim DistinguishedLocationForComputers As String = ""
                                        Dim ComputerResults As SearchResultCollection
                                        Dim ReturnValue As String = ""
                                        Try
                                            DistinguishedLocationForComputers = ivicIVarsTable.Select("FieldName = 'DistinguishedADLocationforComputers'")(0)("FieldValue")

                                            Dim de As New DirectoryEntry("LDAP://" + DistinguishedLocationForComputers)
                                            Dim ds As New DirectorySearcher(de)
                                            ds.Filter = "(objectCategory=computer)"
                                            ds.PageSize = 1000
                                            ComputerResults = ds.FindAll
                                            Dim counter As Integer
                                            For counter = 0 To ComputerResults.Count - 1
                                                If ReturnValue = "" Then
                                                    ReturnValue = ComputerResults(counter).Path.Split(",")(0).Split("=")(1)
                                                Else
                                                    ReturnValue = ReturnValue & "," & ComputerResults(counter).Path.Split(",")(0).Split("=")(1)
                                                End If
                                            Next
                                            ComputerResults.Dispose()
                                            ds.Dispose()
                                            de.Dispose()
                                            Results = ReturnValue
                                        Catch ex As Exception
                                            Results = "GETCOMPUTERS" + Chr(7) + ex.Message + " (15-0007)"
                                        End Try
                                    ' Needs four fields: group and user locations, GroupName and
                                    ' Filter. A missing one throws and returns the 15-0002
                                    ' message. "Domain Users" is handled by listing the user
                                    ' container directly; any other name goes through the group's
                                    ' Members list.
                                    Case "GETUSERSOFGROUP"
                                        Dim GroupName As String = ""
                                        Dim DistinguishedLocationGroups As String = ""
                                        Dim DistinguishedLocationUsers As String = ""
                                        Dim ReturnValue As String = ""
                                        Dim DirectoryEntry As DirectoryEntry = Nothing
                                        Dim SearchResultcol As SearchResultCollection
                                        Dim filter As String = ""
                                        Try
                                            DistinguishedLocationGroups = ivicIVarsTable.Select("FieldName = 'DistinguishedADLocationforGroups'")(0)("FieldValue")
                                            DistinguishedLocationUsers = ivicIVarsTable.Select("FieldName = 'DistinguishedADLocationforUsers'")(0)("FieldValue")

                                            GroupName = ivicIVarsTable.Select("FieldName = 'GroupName'")(0)("FieldValue")
                                            filter = ivicIVarsTable.Select("FieldName = 'Filter'")(0)("FieldValue")
                                            If GroupName.ToUpper = "DOMAIN USERS" Then
                                                DirectoryEntry = New DirectoryEntry("LDAP://" + DistinguishedLocationUsers)
                                                Dim DirectorySearcher As New DirectorySearcher(DirectoryEntry)
                                                DirectorySearcher.PropertiesToLoad.Add("objectSid")
                                                DirectorySearcher.PropertiesToLoad.Add("userAccountControl") 'value 2 = account disabled; value &H10 = account locked out
                                                '''Note we are assuming that the active directory isnt too big because we filter in memory. We end up asking for alot of properites for each user but who cares
                                                SearchResultcol = DirectorySearcher.FindAll
                                                Dim DirectoryEntryForUser As DirectoryEntry = Nothing
                                                ' Filter is a comma-separated list of LDAP clauses,
                                                ' each added inside the AND. For example
                                                ' "(sn=A*),(sn=B*)" runs two searches and joins
                                                ' their users. A user who matches more than one
                                                ' clause is listed once for each match.
                                                If filter <> "" Then
                                                    Dim filters = filter.Split(",")
                                                    For Each searchtext As String In filters
                                                        DirectorySearcher.Filter = "(&(objectCategory=person)(objectClass=user)" + searchtext + ")"
                                                        DirectorySearcher.PageSize = 1000
                                                        SearchResultcol.Dispose()
                                                        SearchResultcol = DirectorySearcher.FindAll
                                                        For Each result As SearchResult In SearchResultcol
                                                            DirectoryEntryForUser = result.GetDirectoryEntry
                                                            ' Properties are read from the full directory entry,
                                                            ' not from PropertiesToLoad. The SID is built before
                                                            ' the disabled check, so an account without
                                                            ' objectSid fails the whole command whether or not
                                                            ' it is enabled.
                                                            Dim oSid As New System.Security.Principal.SecurityIdentifier(CType(DirectoryEntryForUser.Properties("objectSid").Value, Byte()), 0)
                                                            If Not CBool(DirectoryEntryForUser.Properties("userAccountControl").Value And 2) And Not CBool(DirectoryEntryForUser.Properties("userAccountControl").Value And &H10) Then 'Bit 1 or hexidecimal 0x0002 which is the disabled account flag. bit 5 or 0x0010 which is lockout
                                                                If ReturnValue = "" Then
                                                                    ReturnValue = ConsoleUser.Split("\")(0) + "\" & DirectoryEntryForUser.Properties("sAMAccountName").Value & vbTab & oSid.ToString
                                                                Else
                                                                    ReturnValue = ReturnValue + "," + ConsoleUser.Split("\")(0) + "\" & DirectoryEntryForUser.Properties("sAMAccountName").Value & vbTab & oSid.ToString
                                                                End If
                                                            End If
                                                        Next
                                                    Next
                                                End If
                                                ' Runs when there is no filter and also when the
                                                ' filters matched no enabled user. In the second
                                                ' case, a filter that finds nobody returns every
                                                ' enabled user.
                                                If ReturnValue = "" Then
                                                    DirectorySearcher.Filter = "(&(objectCategory=person)(objectClass=user))"
                                                    DirectorySearcher.PageSize = 1000
                                                    SearchResultcol.Dispose()
                                                    SearchResultcol = DirectorySearcher.FindAll
                                                    For Each result As SearchResult In SearchResultcol
                                                        DirectoryEntryForUser = result.GetDirectoryEntry
                                                        Dim oSid As New System.Security.Principal.SecurityIdentifier(CType(DirectoryEntryForUser.Properties("objectSid").Value, Byte()), 0)
                                                        If Not CBool(DirectoryEntryForUser.Properties("userAccountControl").Value And 2) And Not CBool(DirectoryEntryForUser.Properties("userAccountControl").Value And &H10) Then 'Bit 1 or hexidecimal 0x0002 which is the disabled account flag. bit 5 or 0x0010 which is lockout
                                                            If ReturnValue = "" Then
                                                                ReturnValue = ConsoleUser.Split("\")(0) + "\" & DirectoryEntryForUser.Properties("sAMAccountName").Value & vbTab & oSid.ToString
                                                            Else
                                                                ReturnValue = ReturnValue + "," + ConsoleUser.Split("\")(0) + "\" & DirectoryEntryForUser.Properties("sAMAccountName").Value & vbTab & oSid.ToString
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                                SearchResultcol.Dispose()
                                                DirectorySearcher.Dispose()
                                            Else
                                                'The group that we are looking for members of isnt the domain users group
                                                DirectoryEntry = New DirectoryEntry("LDAP://" + DistinguishedLocationGroups)
                                                Dim DirectorySearcher As New DirectorySearcher(DirectoryEntry)
                                                DirectorySearcher.PropertiesToLoad.Add("objectSid")
                                                DirectorySearcher.PropertiesToLoad.Add("userAccountControl")
                                                ' The group name is escaped before going into the
                                                ' filter. If no group matches, FindOne returns
                                                ' Nothing and the chained call throws, giving the
                                                ' 15-0002 message.
                                                DirectorySearcher.Filter = String.Format("(&(ObjectClass=Group)(CN={0}))", EscapeLdapFilterValue(GroupName))
                                                DirectorySearcher.PageSize = 1000
                                                ' The ADSI Members method returns the group's direct
                                                ' members as native objects, and each one is wrapped
                                                ' in a DirectoryEntry below.
                                                Dim members As Object = DirectorySearcher.FindOne.GetDirectoryEntry.Invoke("Members", Nothing)
                                                For Each member As Object In CType(members, IEnumerable)
                                                    Dim DirectoryEntryForUser As New DirectoryEntry(member)
                                                    ' Members whose schema class is not "user", such as
                                                    ' nested groups, are skipped and not expanded.
                                                    If DirectoryEntryForUser.SchemaClassName.ToLower = "user" Then
                                                        'find the sid for this user so we can check the group membership to see if they are in that group. We dont want to create a sid on something not in that group.
                                                        Dim oSid As New System.Security.Principal.SecurityIdentifier(CType(DirectoryEntryForUser.Properties("objectSid").Value, Byte()), 0)
                                                        If Not CBool(DirectoryEntryForUser.Properties("userAccountControl").Value And 2) And Not CBool(DirectoryEntryForUser.Properties("userAccountControl").Value And &H10) Then 'Bit 1 or hexidecimal 0x0002 which is the disabled account flag. bit 5 or 0x0010 which is lockout
                                                            If ReturnValue = "" Then
                                                                ReturnValue = ConsoleUser.Split("\")(0) + "\" & DirectoryEntryForUser.Properties("sAMAccountName").Value & vbTab & oSid.ToString
                                                            Else
                                                                ReturnValue = ReturnValue + "," + ConsoleUser.Split("\")(0) + "\" & DirectoryEntryForUser.Properties("sAMAccountName").Value & vbTab & oSid.ToString
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                                DirectorySearcher.Dispose()
                                            End If

                                            ' Success gives "ADDomainUsers", Chr(7) and the
                                            ' comma-separated DOMAIN\name plus tab plus SID
                                            ' entries, which is empty if no enabled user was
                                            ' found.
                                            Results = "ADDomainUsers" + Chr(7) + ReturnValue
                                        Catch ex As Exception
                                            Results = "ADDomainUsers" + Chr(7) + ex.Message + " (15-0002)"
                                        End Try
                                    ' Needs three fields: the group location and both allow lists.
                                    ' The directory search below uses only the name part of the
                                    ' console user.
                                    Case "LOGGEDONUSER"
                                        'This code checks to see if the user that is logged into the console computer is an allowed user
                                        Dim DistinguishedLocationGroups As String = ""
                                        Dim GroupsAllowed As String = ""
                                        Dim UsersAllowed As String = ""
                                        Try
                                            DistinguishedLocationGroups = ivicIVarsTable.Select("FieldName = 'DistinguishedADLocationforGroups'")(0)("FieldValue")
                                            UsersAllowed = ivicIVarsTable.Select("FieldName = 'UsersAllowed'")(0)("FieldValue")
                                            GroupsAllowed = ivicIVarsTable.Select("FieldName = 'GroupsAllowed'")(0)("FieldValue")

                                            Dim DirectoryEntry As New DirectoryEntry("LDAP://" + DistinguishedLocationGroups)
                                            Dim DirectorySearcher As New DirectorySearcher(DirectoryEntry)
                                            Dim DirectorySearchResult As SearchResult = Nothing
                                            Dim group_Counter As Short
                                            Dim User_Counter As Short
                                            Dim Authenticated As Boolean = False
                                            Dim sidstring As String = ""

                                            If UsersAllowed <> "" Then
                                                For User_Counter = 0 To UsersAllowed.Split(",").Count - 1
                                                    ' An entry without a backslash is matched against
                                                    ' the console user's name part, and a DOMAIN\name
                                                    ' entry against the whole console user. For example
                                                    ' "jdoe,DOMAIN\asmith" admits "DOMAIN\jdoe" through
                                                    ' its first entry. Both comparisons are
                                                    ' case-sensitive.
                                                    If UsersAllowed.Split(",")(User_Counter).Split("\").Length = 1 And ConsoleUser.Split("\")(1) = UsersAllowed.Split(",")(User_Counter) Then
                                                        Authenticated = True
                                                    End If
                                                    If UsersAllowed.Split(",")(User_Counter).Split("\").Length = 2 And ConsoleUser = UsersAllowed.Split(",")(User_Counter) Then
                                                        Authenticated = True
                                                    End If
                                                    If Authenticated Then
                                                        Exit For
                                                    End If
                                                Next
                                            End If

                                            '%%%%%%% We can get the authentication from the users that are explicetly allowed above
                                            DirectorySearcher.Filter = "(sAMAccountName=" + EscapeLdapFilterValue(ConsoleUser.Split("\")(1)) + ")"
                                            DirectorySearcher.PageSize = 1000
                                            DirectorySearcher.PropertiesToLoad.Add("memberOf")
                                            DirectorySearcher.PropertiesToLoad.Add("objectSid")
                                            DirectorySearchResult = DirectorySearcher.FindOne

                                            ' A failed SID lookup does not stop the check.
                                            ' sidstring stays empty, and the Results set by the
                                            ' Catch is replaced by the final ADBypassUser result.
                                            Try
                                                Dim sidArray As Byte() = CType(DirectorySearchResult.Properties("objectSid")(0), Byte())
                                                Dim oSid As New System.Security.Principal.SecurityIdentifier(sidArray, 0)
                                                sidstring = oSid.ToString()
                                            Catch ex As Exception
                                                Results = ("(15-0003)" + ex.Message + " " + ex.Source + " " + ex.StackTrace)
                                            End Try

                                            If Not Authenticated Then
                                                If GroupsAllowed <> "" Then
                                                    'we havent verified that we can let this user in so lets check the groups
                                                    For i As Short = 0 To DirectorySearchResult.Properties("memberOf").Count - 1
                                                        For group_Counter = 0 To GroupsAllowed.Split(",").Count - 1
                                                            If DirectorySearchResult.Properties("memberOf")(i).split(",")(0).split("=")(1).ToUpper = GroupsAllowed.Split(",")(group_Counter).ToUpper Or GroupsAllowed.Split(",")(group_Counter).ToUpper = "EVERYONE" Then
                                                                Authenticated = True
                                                                Exit For
                                                            End If
                                                        Next
                                                        If Authenticated Then
                                                            Exit For
                                                        End If
                                                    Next
                                                ElseIf UsersAllowed = "" Then
                                                    Authenticated = True
                                                End If
                                            End If

                                            If Authenticated Then
                                                ' Success gives "ADBypassUser", Chr(7), the console
                                                ' user, a tab and the SID, or the tab alone if the
                                                ' SID could not be read.
                                                Results = "ADBypassUser" + Chr(7) + ConsoleUser + vbTab + sidstring
                                            Else
                                                Results = "ADBypassUser" + Chr(7) + "Authentication Failed"
                                            End If
                                            DirectorySearcher.Dispose()
                                            DirectoryEntry.Dispose()
                                        Catch ex As Exception
                                            Results = ("(15-0004)" + ex.Message + " " + ex.Source + " " + ex.StackTrace)
                                        End Try

                                End Select
                            Catch ex As Exception
                                ' Catches anything the inner handlers did not, such as an error
                                ' reading the Cmd column, and reports it with code 15-0005.
                                Results = ("(15-0005)" + ex.Message + " " + ex.Source + " " + ex.StackTrace)
                            End Try
                        Case Else
                    End Select
                Else
                    Try
                        ' Reached only while the variable table is still empty. Once any SAPROFILE
                        ' variable has been added in this call, a later GETROOTDSE goes to the
                        ' branch above and is ignored.
                        If ivicCmd("Cmd").ToUpper = "GETROOTDSE" Then
                            Dim rootEntry = New DirectoryEntry("LDAP://rootDSE")
                            ' rootDSE reports the domain's default naming context, a DN such as
                            ' "DC=example,DC=com", which is returned bare.
                            Results = rootEntry.Properties("DefaultNamingContext")(0)
                            rootEntry.Dispose()
                        End If
                    Catch ex As Exception
                        Results = ("(15-0006)" + ex.Message + " " + ex.Source + " " + ex.StackTrace)
                    End Try
                End If

            End If
        Next
        ' Each matching command overwrites Results, so this is the last matching command's
        ' outcome. It is Nothing if no command matched.
        Return Results
    End Function

    ''' <summary>
    ''' Escapes the characters that would change an LDAP search filter's meaning into backslash-hex
    ''' form, one character at a time. Because each character is handled once, an added backslash is
    ''' never escaped again. For example "a*(b)" becomes "a\2a\28b\29", and an empty string gives an
    ''' empty result.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ControlChars.NullChar
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    Public Sub RDP_Cassia(ByVal ComputerName As String)

    End Sub
End Class
