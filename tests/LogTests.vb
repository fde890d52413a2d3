Public Class LogTests
    <Fact>
    Public Sub LogOutReplacesErrLogWithTheExceptionInCodePage932()
        Dim spi As New OzSpi("no such folder")
        spi._LogOut(New Exception("first error"))
        spi._LogOut(New Exception("読めない画像"))
        Assert.Contains("System.Exception: 読めない画像", ReadErrLog())
        Assert.DoesNotContain("first error", ReadErrLog())
    End Sub
End Class
