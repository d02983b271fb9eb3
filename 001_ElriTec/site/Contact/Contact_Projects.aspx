<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="contact_projects.aspx.vb" Inherits="ElriTec.contact_projects" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Contact projects</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:Label ID="lbl_category" runat="server" Text="Category" /> <asp:DropDownList ID="DDcategory" runat="server" AutoPostBack="true" />
            <asp:Label ID="lbl_projstatus" runat="server" Text="Status" /> <asp:DropDownList ID="DDproj_status" runat="server" AutoPostBack="true" />
        </div>
        <div>
            <asp:Label ID="lbl_proj" runat="server" Text="Add project" />
            <asp:DropDownList ID="ddprjno" runat="server" AutoPostBack="true" /> <asp:DropDownList ID="ddprjname" runat="server" AutoPostBack="true" />
            <asp:LinkButton ID="cmd_addProject" runat="server" Text="Add" /> |
            <asp:LinkButton ID="lnknew" runat="server" Text="New project" OnClientClick="parent.window.location='../Project/ProjectAddNewProject.aspx?Page=Project';return false;" /> |
            <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="Project list" OnClientClick="parent.window.location='../Project/ProjectList.aspx?Page=Project';return false;" /> |
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="parent.window.location='../Search/ProjectSearch.aspx?Page=Project';return false;" />
        </div>
        <asp:DataGrid ID="gridproject" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True">
            <Columns>
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="cmdDelete" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Remove" ToolTip="Remove" Width="16" />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="project_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="project_number" HeaderText="Number" SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="project_name" HeaderText="Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="status" HeaderText="Status" SortExpression="status" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_category" HeaderText="Category" SortExpression="clc_category" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="clc_project_type_name" HeaderText="Type" SortExpression="clc_project_type_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="project_leader_id" HeaderText="Leader" />
                <asp:BoundColumn DataField="principle_id" HeaderText="Principal" />
            </Columns>
        </asp:DataGrid>
        <asp:HiddenField ID="hdnCanCreatePro" runat="server" />
    </form>
</body>
</html>
