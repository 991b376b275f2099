<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ConnectionStringLabel = New System.Windows.Forms.Label()
        Me.ConnectionStringTextBox = New System.Windows.Forms.TextBox()
        Me.GroupsCheckedListBox = New System.Windows.Forms.CheckedListBox()
        Me.ListUsersButton = New System.Windows.Forms.Button()
        Me.UsersListBox = New System.Windows.Forms.ListBox()
        Me.AddUsersButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ConnectionStringLabel
        '
        Me.ConnectionStringLabel.AutoSize = True
        Me.ConnectionStringLabel.Location = New System.Drawing.Point(12, 15)
        Me.ConnectionStringLabel.Name = "ConnectionStringLabel"
        Me.ConnectionStringLabel.Text = "Connection string:"
        '
        'ConnectionStringTextBox
        '
        Me.ConnectionStringTextBox.Location = New System.Drawing.Point(120, 12)
        Me.ConnectionStringTextBox.Name = "ConnectionStringTextBox"
        Me.ConnectionStringTextBox.Size = New System.Drawing.Size(552, 20)
        '
        'GroupsCheckedListBox
        '
        Me.GroupsCheckedListBox.CheckOnClick = True
        Me.GroupsCheckedListBox.Location = New System.Drawing.Point(12, 44)
        Me.GroupsCheckedListBox.Name = "GroupsCheckedListBox"
        Me.GroupsCheckedListBox.Size = New System.Drawing.Size(320, 304)
        '
        'ListUsersButton
        '
        Me.ListUsersButton.Location = New System.Drawing.Point(12, 360)
        Me.ListUsersButton.Name = "ListUsersButton"
        Me.ListUsersButton.Size = New System.Drawing.Size(320, 28)
        Me.ListUsersButton.Text = "List users of the checked groups"
        '
        'UsersListBox
        '
        Me.UsersListBox.Location = New System.Drawing.Point(352, 44)
        Me.UsersListBox.Name = "UsersListBox"
        Me.UsersListBox.Size = New System.Drawing.Size(320, 304)
        '
        'AddUsersButton
        '
        Me.AddUsersButton.Location = New System.Drawing.Point(352, 360)
        Me.AddUsersButton.Name = "AddUsersButton"
        Me.AddUsersButton.Size = New System.Drawing.Size(320, 28)
        Me.AddUsersButton.Text = "Add the users to the database"
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(684, 400)
        Me.Controls.Add(Me.ConnectionStringLabel)
        Me.Controls.Add(Me.ConnectionStringTextBox)
        Me.Controls.Add(Me.GroupsCheckedListBox)
        Me.Controls.Add(Me.ListUsersButton)
        Me.Controls.Add(Me.UsersListBox)
        Me.Controls.Add(Me.AddUsersButton)
        Me.Name = "MainForm"
        Me.Text = "Security"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents ConnectionStringLabel As System.Windows.Forms.Label
    Friend WithEvents ConnectionStringTextBox As System.Windows.Forms.TextBox
    Friend WithEvents GroupsCheckedListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents ListUsersButton As System.Windows.Forms.Button
    Friend WithEvents UsersListBox As System.Windows.Forms.ListBox
    Friend WithEvents AddUsersButton As System.Windows.Forms.Button
End Class
