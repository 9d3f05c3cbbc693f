<%@ Page Language="C#" AutoEventWireup="false" Inherits="PortalForCustomerDemand.CustomerDemandPage" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Customer Demand</title></head>
<body>
    <form id="CustomerDemandNew" runat="server">
        <asp:Image ID="Image1" runat="server" AlternateText="Customer Demand" />
        <p>Company: <asp:Label ID="login_Company" runat="server" /> |
           Station: <asp:Label ID="login_Station" runat="server" /> |
           User: <asp:Label ID="login_user" runat="server" />
           <asp:Button ID="btnlogout" runat="server" Text="Log Out" /></p>
        <p><asp:Label ID="Label1" runat="server" Text="Order Date" /> <asp:TextBox ID="dtp_DocDate" runat="server" />
           <asp:Label ID="Label2" runat="server" Text="Delivery Date" /> <asp:TextBox ID="dtp_DeliveryDate" runat="server" /></p>
        <p><asp:Image ID="Image2" runat="server" AlternateText="Find" />
           Order No: <asp:TextBox ID="txtFind" runat="server" /> <asp:Button ID="btnFind" runat="server" Text="Find" />
           <asp:Label ID="LBLMsg" runat="server" /></p>
        <asp:GridView ID="GridView2" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundField DataField="ItemCode" HeaderText="Item Code" />
                <asp:BoundField DataField="ItemName" HeaderText="Item Name" />
                <asp:BoundField DataField="SKU" HeaderText="SKU" />
                <asp:BoundField DataField="Price" HeaderText="Price" />
                <asp:TemplateField HeaderText="Quantity">
                    <ItemTemplate><asp:TextBox ID="Qty" runat="server" Text='<%# Eval("Quantity") %>' /></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <p><asp:Button ID="Button1" runat="server" Text="Preview" /> <asp:Button ID="btnSave" runat="server" Text="Save" /></p>
        <asp:Literal ID="lt_msg" runat="server" Visible="false" />
    </form>
</body>
</html>
