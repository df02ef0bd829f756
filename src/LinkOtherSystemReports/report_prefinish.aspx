<%@ Page Inherits="Reports_Report_Prefinish" AutoEventWireup="false" %>
<html>
<head id="Head1" runat="server">
    <title>Prefinish By Material</title>
    <link href="../StyleSheet/admin.css" rel="stylesheet" type="text/css" />
</head>
<body>
<form id="form1" runat="server">
<div id="errorMsg" runat="server"></div>
<div id="showPage" runat="server">
    <h3><asp:Label ID="lblHeader" runat="server" /></h3>
    <table id="tbCondition" runat="server">
        <tr>
            <td id="tdShopInfo" runat="server"><asp:DropDownList ID="cboShopInfo" runat="server" /></td>
            <td><asp:DropDownList ID="cboMaterialGroup" runat="server" AutoPostBack="true" />
                <asp:DropDownList ID="cboMaterialDept" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:RadioButton ID="optMonthly" runat="server" GroupName="period" Text="Monthly" /></td>
            <td><asp:DropDownList ID="cboMonthlyMonth" runat="server" /> <asp:DropDownList ID="cboMonthlyYear" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:RadioButton ID="optDateRange" runat="server" GroupName="period" Text="Date Range" /></td>
            <td><asp:DropDownList ID="cboRangeStartDay" runat="server" /> <asp:DropDownList ID="cboRangeStartMonth" runat="server" />
                <asp:DropDownList ID="cboRangeStartYear" runat="server" /> -
                <asp:DropDownList ID="cboRangeEndDay" runat="server" /> <asp:DropDownList ID="cboRangeEndMonth" runat="server" />
                <asp:DropDownList ID="cboRangeEndYear" runat="server" /></td>
        </tr>
        <tr>
            <td id="Td3" runat="server" colspan="2"><asp:CheckBox ID="chkDisplayByDate" runat="server" />
                <asp:Button ID="cmdDisplayReport" runat="server" /></td>
        </tr>
    </table>
    <div id="dvPrint" runat="server">
        <asp:LinkButton ID="cmdExportData" runat="server" />
        <table width="100%">
            <tr>
                <td id="Td4" runat="server">
                    <div id="HeaderResult" runat="server" align="center"></div>
                    <div id="CreateReportDate" runat="server" align="right"></div>
                    <div id="ResultData" runat="server"></div>
                </td>
            </tr>
        </table>
    </div>
</div>
</form>
</body>
</html>
