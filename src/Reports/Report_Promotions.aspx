<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Report_Promotions.aspx.vb" Inherits="Reports_Report_Report_Promotions" %>
<!DOCTYPE html>
<html>
<head>
    <title>Report Promotion</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2><asp:Label ID="lh" runat="server" Text="Report Promotion" /></h2>
        <table id="tbCondition" runat="server">
            <tr>
                <td>Shop</td>
                <td><asp:DropDownList ID="DdlProductLevel" runat="server" /></td>
            </tr>
            <tr>
                <td><asp:RadioButton ID="Rdo1" runat="server" GroupName="Period" Text="Day" Checked="true" /></td>
                <td>
                    <asp:DropDownList ID="Rdo1_DdlDay" runat="server" />
                    <asp:DropDownList ID="Rdo1_DdlMonth" runat="server" />
                    <asp:DropDownList ID="Rdo1_DdlYear" runat="server" />
                </td>
            </tr>
            <tr>
                <td><asp:RadioButton ID="Rdo2" runat="server" GroupName="Period" Text="Month" /></td>
                <td>
                    <asp:DropDownList ID="Rdo2_DdlMonth" runat="server" />
                    <asp:DropDownList ID="Rdo2_DdlYear" runat="server" />
                </td>
            </tr>
            <tr>
                <td><asp:RadioButton ID="Rdo3" runat="server" GroupName="Period" Text="From" /></td>
                <td>
                    <asp:DropDownList ID="Rdo3s_DdlDay" runat="server" />
                    <asp:DropDownList ID="Rdo3s_DdlMonth" runat="server" />
                    <asp:DropDownList ID="Rdo3s_DdlYear" runat="server" />
                    to
                    <asp:DropDownList ID="Rdo3e_DdlDay" runat="server" />
                    <asp:DropDownList ID="Rdo3e_DdlMonth" runat="server" />
                    <asp:DropDownList ID="Rdo3e_DdlYear" runat="server" />
                </td>
            </tr>
            <tr>
                <td>View</td>
                <td>
                    <asp:DropDownList ID="DdlViewReportType" runat="server">
                        <asp:ListItem Value="1" Text="By date" />
                        <asp:ListItem Value="2" Text="By receipt" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td colspan="2"><asp:Button ID="BtnShowReport" runat="server" Text="Show Report" /></td>
            </tr>
        </table>
        <div id="HeaderResult" runat="server"></div>
        <asp:LinkButton ID="btnExportData" runat="server" Text="Export" />
        <div id="ResultData" runat="server"></div>
    </form>
</body>
</html>
