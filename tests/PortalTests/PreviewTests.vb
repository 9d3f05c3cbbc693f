Imports Xunit

Public Class PreviewTests
    <Fact>
    Public Sub PreviewShowsAmountsAndTotalAndTheOrderComesBackToBeSaved()
        Dim browser As New Browser()
        browser.LogIn("viewer", "pass")
        ' Button1 shows the preview with an amount per row, for example 2 × 3.00 = 6.00 and 3 ×
        ' 12.75 = 38.25, giving a total of 44.25.
        browser.Press("Button1", Browser.Qty(0), "2", Browser.Qty(1), "", Browser.Qty(2), "3")
        Assert.Equal({"IT2|RYE LOAF|PACK|3.00|2|6.00", "IT1|PLAIN LOAF|PACK|2.50|0|0.00", "IT3|CREAM BUN|BOX|12.75|3|38.25"}, browser.Rows("GridView1"))
        Assert.Equal("44.25", browser.Value("lblTotal"))

        ' Back restores the quantities that were entered. The emptied quantity is then saved as 0.
        browser.Press("btnBack")
        Assert.Equal({"IT2|RYE LOAF|PACK|3.00|2", "IT1|PLAIN LOAF|PACK|2.50|0", "IT3|CREAM BUN|BOX|12.75|3"}, browser.Rows())
        browser.Press("btnSave")
        Dim orderNo = browser.Value("txtFind")
        Assert.Equal({"IT1|0", "IT2|2", "IT3|3"}, Browser.Query("SELECT ItemCode, Quantity FROM Inst_Order_Detail WHERE OrderNo = " & orderNo & " ORDER BY ItemCode"))
    End Sub
End Class
