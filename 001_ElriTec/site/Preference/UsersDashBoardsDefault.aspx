<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="UsersDashBoardsDefault.aspx.vb" Inherits="ElriTec.UsersDashBoardsDefault" EnableEventValidation="false" %>
<%-- Popup of Users > Dashboards (UserID=): the home-screen layouts of the user (add, duplicate, delete, rename) and the element of each place. Event validation is off: Mono refuses a post-back whose hidden field the page script changed (hdnRowChanged, hdnUserDetails, ...). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Dashboard layouts</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server">
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
            <asp:ImageButton ID="cmdClose" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Close" OnClientClick="window.close();return false;" />
            <asp:LinkButton ID="lnkClose" runat="server" Text="Close" OnClientClick="window.close();return false;" />
        </asp:Panel>
        <asp:Panel ID="pnlMain" runat="server">
            <asp:Label ID="Label1" runat="server" Text="Default layout" />
            <asp:Label ID="Label2" runat="server" Text="Layouts" />
            <asp:Label ID="Label3" runat="server" />
            <asp:Label ID="Label4" runat="server" />
            <asp:DropDownList ID="ddHomeDefault" runat="server" /><br />
            <asp:DataGrid ID="gridExisting" runat="server" AutoGenerateColumns="False">
                <SelectedItemStyle BackColor="#FFFFC0" />
                <Columns>
                    <asp:BoundColumn DataField="home_id" Visible="False" />
                    <asp:ButtonColumn CommandName="Select" Text="&gt;" />
                    <asp:BoundColumn DataField="home_name" HeaderText="Name" />
                    <asp:BoundColumn DataField="home_desc" HeaderText="Description" />
                    <asp:BoundColumn DataField="home_master_id" Visible="False" />
                </Columns>
            </asp:DataGrid>
            <asp:Label ID="lblUserName" runat="server" />
            <asp:Label ID="Label5" runat="server" />
            <asp:Button ID="btnAddNew" runat="server" Text="Add new" />
            <asp:Button ID="btnDuplicate" runat="server" Text="Duplicate" />
            <asp:Button ID="btnDelete" runat="server" Text="Delete" />
            <asp:TextBox ID="txtName" runat="server" /><br />
            <asp:TextBox ID="txtDesc" runat="server" /><br />
            <asp:TextBox ID="txtallowedElements" runat="server" /><br />
            <asp:Label ID="lblName" runat="server" Text="Name" />
            <asp:Label ID="lblDesc" runat="server" Text="Description" />
            <asp:Label ID="Label8" runat="server" Text="Layout used" />
            <asp:Label ID="lblElements" runat="server" Text="Elements" />
            <asp:Label ID="lblElementsAllowed" runat="server" />
            <asp:Label ID="lblsecurity_msg" runat="server" />
            <asp:DropDownList ID="ddLayoutUsed" runat="server" AutoPostBack="true" /><br />
            <asp:DataGrid ID="gridElements" runat="server" AutoGenerateColumns="False">
                <Columns>
                    <asp:BoundColumn DataField="home_element_id" Visible="False" />
                    <asp:BoundColumn DataField="element_form_id" Visible="False" />
                    <asp:TemplateColumn HeaderText="Element"><ItemTemplate><asp:DropDownList ID="ddSelectedElement" runat="server" /><asp:HiddenField ID="hiddenElementType" runat="server" Value='<%# Eval("element_type") %>' /></ItemTemplate></asp:TemplateColumn>
                    <asp:BoundColumn DataField="element_name" HeaderText="Place" />
                    <asp:ButtonColumn CommandName="Update" Text="Set" />
                </Columns>
            </asp:DataGrid>
        </asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" />
    </form>
</body>
</html>
