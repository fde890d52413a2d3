Public Class CatalogueTests
    <Fact>
    Public Sub CorrespondingTypeListsTheExtensionsOfThePlugIns()
        Assert.Equal({".bmp", ".dib"}, New OzSpi("spi").CorrespondingType)
    End Sub
End Class
