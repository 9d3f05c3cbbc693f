<%@ Page Language="C#" AutoEventWireup="false" Inherits="PortalForCustomerDemand.InvoiceReportNew" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Order Preview</title></head>
<body>
    <form id="form1" runat="server">
        <p>Order No: <asp:Label ID="lblOrderNo" runat="server" /> | Order Date: <asp:Label ID="lblOrderDate" runat="server" /> |
           Delivery Date: <asp:Label ID="lblDeliveryDate" runat="server" /></p>
        <p>Company: <asp:Label ID="lblCompany" runat="server" /> | Station: <asp:Label ID="lblStation" runat="server" /> |
           User: <asp:Label ID="lblUser" runat="server" /></p>
        <asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundField DataField="ItemCode" HeaderText="Item Code" />
                <asp:BoundField DataField="ItemName" HeaderText="Item Name" />
                <asp:BoundField DataField="SKU" HeaderText="SKU" />
                <asp:BoundField DataField="Price" HeaderText="Price" />
                <asp:BoundField DataField="Quantity" HeaderText="Quantity" />
                <asp:BoundField DataField="Amount" HeaderText="Amount" DataFormatString="{0:N2}" />
            </Columns>
        </asp:GridView>
        <p>Total: <asp:Label ID="lblTotal" runat="server" /></p>
        <asp:Button ID="btnBack" runat="server" Text="Back to Order" />
    </form>
</body>
</html>
