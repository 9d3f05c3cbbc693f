' The order's preview: what the demand page's Button1 hands on in the session, with each line's
' amount and the total, and the way back to the order.
Public Class InvoiceReportNew
    Inherits System.Web.UI.Page
    Protected WithEvents form1 As HtmlForm
    Protected WithEvents lblOrderNo, lblOrderDate, lblDeliveryDate, lblCompany, lblStation, lblUser, lblTotal As Label
    Protected WithEvents GridView1 As GridView
    Protected WithEvents btnBack As Button

    ''' <summary>
    ''' The header labels come from the session keys that the demand page's Button1 fills.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblOrderNo.Text = CType(Session("OrderNum"), String)
        lblOrderDate.Text = CType(Session("orderdate"), String)
        lblDeliveryDate.Text = CType(Session("deliverydate"), String)
        lblCompany.Text = CType(Session("company"), String)
        lblStation.Text = CType(Session("station"), String)
        lblUser.Text = CType(Session("usr"), String)
        Dim lines As New DataTable
        lines.Columns.Add("ItemCode")
        lines.Columns.Add("ItemName")
        lines.Columns.Add("SKU")
        lines.Columns.Add("Price", GetType(Decimal))
        lines.Columns.Add("Quantity", GetType(Integer))
        lines.Columns.Add("Amount", GetType(Decimal))
        Dim total As Decimal = 0
        ' Session("Grid") must be set. Empty pieces, such as the one after the final ';', are
        ' skipped.
        For Each line As String In CType(Session("Grid"), String).Split(";"c)
            If line = "" Then Continue For
            Dim parts() As String = line.Split(","c)
            ' Amount is price times quantity: "A1,BREAD,PCS,12.50,3" gives 37.50, and lblTotal
            ' shows the sum with two decimals.
            Dim amount As Decimal = CDec(parts(3)) * CInt(parts(4))
            lines.Rows.Add(parts(0), parts(1), parts(2), parts(3), parts(4), amount)
            total += amount
        Next
        GridView1.DataSource = lines
        GridView1.DataBind()
        lblTotal.Text = total.ToString("N2")
    End Sub

    ''' <summary>
    ''' Returns with ComingFrom=SaleOrder and the order, station and user encrypted, so the demand
    ''' page rebuilds its grid from Session("Grid").
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' The demand page's Page_Load reads Session("ONum") before the query string.
        Session("ONum") = Session("OrderNum")
        Server.Transfer("CustomerDemandNew.aspx?ComingFrom=SaleOrder&ONum=" + Encrypt(CType(Session("OrderNum"), String), QueryKey) + "&STN=" + Encrypt(CType(Session("station"), String), QueryKey) + "&USR=" + Encrypt(CType(Session("usr"), String), QueryKey), True)
    End Sub
End Class
