Imports System.Data.Common
Imports System.Data.Entity

''' <summary>
''' The portal's database, mapped by CustomerMap and PCMap.
''' </summary>
Public Class PortalContext
    Inherits DbContext

    Public Sub New(connection As DbConnection)
        ' True hands the connection to the context, so disposing the context also disposes the
        ' connection.
        MyBase.New(connection, True)
    End Sub

    Public Property Users As DbSet(Of UserPoco)
    Public Property PCs As DbSet(Of PcPoco)

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Both mappings must be registered here, since the model is built from them on first use.
        modelBuilder.Configurations.Add(New CustomerMap())
        modelBuilder.Configurations.Add(New PCMap())
    End Sub
End Class
