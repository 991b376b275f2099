''' <summary>
''' The main window: directory groups, the users of the checked ones, and their logins added to
''' the portal database of the connection string.
''' </summary>
Public Class MainForm

    Private ReadOnly BusinessLayer As New BL

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Upgrade runs only while the stored flag is still False, so it happens once for fresh
        ' settings and later loads keep the values set since.
        If Not My.Settings.updated Then
            My.Settings.Upgrade()
            My.Settings.updated = True
        End If
        ConnectionStringTextBox.Text = My.Settings.ConnectionString
        GroupsCheckedListBox.Items.AddRange(BusinessLayer.GetAllADUserGroup().ToArray())
    End Sub

    Private Sub ConnectionStringTextBox_TextChanged(sender As Object, e As EventArgs) Handles ConnectionStringTextBox.TextChanged
        ' The text is stored on every keystroke, so AddUsersButton_Click reads whatever the box
        ' holds at that moment.
        My.Settings.ConnectionString = ConnectionStringTextBox.Text
    End Sub

    Private Sub ListUsersButton_Click(sender As Object, e As EventArgs) Handles ListUsersButton.Click
        ' The list's items come from GetAllADUserGroup, so each checked one casts to
        ' UserDataUptimeLimitter.
        Dim groups = GroupsCheckedListBox.CheckedItems.Cast(Of UserDataUptimeLimitter).ToList()
        UsersListBox.Items.Clear()
        UsersListBox.Items.AddRange(BusinessLayer.GetADGroupUsers(groups).ToArray())
    End Sub

    Private Sub AddUsersButton_Click(sender As Object, e As EventArgs) Handles AddUsersButton.Click
        Try
            BusinessLayer.CheckDBConnection(My.Settings.ConnectionString)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text)
            Return
        End Try
        ' Every listed user is added, not only a selected one; per DatabaseTests, a name already
        ' present in any case is not added twice.
        For Each user As UserDataUptimeLimitter In UsersListBox.Items
            BusinessLayer.AddUserToDB(user.FullName, My.Settings.ConnectionString)
        Next
    End Sub
End Class
