Imports Xunit

Public Class DispatchTests
    ''' <summary>
    ''' Dispatch login posts a Unit along with the user name and password. The defaults are "pass"
    ''' and "Unit A".
    ''' </summary>
    Private Shared Function LogIn(user As String, Optional password As String = "pass", Optional unit As String = "Unit A") As Browser
        Dim browser As New Browser()
        browser.Open("Login.aspx")
        browser.Press("btnlogin", "UserName", user, "pwd", password, "Unit", unit)
        Return browser
    End Function

    <Fact>
    Public Sub DispatchLoginListsTodaysSectorsOfTheUnitAndRefusesAWrongPassword()
        Assert.Equal({"Downtown--SEC1", "Harbour--SEC2"}, LogIn("clerk").Options("CMB_Sector"))
        Assert.Contains("Wrong UserID or Password.", LogIn("clerk", "wrong").Page)
    End Sub

    <Fact>
    Public Sub ChoosingASectorFillsSalesmanDriverAndParentDocuments()
        Dim browser = LogIn("clerk")
        ' With no button, this is the post a changed sector list makes on its own.
        browser.Press("", "CMB_Sector", "Harbour--SEC2")
        Assert.Equal("Sara Seller--S002", browser.Value("TXT_Salesman"))
        Assert.Equal("Dora Driver--D002", browser.Value("Txt_Driver"))
        Assert.Equal({"PD3"}, browser.Options("CMB_ParentDoc"))
    End Sub

    <Fact>
    Public Sub ChoosingAParentDocumentFillsItsSalesmanAndDriver()
        Dim browser = LogIn("clerk")
        browser.Press("Button1")
        Assert.Equal({"PD1", "PD2"}, browser.Options("CMB_ParentDoc"))
        browser.Press("", "CMB_ParentDoc", "PD2")
        ' Choosing PD2 and then PD1 checks that the fields follow the latest choice.
        browser.Press("", "CMB_ParentDoc", "PD1")
        Assert.Equal("Sam Seller--S001", browser.Value("TXT_Salesman"))
        Assert.Equal("Dan Driver--D001", browser.Value("Txt_Driver"))
    End Sub

    <Fact>
    Public Sub AnOrdinaryLoginGoesBackOneDayAndOnlyAManagerLoginTwo()
        ' Dates are counted back from the day the test runs, in yyyy-MM-dd form.
        Dim twoDaysBack = Date.Today.AddDays(-2).ToString("yyyy-MM-dd")
        Dim clerk = LogIn("clerk")
        clerk.Press("Button2")
        clerk.Press("BTN_SETDATE", "C_Date", twoDaysBack)
        Assert.Equal({"Downtown--SEC1", "Harbour--SEC2"}, clerk.Options("CMB_Sector"))
        ' Two days back, the clerk's list still shows the current sectors. One day back, the list
        ' changes. So the clerk's date only moves by one day.
        clerk.Press("BTN_SETDATE", "C_Date", Date.Today.AddDays(-1).ToString("yyyy-MM-dd"))
        Assert.Equal({"Downtown--SEC1"}, clerk.Options("CMB_Sector"))
        Dim manager = LogIn("mgrone")
        manager.Press("Button2")
        manager.Press("BTN_SETDATE", "C_Date", twoDaysBack)
        Assert.Equal({"Harbour--SEC2"}, manager.Options("CMB_Sector"))
        ' The manager's date is accepted and shown in the login label.
        Assert.Contains("Date: " & twoDaysBack, manager.Value("lbl_lOGIN"))
    End Sub

    <Fact>
    Public Sub DetailReturnUnsoldAndTrayLedgerShowTheSelectionAndComeBack()
        ' Each button starts from a fresh login so that nothing carries over between them.
        For Each button In {"BTN_Detail", "BTN_RetnUnsold", "BTN_TrayLedger"}
            Dim browser = LogIn("clerk")
            browser.Press("", "CMB_Sector", "Harbour--SEC2")
            browser.Press(button)
            Assert.Equal({"Harbour--SEC2", "Unit A", "clerk"}, {browser.Value("lblSector"), browser.Value("lblUnit"), browser.Value("lblUser")})
            browser.Press("btnBack")
            Assert.Equal({"Downtown--SEC1", "Harbour--SEC2"}, browser.Options("CMB_Sector"))
        Next
    End Sub

    <Fact>
    Public Sub ReturnUnsoldIsRefusedOnceTheDsrIsPrintedExceptToAManager()
        Dim clerk = LogIn("clerk", unit:="Unit B")
        clerk.Press("Button1")
        ' In Unit B the clerk is refused, and no sector label is shown.
        Assert.Contains("Return Unsold has been already processed or DSR has been generated", clerk.Press("BTN_RetnUnsold"))
        Assert.Equal("", clerk.Value("lblSector"))
        Dim manager = LogIn("mgrone", unit:="Unit B")
        manager.Press("Button1")
        manager.Press("BTN_RetnUnsold")
        Assert.Equal("Hills--SEC9", manager.Value("lblSector"))
    End Sub

    <Fact>
    Public Sub BackReachesTheLoginAndExitClosesTheWindow()
        Dim browser = LogIn("clerk")
        Assert.Contains("window.close()", browser.Press("BTN_Exit"))
        ' BTN_BACK is posted from the form of the page that Exit returned.
        Assert.Contains("Dispatch Login", browser.Press("BTN_BACK"))
    End Sub
End Class
