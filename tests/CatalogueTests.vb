Public Class CatalogueTests
    <Fact>
    Public Sub CorrespondingTypeListsTheExtensionsOfThePlugIns()
        Assert.Equal({".bmp", ".dib"}, New OzSpi("spi").CorrespondingType)
    End Sub

    <Fact>
    Public Sub CorrespondingTypeIsNothingForAMissingFolder()
        Assert.Null(New OzSpi("no such folder").CorrespondingType)
    End Sub

    ''' <summary>
    ''' rules\a.spi, found first, reads " *.BMP;*.*;;" and refuses every picture; rules\sub\b.spi
    ''' reads "*.bmp;*.dib"; rules\sub\c.spi reports "00AM" and reads "*.gif".
    ''' </summary>
    <Fact>
    Public Sub CatalogueCountsOnly00INPlugInsAndTheFirstFoundKeepsAnExtension()
        Dim spi As New OzSpi("rules")
        Assert.Equal({".bmp", ".bmp", ".dib"}, spi.CorrespondingType)
        Assert.Null(spi.GetPicture(WriteBmp("kept.bmp", 1, 24, {New Byte(2) {}})))
    End Sub
End Class
