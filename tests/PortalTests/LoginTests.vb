Imports Xunit

Public Class LoginTests
    <Fact>
    Public Sub ValidUserReachesTheDemandPageWithCompanyStationAndUser()
        Dim browser As New Browser()
        browser.LogIn("tuser", "tpass")
        Assert.Equal("Test Customer", browser.Value("login_Company"))
        Assert.Equal("Main Station", browser.Value("login_Station"))
        Assert.Equal("tuser", browser.Value("login_user"))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim browser As New Browser()
        Assert.Contains("Wrong UserID or Password.", browser.LogIn("tuser", "wrong"))
        ' A refused login never reaches the page with the company label.
        Assert.DoesNotContain("login_Company", browser.Page)
    End Sub
End Class
