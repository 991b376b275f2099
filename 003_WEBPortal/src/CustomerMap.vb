' Entity Framework mapping linking UserPoco to its PCs.
Imports System.Data.Entity.ModelConfiguration
Imports System.ComponentModel.DataAnnotations.Schema

Public Class CustomerMap
    Inherits EntityTypeConfiguration(Of UserPoco)

    Public Sub New()
        MyBase.New()

        ' PCs require a user through UserId, and deleting the user deletes them.
        Me.HasMany(Function(m) m.PCs).WithRequired(Function(m2) m2.User).HasForeignKey(Function(m) m.UserId).WillCascadeOnDelete()
    End Sub
End Class
