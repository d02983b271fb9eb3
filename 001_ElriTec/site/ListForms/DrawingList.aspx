<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DrawingList.aspx.vb" Inherits="ElriTec.DrawingList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Drawings found by Search/DrawingSearch.aspx (requestFromSearch), or a project's (pid) or contact's (Contact_Id); the row button opens the
     detail page, "Find" quick-searches the list, "Print list" prints the listed rows through the report viewer. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Drawings</title>
    <style type="text/css">.hid { display: none; }</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <a id="drawingListFindLink" runat="server" href="../Search/DrawingSearch.aspx">Find</a> |
        <a id="drawingListReFindLink" runat="server" href="../Search/DrawingSearch.aspx?Refined=true">Refind</a> |
        <asp:LinkButton ID="lnkbtnFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="lnkPrintDrawinglist" runat="server" Text="Print list" /> |
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="grddring" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" EmptyDataText="No Drawings found.">
            <Columns>
                <asp:BoundField DataField="project_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:ImageButton ID="cmd_copyitem" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" />
                        <asp:HiddenField ID="hdndrwid" runat="server" Value='<%# Eval("drawing_id").ToString() %>' />
                        <asp:HiddenField ID="hdnuserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="drawing_nr" HeaderText="Drawing No." SortExpression="drawing_nr" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="title" HeaderText="Title" SortExpression="title" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="date_issued" HeaderText="Issued" SortExpression="date_issued" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                <asp:BoundField DataField="project_number" HeaderText="Project No." SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="create_date" HeaderText="Created" SortExpression="create_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                <asp:BoundField DataField="clc_user_Name" HeaderText="Created by" SortExpression="clc_user_Name" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
