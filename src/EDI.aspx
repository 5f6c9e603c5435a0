<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="EDI.aspx.vb" Inherits="Inventory_EDI" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>EDI</title>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
            <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
            <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
            <asp:DropDownList ID="ddl_status" runat="server" AutoPostBack="true">
                <asp:ListItem Value="-1" Text="All" />
                <asp:ListItem Value="0" Text="New" />
                <asp:ListItem Value="1" Text="Sent" />
                <asp:ListItem Value="99" Text="Error" />
            </asp:DropDownList>
            <asp:Button ID="btn_search" runat="server" Text="Search" />
        </div>
        <table border="1" cellpadding="3" cellspacing="0">
            <tr><th>No.</th><th>Status</th><th>Document No.</th><th>Vendor</th><th>Files</th><th>Log date</th><th>Updated</th><th>Send</th></tr>
            <asp:Label ID="results" runat="server" />
        </table>
    </form>
</body>
</html>
