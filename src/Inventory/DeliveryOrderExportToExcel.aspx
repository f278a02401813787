<%@ Page AutoEventWireup="false" Inherits="Inventory_DeliveryOrderExportToExcel" %>
<!DOCTYPE html>
<html>
<head>
    <title>Delivery Order Export To Excel</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td><asp:Label ID="lbCompany" runat="server" /></td>
                <td><asp:DropDownList ID="ddlCompany" runat="server" AutoPostBack="true" /></td>
                <td><asp:Label ID="lbFromDate" runat="server" /></td>
                <td>
                    <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
                    <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
                    <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lbWhareHouse" runat="server" /></td>
                <td><asp:DropDownList ID="ddlWhareHouse" runat="server" /></td>
                <td><asp:Label ID="lbToDate" runat="server" /></td>
                <td>
                    <asp:DropDownList ID="RdoDoce_DdlDay" runat="server" />
                    <asp:DropDownList ID="RdoDoce_DdlMonth" runat="server" />
                    <asp:DropDownList ID="RdoDoce_DdlYear" runat="server" />
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lbStatus" runat="server" /></td>
                <td><asp:DropDownList ID="ddlDocumentStatus" runat="server" /></td>
            </tr>
        </table>
        <asp:Button ID="btnShowReport" runat="server" Text="Show report" />
        <asp:Button ID="btnExportData" runat="server" Text="Export" />
        <div id="resultText" runat="server"></div>
    </form>
</body>
</html>
