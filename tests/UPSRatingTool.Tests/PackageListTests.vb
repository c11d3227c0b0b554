''' <summary>
''' Checks that RatingRecord's package list works on copies: a package added, read or given as a
''' replacement keeps the value it had at that call, whatever is later done to the caller's object.
''' It also pins the edge cases: Nothing and an index past the end give False, and a read or removal
''' outside the list gives a zero-weight package and leaves the count unchanged.
''' </summary>
Public Class PackageListTests

    <Fact>
    Public Sub PackagesAreAddedReadReplacedAndRemovedAsCopies()
        Dim record As New RatingRecord
        Dim first As New Package With {.Weight = 5}
        Assert.True(record.AddPackageToShipment(first))
        first.Weight = 9
        Assert.Equal(5.0, record.GetPackageFromShipment(0).Weight)

        record.GetPackageFromShipment(0).Weight = 7
        Assert.Equal(5.0, record.GetPackageFromShipment(0).Weight)

        Assert.True(record.AddPackageToShipment(New Package With {.Weight = 2}))
        Assert.False(record.AddPackageToShipment(Nothing))
        Assert.Equal(2, record.GetPackageCountInShipment)

        Dim replacement As New Package With {.Weight = 3}
        Assert.True(record.UpdatePackageInShipment(1, replacement))
        replacement.Weight = 4
        Assert.Equal(3.0, record.GetPackageFromShipment(1).Weight)
        Assert.False(record.UpdatePackageInShipment(2, replacement))
        Assert.False(record.UpdatePackageInShipment(0, Nothing))

        Assert.Equal(0.0, record.GetPackageFromShipment(5).Weight)
        Assert.Equal(0.0, record.RemovePackageFromShipment(-1).Weight)
        Assert.Equal(2, record.GetPackageCountInShipment)

        Assert.Equal(5.0, record.RemovePackageFromShipment(0).Weight)
        Assert.Equal(1, record.GetPackageCountInShipment)
        Assert.Equal(3.0, record.GetPackageFromShipment(0).Weight)

        record.RemoveAllPackagesFromShipment()
        Assert.Equal(0, record.GetPackageCountInShipment)
    End Sub

End Class
