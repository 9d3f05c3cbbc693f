<%@ Page Language="C#" AutoEventWireup="false" Inherits="PortalForCustomerDemand.DispatchSelection" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Dispatch Details</title></head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="ComingFrom" runat="server" Value="Dispatch" />
        <p>Unit: <asp:Label ID="lblUnit" runat="server" /> | User: <asp:Label ID="lblUser" runat="server" /> | Date: <asp:Label ID="lblDate" runat="server" /></p>
        <p>Sector: <asp:Label ID="lblSector" runat="server" /> | Parent Document: <asp:Label ID="lblParentDoc" runat="server" /></p>
        <p>Salesman: <asp:Label ID="lblSalesman" runat="server" /> | Driver: <asp:Label ID="lblDriver" runat="server" /></p>
        <asp:Button ID="btnBack" runat="server" Text="Back" />
    </form>
</body>
</html>
