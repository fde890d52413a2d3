Public Class LogTests
    <Fact>
    Public Sub LogOutWritesTheExceptionToErrLogInCodePage932()
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Err.log")
        Call New OzSpi("no such folder")._LogOut(New Exception("読めない画像"))
        Assert.Contains("System.Exception: 読めない画像", Text.Encoding.GetEncoding(932).GetString(File.ReadAllBytes(log)))
    End Sub
End Class
