<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="notesList.aspx.vb" Inherits="ElriTec.NotesList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Notes found by Search/NotesSearch.aspx (requestFromSearch), or a project's (pid) or contact's (Contact_Id) notes;
     the pencil opens the note, "Find" quick-searches the list. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Notes</title>
    <style type="text/css">.hid { display: none; }</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <a id="notesListFindLink" runat="server" href="../Search/NotesSearch.aspx">Find</a> |
        <a id="notesListReFindLink" runat="server" href="../Search/NotesSearch.aspx?Refined=true">Refind</a> |
        <asp:LinkButton ID="lnkbtnFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="lnkPrintNotelist" runat="server" Text="Print list" /> |
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="GrdNotesList" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" EmptyDataText="No notes found.">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:ImageButton ID="btnEditNote" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" />
                        <asp:HiddenField ID="hdnnoteid" runat="server" Value='<%# Eval("note_id").ToString() %>' />
                        <asp:HiddenField ID="hdnuserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="create_date" HeaderText="Date" SortExpression="create_date" DataFormatString="{0:d}" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="create_Time" HeaderText="Time" SortExpression="create_Time" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="description" HeaderText="Type" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project No." SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_contact_name" HeaderText="Contact" SortExpression="clc_contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="note_comment" HeaderText="Note" SortExpression="note_comment" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_user_Name" HeaderText="Created by" SortExpression="clc_user_Name" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
