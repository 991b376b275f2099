Imports System.Data.Entity.Infrastructure

''' <summary>
''' The portal's context on Effort, with the rules of CustomerMap.
''' </summary>
Public Class PortalTests
    ''' <summary>
    ''' Each test gets a new class instance and so its own GUID-named persistent Effort database,
    ''' which every Open in that test shares.
    ''' </summary>
    Private ReadOnly Database As String = Guid.NewGuid().ToString()

    Private Function Open() As PortalContext
        Return New PortalContext(Effort.DbConnectionFactory.CreatePersistent(Database))
    End Function

    <Fact>
    Public Sub Deleting_a_user_deletes_its_PCs()
        ' A separate context for each step makes the next step read rows from the store instead of
        ' from this context's tracked objects.
        Using db = Open()
            Dim user As New UserPoco With {.LoginName = "TEST\jdoe"}
            user.PCs.Add(New PcPoco)
            user.PCs.Add(New PcPoco)
            db.Users.Add(user)
            db.SaveChanges()
        End Using
        Using db = Open()
            Dim user = db.Users.Single()
            Assert.Equal(2, db.PCs.Count(Function(pc) pc.UserId = user.Id))
            ' Only the user is removed, so the empty PC table afterwards shows that its PCs are
            ' deleted along with it.
            db.Users.Remove(user)
            db.SaveChanges()
        End Using
        Using db = Open()
            Assert.Empty(db.Users)
            Assert.Empty(db.PCs)
        End Using
    End Sub

    <Fact>
    Public Sub A_PC_needs_its_user()
        Using db = Open()
            ' No user with Id 42 exists, so saving breaks the PC's required link to its user.
            db.PCs.Add(New PcPoco With {.UserId = 42})
            Assert.Throws(Of DbUpdateException)(Sub() db.SaveChanges())
        End Using
    End Sub
End Class
