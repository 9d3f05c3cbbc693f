Imports Xunit

''' <summary>
''' These tests change shared site data, so each one that writes logs in as its own user, and the
''' assembly runs tests one at a time.
''' </summary>
Public Class DemandTests
    <Fact>
    Public Sub FirstLoadListsTheCustomersItemsInSubstituteOrder()
        Dim browser As New Browser()
        browser.LogIn("tuser", "tpass")
        ' Items are not listed by code (IT2 comes before IT1), and every quantity starts at 0. The
        ' second user sees only one item.
        Assert.Equal({"IT2|RYE LOAF|PACK|3.00|0", "IT1|PLAIN LOAF|PACK|2.50|0", "IT3|CREAM BUN|BOX|12.75|0"}, browser.Rows())
        Dim nameless As New Browser()
        nameless.LogIn("nameless", "pass")
        Assert.Equal({"IT1|PLAIN LOAF|PACK|2.50|0"}, nameless.Rows())
    End Sub

    <Fact>
    Public Sub SavingANewDemandStoresItsMasterAndLines()
        Dim browser As New Browser()
        browser.LogIn("saver", "pass")
        ' An emptied quantity is still saved, as a line with quantity 0.
        browser.Press("btnSave", Browser.Qty(0), "4", Browser.Qty(1), "", Browser.Qty(2), "1")
        ' After saving, the new order number is shown in txtFind and is then placed directly into
        ' the queries.
        Dim orderNo = browser.Value("txtFind")
        Assert.NotEqual("", orderNo)
        Assert.Equal({"CL0001|Test Customer|Main Station|saver|0"},
                     Browser.Query("SELECT CardCode, CardName, Station, UserId, Downloaded FROM Inst_Order_Master WHERE OrderNo = " & orderNo))
        ' ORDER BY ItemCode makes the result independent of the grid's order.
        Assert.Equal({"IT1|Pack|2.50|0|CL0001", "IT2|Pack|3.00|4|CL0001", "IT3|Box|12.75|1|CL0001"},
                     Browser.Query("SELECT ItemCode, UoM, Rate, Quantity, CardCode FROM Inst_Order_Detail WHERE OrderNo = " & orderNo & " ORDER BY ItemCode"))
    End Sub

    <Fact>
    Public Sub SavingAFoundOrderUpdatesItsQuantities()
        Dim browser As New Browser()
        browser.LogIn("updater", "pass")
        ' Find loads order 1 first. The save then changes only IT1's quantity, IT2 stays at 2, and
        ' the master's UserId becomes the saving user.
        browser.Press("btnFind", "txtFind", "1")
        browser.Press("btnSave", Browser.Qty(0), "7")
        Assert.Equal({"IT1|7", "IT2|2"}, Browser.Query("SELECT ItemCode, Quantity FROM Inst_Order_Detail WHERE OrderNo = 1 ORDER BY ItemCode"))
        Assert.Equal({"CL0001|Test Customer|Main Station|updater"},
                     Browser.Query("SELECT CardCode, CardName, Station, UserId FROM Inst_Order_Master WHERE OrderNo = 1"))
    End Sub

    <Fact>
    Public Sub FindShowsTheOrderAndADownloadedOrderCannotBeSaved()
        Dim browser As New Browser()
        browser.LogIn("finder", "pass")
        browser.Press("btnFind", "txtFind", "2")
        Assert.Equal({"IT3|CREAM BUN|Box|12.75|5"}, browser.Rows())
        ' The regex requires a disabled attribute after btnSave's name within the same tag.
        Assert.Matches("name=""btnSave""[^>]*disabled", browser.Page)
        Assert.Contains("is now proceed to production", browser.Page)
    End Sub

    <Fact>
    Public Sub TodaysAfternoonOrderOpensOnLoad()
        Dim browser As New Browser()
        browser.LogIn("pender", "pass")
        ' Logging in alone is enough to bring this user's order 3 into txtFind and the grid.
        Assert.Equal("3", browser.Value("txtFind"))
        Assert.Equal({"IT1|PLAIN LOAF|Pack|2.50|6"}, browser.Rows())
    End Sub

    <Fact>
    Public Sub PendingOrderWithoutLinesIsDeleted()
        Dim browser As New Browser()
        browser.LogIn("empty", "pass")
        ' Order 4 is gone right after login, and the grid shows a fresh three-row list.
        Assert.Empty(Browser.Query("SELECT OrderNo FROM Inst_Order_Master WHERE OrderNo = 4"))
        Assert.Equal(3, browser.Rows().Count)
    End Sub

    <Fact>
    Public Sub LogOutReturnsToTheLoginForm()
        Dim browser As New Browser()
        browser.LogIn("tuser", "tpass")
        Assert.Contains("id=""btnlogin""", browser.Press("btnlogout"))
    End Sub
End Class
