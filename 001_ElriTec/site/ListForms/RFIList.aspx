<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="RfiList.aspx.vb" Inherits="ElriTec.RFIList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- RFIs found by Search/RFISearch.aspx (requestFromSearch), or a project's (pid) or contact's (Contact_Id); the row button opens the
     detail page, "Find" quick-searches the list, "Print list" prints the listed rows through the report viewer. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>RFIs</title>
    <style type="text/css">.hid { display: none; }</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <a id="rfiListFindLink" runat="server" href="../Search/RFISearch.aspx">Find</a> |
        <a id="rfiListReFindLink" runat="server" href="../Search/RFISearch.aspx?Refined=true">Refind</a> |
        <asp:LinkButton ID="lnkbtnFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="lnkPrintRFIlist" runat="server" Text="Print list" /> |
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="grid_RFIList" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" EmptyDataText="No RFIs found.">
            <Columns>
                <asp:BoundField DataField="project_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:Image ID="selectedrfi" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" style="cursor:pointer" />
                        <asp:HiddenField ID="invoiceid" runat="server" Value='<%# Eval("rfi_id").ToString() %>' />
                        <asp:HiddenField ID="hdnRFIuserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="project_number" HeaderText="Project No." SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="description" HeaderText="Description" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_due_date" HeaderText="Due date" SortExpression="clc_due_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
