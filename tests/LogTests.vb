''' <summary>
''' Checks that each _LogOut call overwrites Err.log, so only the latest exception remains, read
''' back in code page 932.
''' </summary>
Public Class LogTests
    <Fact>
    Public Sub LogOutReplacesErrLogWithTheExceptionInCodePage932()
        Dim spi As New OzSpi("no such folder")
        spi._LogOut(New Exception("first error"))
        spi._LogOut(New Exception("読めない画像"))
        Dim log As String = ReadErrLog()
        Assert.Contains("System.Exception: 読めない画像", log)
        Assert.DoesNotContain("first error", log)
    End Sub
End Class
