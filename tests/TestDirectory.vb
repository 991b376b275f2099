Imports System.IO
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The directory file and the database that the tests run on.
''' </summary>
Module TestDirectory
    ''' <summary>
    ''' Each directory entry appends its own relative ID to this prefix, for example 1101 for jdoe.
    ''' </summary>
    Public Const DomainSid As String = "S-1-5-21-100-200-300-"
    ''' <summary>
    ''' The signed-in user's name is written into the directory as a Staff member of Support, so
    ''' code looking up the current user finds it.
    ''' </summary>
    Public ReadOnly Property UserName As String = Environment.UserName
    Public ReadOnly Property DirectoryFile As String = Path.Combine(Path.GetTempPath(), "security-tests-directory.txt")
    ''' <summary>
    ''' The SECURITY_DB environment variable, when set, replaces the default local PostgreSQL
    ''' connection.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String = If(Environment.GetEnvironmentVariable("SECURITY_DB"), "Host=localhost;Port=55432;Username=postgres;Database=security")

    ''' <summary>
    ''' Writes the directory file and names it; this computer is in Workstations, and
    ''' Support holds the group Sales beside its users.
    ''' </summary>
    Public Sub Use()
        ' Each row starts with its kind; user, group and computer rows give name, OU and SID, user
        ' rows then first and last name, and member rows give the group then its member, which may
        ' itself be a group, as Sales is inside Support.
        File.WriteAllLines(DirectoryFile, {
            "domain;test.local;TEST",
            "ou;Staff", "ou;Computers",
            "user;Administrator;Staff;" & DomainSid & "500",
            "user;jdoe;Staff;" & DomainSid & "1101;John;Doe",
            "user;asmith;Staff;" & DomainSid & "1102;Anna;Smith",
            "user;" & UserName & ";Staff;" & DomainSid & "1103;Zoe;Current",
            "group;Sales;Staff;" & DomainSid & "1201",
            "group;Support;Staff;" & DomainSid & "1202",
            "group;Workstations;Computers;" & DomainSid & "1203",
            "computer;" & Environment.MachineName & ";Computers;" & DomainSid & "1301",
            "member;Sales;jdoe", "member;Sales;asmith",
            "member;Support;asmith", "member;Support;" & UserName, "member;Support;Sales",
            "member;Workstations;" & Environment.MachineName})
        ' The variable is set only after the file is fully written, so anything reading it sees
        ' the complete directory.
        Environment.SetEnvironmentVariable("AD_DIRECTORY_FILE", DirectoryFile)
    End Sub

    Public Function Group(name As String) As UserDataUptimeLimitter
        ' Single throws when no group, or more than one, has that name.
        Return ActiveDirectory_CLS.UsersADLib.GetAllADGroups().Single(Function(g) g.FullName = name)
    End Function

    ''' <summary>
    ''' Waits until the domain look-up, after SignalADError, answers found.
    ''' </summary>
    Public Sub WaitForDomain(found As Boolean)
        ActiveDirectory_CLS.SignalADError()
        ' Polls every 100 ms for at most 20 seconds; the assertion after the loop turns a timeout
        ' into a test failure.
        Dim until = DateTime.UtcNow.AddSeconds(20)
        Do Until ActiveDirectory_CLS.isDomainFound = found OrElse DateTime.UtcNow > until
            Threading.Thread.Sleep(100)
        Loop
        Assert.Equal(found, ActiveDirectory_CLS.isDomainFound)
    End Sub

    ''' <summary>
    ''' The logins of UserPocoes that start with prefix, ignoring case, sorted.
    ''' </summary>
    Public Function Logins(prefix As String) As String()
        Dim result As New List(Of String)
        ' position returning 1 means the prefix starts the login, and applying upper to both sides
        ' makes the match ignore case; the prefix is passed as a parameter, not joined into the
        ' SQL.
        Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand("SELECT LoginName FROM UserPocoes WHERE position(upper(@prefix) in upper(LoginName)) = 1 ORDER BY LoginName", con)
            cmd.Parameters.AddWithValue("prefix", prefix)
            con.Open()
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(reader.GetString(0))
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function

    Public Sub DeleteLogins(prefix As String)
        ' Uses the same match as Logins, so it deletes exactly the rows Logins would return.
        Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand("DELETE FROM UserPocoes WHERE position(upper(@prefix) in upper(LoginName)) = 1", con)
            cmd.Parameters.AddWithValue("prefix", prefix)
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
