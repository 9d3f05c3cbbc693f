<%@ Page Language="C#" AutoEventWireup="false" Inherits="PortalForCustomerDemand.Login" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Dispatch Login</title></head>
<body>
    <form id="form1" runat="server">
        <p>User ID: <asp:TextBox ID="UserName" runat="server" /></p>
        <p>Password: <asp:TextBox ID="pwd" runat="server" TextMode="Password" /></p>
        <p>Unit: <asp:TextBox ID="Unit" runat="server" /></p>
        <p><asp:Button ID="btnlogin" runat="server" Text="Login" /></p>
    </form>
</body>
</html>
