<%@ Page Language="C#" AutoEventWireup="false" Inherits="PortalForCustomerDemand.webmail" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Order Confirmation</title></head>
<body>
    <form id="form1" runat="server"></form>
</body>
</html>
