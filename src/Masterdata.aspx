<%@ Page Language="C#" AutoEventWireup="false" Inherits="PortalForCustomerDemand.Masterdata" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Dispatch Master Data</title></head>
<body>
    <form id="form1" runat="server">
        <p><asp:Label ID="lbl_lOGIN" runat="server" /></p>
        <p><asp:TextBox ID="C_Date" runat="server" Visible="false" /> <asp:Button ID="BTN_SETDATE" runat="server" Text="Set Date" Visible="false" /></p>
        <p><asp:Label ID="Label1" runat="server" Text="Sector" /> <asp:DropDownList ID="CMB_Sector" runat="server" AutoPostBack="true" />
           <asp:Button ID="Button1" runat="server" Text="Load" /></p>
        <p><asp:Label ID="Label4" runat="server" Text="Parent Document" /> <asp:DropDownList ID="CMB_ParentDoc" runat="server" AutoPostBack="true" />
           <asp:Button ID="Button2" runat="server" Text="Change Date" /></p>
        <p><asp:Label ID="Label2" runat="server" Text="Salesman" /> <asp:TextBox ID="TXT_Salesman" runat="server" /></p>
        <p><asp:Label ID="Label3" runat="server" Text="Driver" /> <asp:TextBox ID="Txt_Driver" runat="server" /></p>
        <p><asp:Button ID="BTN_Detail" runat="server" Text="Detail" />
           <asp:Button ID="BTN_RetnUnsold" runat="server" Text="Return Unsold" />
           <asp:Button ID="BTN_TrayLedger" runat="server" Text="Tray Ledger" />
           <asp:Button ID="Button3" runat="server" Text="Button3" />
           <asp:Button ID="BTN_BACK" runat="server" Text="Back" />
           <asp:Button ID="BTN_Exit" runat="server" Text="Exit" /></p>
    </form>
</body>
</html>
