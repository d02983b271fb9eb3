<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DocumentList.aspx.vb" Inherits="ElriTec.DocumentList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Documents found by Search/DocumentsSearch.aspx (requestFromSearch), or a project's/contact's documents. In the assign
     mode (AssignDocument, LogID, PName) the last column links the document to the note/submittal/drawing/RFI/event. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Documents</title>
    <style type="text/css">.hid { display: none; }</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <a href="../Search/DocumentsSearch.aspx">Find</a> |
        <a href="../Search/DocumentsSearch.aspx?Refined=true">Refind</a> |
        <asp:LinkButton ID="lnkbtnFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="updateAllThumbnails" runat="server" Text="Update thumbnails" /> |
        <asp:LinkButton ID="lnkPrintDocumentlist" runat="server" Text="Print list" />
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" OnClientClick="history.back();return false;" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="grdDocus" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True">
            <EmptyDataTemplate><asp:Label ID="lblDocId" runat="server" />No documents found.</EmptyDataTemplate>
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:Image ID="lnkEditDoc" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" style="cursor:pointer" />
                        <asp:Label ID="lblDocId" runat="server" CssClass="hid" Text='<%# Eval("document_id").ToString() %>' />
                        <asp:Label ID="lblFileUncPath" runat="server" CssClass="hid" Text='<%# Eval("file_unc_path") %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField>
                    <ItemTemplate><asp:ImageButton ID="cmd_delete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="Title" HeaderText="Title" SortExpression="Title" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="Description" HeaderText="Description" SortExpression="Description" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project No." SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="contact_name" HeaderText="Contact" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateField HeaderText="Type" SortExpression="clc_file_type" HeaderStyle-CssClass="gridHeaderNoSort">
                    <ItemTemplate><asp:Label ID="lbl_file_type" runat="server" Text='<%# Eval("clc_file_type") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="document_date" HeaderText="Date" SortExpression="document_date" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_user_name" HeaderText="Created by" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="file_unc_path" HeaderText="File" SortExpression="file_unc_path" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:TemplateField HeaderText="Assign">
                    <ItemTemplate><asp:LinkButton ID="cmdAssign" runat="server" CommandName="cmdAssign" CommandArgument='<%# Eval("document_id").ToString() %>' Text="Assign" /></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <div id="divDeleteDoc" style="display:none">
            <asp:Image ID="Image1" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" />
            <asp:Button ID="btnCancelDoc" runat="server" Text="Cancel" OnClientClick="document.getElementById('divDeleteDoc').style.display='none';return false;" />
            <asp:Button ID="btnLinkDoc" runat="server" Text="Remove link" OnClientClick="__doPostBack('Link','');return false;" />
            <asp:Button ID="btnBothDoc" runat="server" Text="Remove link and file" OnClientClick="__doPostBack('Both','');return false;" />
        </div>
        <asp:HiddenField ID="HiddenAssign" runat="server" />
        <asp:HiddenField ID="hdnDocumentId" runat="server" />
        <asp:HiddenField ID="hdnLogTab" runat="server" />
    </form>
</body>
</html>
