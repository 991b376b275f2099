' Entity Framework mapping for PcPoco that adds no rules beyond the conventions.
Imports System.Data.Entity.ModelConfiguration

Public Class PCMap
    Inherits EntityTypeConfiguration(Of PcPoco)

    Public Sub New()
        MyBase.New()

    End Sub
End Class
