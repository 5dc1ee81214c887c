Imports Xunit

Public Class ZenravoTests
    <Fact>
    Public Sub MobileLoginAnswersStatusLines()
        Dim s = Site.Zenravo()
        Assert.Contains("""status_code"" = ""300""", s.Text("mb_login.ashx"))
        Assert.Contains("""status_code"" = ""301""", s.Text("mb_login.ashx?user=nobody&pass=x"))
    End Sub
End Class
