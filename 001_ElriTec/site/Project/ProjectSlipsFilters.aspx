<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectSlipsFilters.aspx.vb" Inherits="ElriTec.ProjectSlipsFilters" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project slips</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="pnlMain" runat="server">
            <asp:Label ID="lbldisplayEmpName" runat="server" /> <asp:Label ID="lbldisplayPhaseName" runat="server" />
            <span id="spanView" runat="server">
                <asp:RadioButton ID="radBasic" runat="server" GroupName="view" AutoPostBack="true" Text="Basic" />
                <asp:RadioButton ID="radAdditional" runat="server" GroupName="view" AutoPostBack="true" Text="Additional" />
                <asp:RadioButton ID="radBoth" runat="server" GroupName="view" AutoPostBack="true" Text="Both" Checked="true" />
            </span>
            Rows <asp:DropDownList ID="ddlrowsno" runat="server" AutoPostBack="true"><asp:ListItem>10</asp:ListItem><asp:ListItem Selected="True">20</asp:ListItem><asp:ListItem>50</asp:ListItem></asp:DropDownList>
            <asp:Label ID="lblFrom" runat="server" Text="From" /> <asp:TextBox ID="txtFrom" runat="server" AutoPostBack="true" />
            <asp:Label ID="lblTo" runat="server" Text="To" /> <asp:TextBox ID="txtTo" runat="server" AutoPostBack="true" />
            <asp:ImageButton ID="cmdclearType" runat="server" AlternateText="Clear dates" OnClientClick="clearFilters('txtFrom','txtTo'); return false;" />
            Status <asp:DropDownList ID="ddlStatus" runat="server" AutoPostBack="true">
                <asp:ListItem Value="" Text="" /><asp:ListItem>Incomplete</asp:ListItem><asp:ListItem>Complete</asp:ListItem><asp:ListItem>Approved</asp:ListItem><asp:ListItem>UnApproved</asp:ListItem>
                <asp:ListItem>Charge</asp:ListItem><asp:ListItem>NoCharge</asp:ListItem><asp:ListItem>Hold</asp:ListItem>
            </asp:DropDownList>
            Invoice <asp:DropDownList ID="ddInvStatus" runat="server" AutoPostBack="true">
                <asp:ListItem Value="" Text="" /><asp:ListItem>Invoiced</asp:ListItem><asp:ListItem>Not invoiced</asp:ListItem>
            </asp:DropDownList>
        </asp:Panel>
        <asp:DataGrid ID="gridDetails" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true" OnItemDataBound="SlipTimeFooterTotals">
            <Columns>
                <asp:BoundColumn DataField="time_expense_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="slip_date" HeaderText="Date" SortExpression="slip_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="Employee" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_display_phasename" HeaderText="Phase" SortExpression="clc_display_phasename" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_display_jobcodename" HeaderText="Job code" SortExpression="clc_display_jobcodename" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="description" HeaderText="Description" />
                <asp:BoundColumn DataField="hours" HeaderText="Hours" SortExpression="hours" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:0.##}" />
                <asp:BoundColumn DataField="total" HeaderText="Total" SortExpression="total" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:0.00}" />
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmd_EditTime" runat="server" AlternateText="Open" /><asp:ImageButton ID="cmd_CompStatus" runat="server" AlternateText='<%# Eval("Completion_Image") %>' OnClientClick="return false;" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:DataGrid ID="gridExpense" runat="server" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" ShowFooter="true" OnItemDataBound="SlipExpenseFooterTotals">
            <Columns>
                <asp:BoundColumn DataField="time_expense_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="slip_date" HeaderText="Date" SortExpression="slip_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="name" HeaderText="Expense" SortExpression="name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_display_phasename" HeaderText="Phase" SortExpression="clc_display_phasename" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="description" HeaderText="Description" />
                <asp:BoundColumn DataField="hours" HeaderText="Units" DataFormatString="{0:0.##}" />
                <asp:BoundColumn DataField="total" HeaderText="Total" SortExpression="total" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:0.00}" />
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmd_EditExpense" runat="server" AlternateText="Open" /><asp:ImageButton ID="cmd_CompStatus" runat="server" AlternateText='<%# Eval("Completion_Image") %>' OnClientClick="return false;" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        Hours <asp:Label ID="lblTEHrs" runat="server" /> Total <asp:Label ID="lblTETotal" runat="server" /> <asp:Label ID="lblTESlips" runat="server" />
        <asp:HiddenField ID="hdnviewslipvalue" runat="server" />
        <asp:HiddenField ID="hdnTaskReq" runat="server" />
    </form>
</body>
</html>
