''' <summary>
''' Logins added to UserPocoes through BL, on PostgreSQL.
''' </summary>
Public Class DatabaseTests
    Private ReadOnly Layer As New BL

    <Fact>
    Public Sub AddUserToDB_adds_a_login_once_whatever_its_case()
        ' Logins from earlier runs are deleted first, so the expected list holds only this run's
        ' rows.
        DeleteLogins("DBTEST\")
        Layer.AddUserToDB("DBTEST\jdoe", ConnectionString)
        ' This name differs from the first only in case, so no second row is expected.
        Layer.AddUserToDB("dbtest\JDOE", ConnectionString)
        Layer.AddUserToDB("DBTEST\asmith", ConnectionString)
        Assert.Equal({"DBTEST\asmith", "DBTEST\jdoe"}, Logins("DBTEST\"))
    End Sub

    <Fact>
    Public Sub AddUserToDB_fails_when_the_database_cannot_be_reached()
        Assert.ThrowsAny(Of Exception)(Sub() Layer.AddUserToDB("DBTEST\jdoe", ConnectionString.Replace("Database=", "Database=missing_")))
    End Sub

    <Fact>
    Public Sub CheckDBConnection_fails_when_the_database_cannot_be_reached()
        Assert.ThrowsAny(Of Exception)(Sub() Layer.CheckDBConnection(ConnectionString.Replace("Database=", "Database=missing_")))
        ' The unchanged string still passes, so the failure above comes from the database name
        ' alone.
        Layer.CheckDBConnection(ConnectionString)
    End Sub
End Class
