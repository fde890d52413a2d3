Imports System.Drawing

Public Class PictureTests
    <Fact>
    Public Sub GetPictureDecodesA24BitPictureWithItsTopRowOnTop()
        ' BMP stores each pixel as blue, green, red, and WriteBmp takes rows bottom first, so
        ' blueRow is the bottom row and redRow the top.
        Dim blueRow As Byte() = {255, 0, 0, 255, 0, 0, 255, 0, 0, 255, 0, 0}, redRow As Byte() = {0, 0, 255, 0, 0, 255, 0, 0, 255, 0, 0, 255}
        Dim picture As Bitmap = New OzSpi("spi").GetPicture(WriteBmp("rows.bmp", 4, 24, {blueRow, redRow}))
        Assert.Equal(New Size(4, 2), picture.Size)
        ' Row 0 of the decoded Bitmap is the top, so it must hold redRow's colour.
        Assert.Equal(Color.Red.ToArgb(), picture.GetPixel(3, 0).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), picture.GetPixel(0, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub GetPictureShowsA32BitPictureWhoseFourthBytesAreZero()
        ' The pixel's bytes are blue 0, green 0, red 255, fourth byte 0, and the assertion expects
        ' opaque red.
        Dim picture As Bitmap = New OzSpi("spi").GetPicture(WriteBmp("opaque.bmp", 1, 32, {New Byte() {0, 0, 255, 0}}))
        Assert.Equal(Color.Red.ToArgb(), picture.GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub GetPictureGivesAn8BitPictureItsPaletteColours()
        ' Each palette entry is blue, green, red, reserved: entry 0 black, 1 blue, 2 orange (red
        ' 255, green 128), and pixel indices 2, 0, 1, 0 pick them.
        Dim file As String = WriteBmp("palette.bmp", 4, 8, {New Byte() {2, 0, 1, 0}}, {0, 0, 0, 0, 255, 0, 0, 0, 0, 128, 255, 0})
        Dim picture As Bitmap = New OzSpi("spi").GetPicture(file)
        Assert.Equal({Color.FromArgb(255, 128, 0), Color.Black, Color.Blue, Color.Black}.Select(Function(c) c.ToArgb()),
                     Enumerable.Range(0, 4).Select(Function(x) picture.GetPixel(x, 0).ToArgb()))
    End Sub

    <Fact>
    Public Sub GetPictureDecodesEveryPixelOfRowsThatAreNotAMultipleOf4Bytes()
        ' Five 3-byte pixels make 15 bytes; the stride is ((5*24+31)\32)*4 = 16, so each row
        ' carries one padding byte.
        Dim redRow As Byte() = {0, 0, 255, 0, 0, 255, 0, 0, 255, 0, 0, 255, 0, 0, 255}
        Dim picture As Bitmap = New OzSpi("spi").GetPicture(WriteBmp("padded.bmp", 5, 24, {redRow, redRow}))
        Assert.All((From y In {0, 1} From x In Enumerable.Range(0, 5) Select picture.GetPixel(x, y).ToArgb()), Sub(c) Assert.Equal(Color.Red.ToArgb(), c))
    End Sub

    <Fact>
    Public Sub GetPictureGivesNothingForAnExtensionNoPlugInReadsOrAFileThatIsNotABitmap()
        Dim spi As New OzSpi("spi")
        Assert.Null(spi.GetPicture(WriteBmp("bitmap.gif", 1, 24, {New Byte(2) {}})))
        File.WriteAllText(InFolder("text.bmp"), "not a picture")
        ' Removing Err.log first shows that the failing call itself writes the message.
        File.Delete(InFolder("Err.log"))
        Assert.Null(spi.GetPicture(InFolder("text.bmp")))
        Assert.Contains("get picture failed.", ReadErrLog())
    End Sub
End Class
