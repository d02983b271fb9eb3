<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ReportsCustomInvoices.aspx.vb" Inherits="ElriTec.ReportsCustomInvoices" %>
<%-- Preferences: ReportsCustomInvoices --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: ReportsCustomInvoices</title>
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
        <asp:DataGrid ID="gridInvoices" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="pref_document_template_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="file_title" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="file_description" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="file_name" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="is_invoice" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="ol_client_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:TemplateColumn HeaderText="Added"><ItemTemplate><asp:CheckBox ID="chkIsAdded" runat="server" Checked='<%# Not IsDBNull(Eval("IsAdded")) AndAlso CBool(Eval("IsAdded")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Invoice">
                    <ItemTemplate><asp:TextBox ID="txtname" runat="server" Text='<%# Eval("file_name") %>' /><asp:HiddenField ID="hdnRowChanged" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Select" Text="Select" />
                <asp:BoundColumn DataField="IsInFolder" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlControls" runat="server"></asp:Panel>
        <asp:Label ID="lblTitle" runat="server" />
        <asp:TextBox ID="txtTitle" runat="server" />
        <asp:Label ID="lblCustomReports3" runat="server" />
        <asp:TextBox ID="txtDescription" runat="server" />
        <asp:HiddenField ID="hiddenSearchTable" runat="server" />
        <asp:Label ID="lblCustomReports2" runat="server" />
        <asp:Panel ID="pnlAddFile" runat="server"></asp:Panel>
        <asp:FileUpload ID="fuFile" runat="server" />
        <asp:Button ID="cmdAddFile" runat="server" Text="cmdAddFile" />
        <asp:Button ID="cmdCancelFile" runat="server" Text="cmdCancelFile" />
    </form>
</body>
</html>
