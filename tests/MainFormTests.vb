''' <summary>
''' The program's main window, under Xvfb, on the tests' directory file and database.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' The constructor runs before every test, so each one starts from a freshly written directory
    ''' file that the environment variable points at.
    ''' </summary>
    Public Sub New()
        TestDirectory.Use()
    End Sub

    <Fact>
    Public Sub The_window_lists_groups_and_users_and_adds_their_logins()
        ' Removing leftover TEST\ logins first keeps the final comparison from depending on
        ' earlier runs against the same database.
        DeleteLogins("TEST\")
        ' Clearing the flag lets the assertion after Show prove that opening the window sets it.
        Global.My.MySettings.Default.updated = False
        Using form As New MainForm
            form.Show()
            Assert.True(Global.My.MySettings.Default.updated)
            Assert.Equal({"Sales", "Support", "Workstations"}, form.GroupsCheckedListBox.Items.Cast(Of UserDataUptimeLimitter).Select(Function(g) g.FullName))

            form.ConnectionStringTextBox.Text = ConnectionString
            ' Only the text box is set here, so the assertion checks that editing it writes the
            ' connection string to the settings.
            Assert.Equal(ConnectionString, Global.My.MySettings.Default.ConnectionString)
            ' Items 0 and 1 are Sales and Support, and asmith belongs to both, yet the expected
            ' list names each user once.
            form.GroupsCheckedListBox.SetItemChecked(0, True)
            form.GroupsCheckedListBox.SetItemChecked(1, True)
            form.ListUsersButton.PerformClick()
            Dim expected = {"TEST\asmith", "TEST\jdoe", "TEST\" & UserName}.OrderBy(Function(s) s, StringComparer.CurrentCulture).ToArray()
            Assert.Equal(expected, form.UsersListBox.Items.Cast(Of UserDataUptimeLimitter).Select(Function(u) u.FullName))

            form.AddUsersButton.PerformClick()
            ' The second click must not add the same logins again.
            form.AddUsersButton.PerformClick()
            ' Logins returns the database's ordering, which is compared in ordinal order, while
            ' the list box is expected in current-culture order.
            Assert.Equal(expected.OrderBy(Function(s) s, StringComparer.Ordinal), Logins("TEST\"))
        End Using
    End Sub
End Class
