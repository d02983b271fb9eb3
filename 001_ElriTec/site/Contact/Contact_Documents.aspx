<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="contact_documents.aspx.vb" Inherits="ElriTec.contact_documents" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Contact documents</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="pnlactionstrip" runat="server">
            <asp:Label ID="lblNamedocumenttype0" runat="server" Text="Type" /> <asp:DropDownList ID="DDType" runat="server" AutoPostBack="true" />
            <asp:Label ID="lblNameproj" runat="server" Text="Project" /> <asp:DropDownList ID="DDproj" runat="server" AutoPostBack="true" />
            <asp:Label ID="lblNamecreatedby" runat="server" Text="Created by" /> <asp:DropDownList ID="ddcreatedby" runat="server" AutoPostBack="true" />
        </asp:Panel>
        <asp:DataGrid ID="gridDocument" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True">
            <Columns>
                <asp:BoundColumn DataField="document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="file_unc_path" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="lnkimg" runat="server" ImageUrl='<%# Eval("clc_file_type_icon").ToString() %>' Width="16" OnClientClick="return false;" />
                        <asp:HiddenField ID="doctype" runat="server" Value='<%# Eval("clc_file_type").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="lnkEditDoc" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" Width="16" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="title" HeaderText="Title" SortExpression="title" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="description" HeaderText="Description" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_file_type" HeaderText="Type" SortExpression="clc_file_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_project_number" HeaderText="Project" SortExpression="clc_project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="c_date" HeaderText="Date" SortExpression="document_date" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="Created by" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="cmd_deleteDoc" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Remove" ToolTip="Remove" Width="16" /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="PanelDeletedocumentAlert" runat="server" Visible="false">
            <asp:Label ID="lblTextDesc" runat="server" />
            <asp:Image ID="Image1" runat="server" Visible="false" /> <asp:Image ID="Image2" runat="server" Visible="false" />
            <asp:Button ID="cmdPnlDeletedocumentlink" runat="server" Text="Remove link" />
            <asp:Button ID="cmdDeletedocumentboth" runat="server" Text="Delete document" />
            <asp:Button ID="cmdPnlDeletedocumentcancel" runat="server" Text="Cancel" />
        </asp:Panel>
        <div class="hid">
            <asp:Button ID="btnCancelDoc" runat="server" OnClientClick="return false;" />
            <asp:Button ID="btnLinkDoc" runat="server" OnClientClick="return false;" />
            <asp:Button ID="btnBothDoc" runat="server" OnClientClick="return false;" />
        </div>
        <asp:HiddenField ID="hdnDocumentId" runat="server" />
        <asp:HiddenField ID="hdnProjectId" runat="server" />
        <asp:HiddenField ID="hdnStoreDocPath" runat="server" />
    </form>
</body>
</html>
