''' <summary>
''' Writes the files that the tests decode, and reads Err.log, in the test program's folder.
''' </summary>
Module TestFiles
    Function ReadErrLog() As String
        Return Text.Encoding.GetEncoding(932).GetString(File.ReadAllBytes(InFolder("Err.log")))
    End Function

    Function InFolder(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    ''' <summary>
    ''' Rows are given bottom row first, as a BMP file holds them, and padded here to 4 bytes.
    ''' </summary>
    Function WriteBmp(name As String, width As Integer, bitCount As Integer, rows As Byte()(), Optional palette As Byte() = Nothing) As String
        If palette Is Nothing Then palette = {}
        Dim stride As Integer = ((width * bitCount + 31) \ 32) * 4
        Dim file As String = InFolder(name)
        Using writer As New BinaryWriter(IO.File.Create(file))
            writer.Write(New Byte() {AscW("B"c), AscW("M"c)})
            writer.Write(54 + palette.Length + stride * rows.Length)
            writer.Write(0)
            writer.Write(54 + palette.Length)
            For Each value As Integer In {40, width, rows.Length, 1 Or bitCount << 16, 0, stride * rows.Length, 0, 0, palette.Length \ 4, 0}
                writer.Write(value)
            Next
            writer.Write(palette)
            For Each row As Byte() In rows
                writer.Write(row)
                writer.Write(New Byte(stride - row.Length - 1) {})
            Next
        End Using
        Return file
    End Function
End Module
