''' <summary>
''' The comparers, ToString and ID of UserDataUptimeLimitter.
''' </summary>
Public Class UserDataUptimeLimitterTests

    <Fact>
    Public Sub The_comparers_sort_by_FullName_ascending_and_descending()
        ' In ordinal order, capitals come first and would give Bob, Carl, anna, so the expected
        ' anna, Bob, Carl shows the comparers use a different ordering.
        Dim list = {"Bob", "anna", "Carl"}.Select(Function(n) New UserDataUptimeLimitter With {.FullName = n}).ToList()
        list.Sort(New UserDataUptimeLimitter.ASC_UserDataComparer())
        Assert.Equal({"anna", "Bob", "Carl"}, list.Select(Function(u) u.FullName))
        ' The descending comparer must give exactly the reverse of the ascending order.
        list.Sort(New UserDataUptimeLimitter.DEC_UserDataComparer())
        Assert.Equal({"Carl", "Bob", "anna"}, list.Select(Function(u) u.FullName))
    End Sub

    <Fact>
    Public Sub ToString_gives_the_name_and_distinguished_name()
        Dim user As New UserDataUptimeLimitter With {.FullName = "John Doe", .DistinguishedName = "CN=John Doe,DC=test"}
        Assert.Equal("John Doe (CN=John Doe,DC=test)", user.ToString())
    End Sub

    <Fact>
    Public Sub The_ID_is_never_empty()
        Assert.Equal("id-1", New UserDataUptimeLimitter("id-1").ID)
        ' Both a missing ID and an empty one are replaced by a GUID.
        For Each user In {New UserDataUptimeLimitter(), New UserDataUptimeLimitter("")}
            Assert.True(Guid.TryParse(user.ID, Nothing))
        Next
        ' Two new instances must get different generated IDs.
        Assert.NotEqual(New UserDataUptimeLimitter().ID, New UserDataUptimeLimitter().ID)
    End Sub
End Class
