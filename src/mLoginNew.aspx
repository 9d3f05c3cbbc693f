<%@ Page Language="C#" AutoEventWireup="false" Inherits="PortalForCustomerDemand.mLoginNew" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Customer Login</title></head>
<body>
    <form id="form1" runat="server">
        <p>User ID: <asp:TextBox ID="UserName" runat="server" /></p>
        <p>Password: <asp:TextBox ID="pwd" runat="server" TextMode="Password" /></p>
        <p><asp:Button ID="btnlogin" runat="server" Text="Login" /></p>
        <p><asp:DropDownList ID="Customer" runat="server" Visible="false" />
            <asp:DropDownList ID="StationName" runat="server" Visible="false" /></p>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:connecttoghf %>" />
    </form>
</body>
</html>
