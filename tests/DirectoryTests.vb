Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography

''' <summary>
''' The directory look-ups, through BL and ActiveDirectory_CLS, on the tests' directory file.
''' </summary>
Public Class DirectoryTests
    Private ReadOnly Layer As New BL
    ''' <summary>
    ''' The account with RID 1103 is the one that GetCurrentUserSID must find for this process's
    ''' user.
    ''' </summary>
    Private ReadOnly CurrentSid As String = DomainSid & "1103"

    Public Sub New()
        ' xUnit makes a new instance for each test, so each test starts on the tests' directory
        ' file even after another test has changed AD_DIRECTORY_FILE.
        TestDirectory.Use()
    End Sub

    <Fact>
    Public Sub GetAllADUserGroup_lists_every_group_sorted_by_name()
        Dim groups = Layer.GetAllADUserGroup()
        ' Workstations is listed with the user groups, so computer groups are included too.
        Assert.Equal({"Sales", "Support", "Workstations"}, groups.Select(Function(g) g.FullName))
        Assert.All(groups, Sub(g) Assert.True(g.IsGroup))
        Assert.Equal("CN=Sales,OU=Staff,DC=test,DC=local", groups(0).DistinguishedName)
        Assert.Equal(DomainSid & "1201", groups(0).SID)
    End Sub

    <Fact>
    Public Sub GetADGroupUsers_lists_the_users_of_the_groups_once_sorted()
        ' asmith is a direct member of both groups yet is expected once, and the groups are passed
        ' out of order to show that the result is sorted anyway.
        Dim users = Layer.GetADGroupUsers(New List(Of UserDataUptimeLimitter) From {Group("Support"), Group("Sales")})
        ' The process user's name varies by machine, so the expected list is sorted in the same
        ' current-culture order rather than written out.
        Dim expected = {"TEST\asmith", "TEST\jdoe", "TEST\" & UserName}.OrderBy(Function(s) s, StringComparer.CurrentCulture)
        Assert.Equal(expected, users.Select(Function(u) u.FullName))
        Assert.Equal(DomainSid & "1102", users(0).SID)
        Assert.Equal("CN=Anna Smith,OU=Staff,DC=test,DC=local", users(0).DistinguishedName)
        ' The group Sales in Support is not a user: only Support's own users are listed.
        Dim supportUsers = Layer.GetADGroupUsers(New List(Of UserDataUptimeLimitter) From {Group("Support")})
        Assert.Equal({"TEST\asmith", "TEST\" & UserName}.OrderBy(Function(s) s, StringComparer.CurrentCulture), supportUsers.Select(Function(u) u.FullName))
    End Sub

    <Fact>
    Public Sub Without_a_domain_nothing_is_found_until_SignalADError_finds_it_again()
        Dim support = Group("Support")
        ' No file has this name, so the directory loads as Nothing and there is no domain.
        Environment.SetEnvironmentVariable("AD_DIRECTORY_FILE", DirectoryFile & ".missing")
        Try
            WaitForDomain(False)
            Assert.Empty(Layer.GetAllADUserGroup())
            Assert.Empty(Layer.GetADGroupUsers(New List(Of UserDataUptimeLimitter) From {support}))
            Assert.Empty(ActiveDirectory_CLS.UsersADLib.GetADUsers())
            ' UseDefault marks the missing domain, unlike the False given for an unknown SID while
            ' a domain is present.
            Assert.Equal(TriState.UseDefault, ActiveDirectory_CLS.UsersADLib.IsInGroup(CurrentSid, DomainSid & "1202"))
            Assert.Null(ActiveDirectory_CLS.UsersADLib.GetNewUserDataBySID(CurrentSid))
            Assert.Equal("", ActiveDirectory_CLS.GetCurrentUserSID())
        Finally
            ' Restoring the file and waiting for the domain in the Finally keeps later tests
            ' working even when an assert above fails.
            TestDirectory.Use()
            WaitForDomain(True)
        End Try
    End Sub

    <Fact>
    Public Sub GetAllOUs_lists_the_OUs_under_the_domain_root()
        ' The expected order is the file's order, not alphabetical.
        Assert.Equal({"Staff", "Computers"}, ActiveDirectory_CLS.GetAllOUs())
    End Sub

    <Fact>
    Public Sub GetADUsers_lists_all_users_sorted()
        Dim users = ActiveDirectory_CLS.UsersADLib.GetADUsers()
        ' Users with a given name in the file are named by given name and surname, as John Doe is.
        Assert.Equal({"Administrator", "Anna Smith", "John Doe", "Zoe Current"}, users.Select(Function(u) u.FullName))
        Assert.Equal(DomainSid & "1101", users(2).SID)
        Assert.False(String.IsNullOrEmpty(users(2).ObjectGUID))
        ' The GUID must match across calls; the directory file derives it from the distinguished
        ' name, so it does not change between loads.
        Assert.Equal(users(2).ObjectGUID, ActiveDirectory_CLS.UsersADLib.GetADUsers()(2).ObjectGUID)
    End Sub

    <Fact>
    Public Sub GetFullNameBySID_gives_the_name_or_empty_for_an_unknown_SID()
        Assert.Equal("John Doe", ActiveDirectory_CLS.UsersADLib.GetFullNameBySID(DomainSid & "1101"))
        Assert.Equal("", ActiveDirectory_CLS.UsersADLib.GetFullNameBySID(DomainSid & "9999"))
    End Sub

    <Fact>
    Public Sub GetGroupsNamesOfUser_lists_the_direct_groups()
        Assert.Equal("Sales\" & DomainSid & "1201" & vbNewLine & "Support\" & DomainSid & "1202" & vbNewLine,
                     ActiveDirectory_CLS.UsersADLib.GetGroupsNamesOfUser(DomainSid & "1102"))
        Assert.Equal("", ActiveDirectory_CLS.UsersADLib.GetGroupsNamesOfUser(DomainSid & "9999"))
    End Sub

    <Fact>
    Public Sub IsInGroup_answers_for_direct_members_only()
        Assert.Equal(TriState.True, ActiveDirectory_CLS.UsersADLib.IsInGroup(DomainSid & "1101", DomainSid & "1201"))
        ' jdoe is in Support only through the group Sales.
        Assert.Equal(TriState.False, ActiveDirectory_CLS.UsersADLib.IsInGroup(DomainSid & "1101", DomainSid & "1202"))
        Assert.Equal(TriState.False, ActiveDirectory_CLS.UsersADLib.IsInGroup(DomainSid & "9999", DomainSid & "1202"))
        Using context As New PrincipalContext(ContextType.Domain, "test.local")
            Dim user = UserPrincipal.FindByIdentity(context, IdentityType.Sid, CurrentSid)
            ' The UserPrincipal overload answers with a Boolean; the process user is a direct
            ' member of Support but not of Sales.
            Assert.True(ActiveDirectory_CLS.UsersADLib.IsInGroup(user, DomainSid & "1202"))
            Assert.False(ActiveDirectory_CLS.UsersADLib.IsInGroup(user, DomainSid & "1201"))
        End Using
    End Sub

    <Fact>
    Public Sub GetNewUserDataBySID_describes_the_user_or_gives_Nothing()
        Dim user = ActiveDirectory_CLS.UsersADLib.GetNewUserDataBySID(DomainSid & "1102")
        Assert.Equal("Anna Smith (CN=Anna Smith,OU=Staff,DC=test,DC=local)", user.ToString())
        Assert.Equal(DomainSid & "1102", user.SID)
        Assert.False(user.IsGroup)
        ' GetADUsers()(1) is Anna Smith, so both calls must give the same GUID for her.
        Assert.Equal(ActiveDirectory_CLS.UsersADLib.GetADUsers()(1).ObjectGUID, user.ObjectGUID)
        ' A group's SID gives Nothing, since only users are described.
        Assert.Null(ActiveDirectory_CLS.UsersADLib.GetNewUserDataBySID(DomainSid & "1201"))
    End Sub

    <Fact>
    Public Sub GetCurrentUserSID_is_the_SID_of_this_process_user()
        Assert.Equal(CurrentSid, ActiveDirectory_CLS.GetCurrentUserSID())
    End Sub

    <Fact>
    Public Sub The_hashes_of_this_computer_s_groups_answer_an_adgroup_filter()
        ' The test directory must hold a computer named like this machine that is a member of
        ' Workstations.
        Dim hashes = ActiveDirectory_CLS.GetAllGroupNamesHashs(Environment.MachineName)
        ' The DN after the @adgroup: marker may follow other text and carry spaces around its
        ' parts and still match.
        Assert.True(ActiveDirectory_CLS.IsInADGroup(hashes, "PC list @adgroup: CN=Workstations , OU=Computers,  DC=test,DC=local"))
        Assert.False(ActiveDirectory_CLS.IsInADGroup(hashes, "@adgroup:CN=Sales,OU=Staff,DC=test,DC=local"))
        ' Without the @adgroup: marker, even the right DN does not match.
        Assert.False(ActiveDirectory_CLS.IsInADGroup(hashes, "CN=Workstations,OU=Computers,DC=test,DC=local"))
        Assert.False(ActiveDirectory_CLS.IsInADGroup({}, "@adgroup:CN=Workstations,OU=Computers,DC=test,DC=local"))
    End Sub

    <Fact>
    Public Sub Get_hash_forStringArray_hashes_the_joined_strings()
        Dim latin1 = Text.Encoding.GetEncoding("iso-8859-1")
        ' The expected value is the SHA-1 of the joined text, with each hash byte read back as one
        ' Latin-1 character.
        Dim expected = latin1.GetString(SHA1.Create().ComputeHash(latin1.GetBytes("abc")))
        Assert.Equal(expected, ActiveDirectory_CLS.Get_hash_forStringArray({"a", "bc"}))
        ' An empty array gives an empty string, not the hash of no text.
        Assert.Equal("", ActiveDirectory_CLS.Get_hash_forStringArray({}))
    End Sub
End Class
