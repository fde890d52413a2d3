''' <summary>
''' Example.exe PICTURE PNG: lists the extensions that the plug-ins in spi\ read, then decodes
''' PICTURE through the matching plug-in and saves it as PNG.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim spi As New OzSPI.OzSpi("spi")
        If spi.CorrespondingType Is Nothing Then
            Console.WriteLine("No extensions: no plug-ins found.")
        Else
            Console.WriteLine(String.Join(" ", spi.CorrespondingType))
        End If
        Dim picture As Bitmap = spi.GetPicture(args(0))
        If picture Is Nothing Then
            Console.WriteLine("The picture could not be read.")
        Else
            picture.Save(args(1), Imaging.ImageFormat.Png)
        End If
    End Sub
End Module
