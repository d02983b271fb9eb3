<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ReportsCustomReports.aspx.vb" Inherits="ElriTec.ReportsCustomReports" %>
<%-- Preferences: ReportsCustomReports --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ReportsCustomReports</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:Label ID="lblCustomReports" runat="server" />
        <asp:Panel ID="pnlMain" runat="server"></asp:Panel>
        <asp:ImageButton ID="btnNew" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnNew" ToolTip="btnNew" />
        <div id="pnlReportPanel" runat="server"></div>
        <asp:DataGrid ID="gridReports" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="report_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="title" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="description" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="sql_query" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="base_table_name" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="parent_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Added"><ItemTemplate><asp:CheckBox ID="chkIsAdded" runat="server" Checked='<%# Not IsDBNull(Eval("IsAdded")) AndAlso CBool(Eval("IsAdded")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Report">
                    <ItemTemplate><asp:TextBox ID="txtname" runat="server" Text='<%# Eval("name") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Select" Text="Select" />
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
                <asp:BoundColumn DataField="IsAdded" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="IsInFolder" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlControls" runat="server"></asp:Panel>
        <asp:Label ID="lblTitle" runat="server" />
        <asp:TextBox ID="txtTitle" runat="server" />
        <asp:Label ID="lblCustomReports3" runat="server" />
        <asp:TextBox ID="txtMainSQL" runat="server" />
        <asp:TextBox ID="txtDescription" runat="server" />
        <asp:Label ID="lblMainReportSQL" runat="server" />
        <asp:Label ID="lblCategory" runat="server" />
        <asp:DropDownList ID="ddCategory" runat="server"><asp:ListItem Value="000002A0-0000-0000-0000-000000000000">Billing Reports</asp:ListItem><asp:ListItem Value="000002A1-0000-0000-0000-000000000000">Time &amp; Expense Reports</asp:ListItem><asp:ListItem Value="000002A2-0000-0000-0000-000000000000">Project Reports</asp:ListItem></asp:DropDownList>
        <asp:Label ID="lblBaseTable" runat="server" />
        <asp:DropDownList ID="ddbase_table_name" runat="server"><asp:ListItem Value="project">project</asp:ListItem><asp:ListItem Value="contact">contact</asp:ListItem><asp:ListItem Value="time_expense">time_expense</asp:ListItem><asp:ListItem Value="invoice">invoice</asp:ListItem><asp:ListItem Value="event">event</asp:ListItem></asp:DropDownList>
        <asp:HiddenField ID="hiddenSearchTable" runat="server" />
        <asp:Label ID="lblCustomReports2" runat="server" />
        <asp:Panel ID="pnlAddFile" runat="server"></asp:Panel>
        <asp:FileUpload ID="fuFile" runat="server" />
        <asp:Button ID="cmdAddFile" runat="server" Text="cmdAddFile" />
        <asp:Button ID="cmdCancelFile" runat="server" Text="cmdCancelFile" />
    </form>
</body>
</html>
