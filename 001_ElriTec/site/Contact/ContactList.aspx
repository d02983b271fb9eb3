<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ContactList.aspx.vb" Inherits="ElriTec.ContactList" MasterPageFile="~/Masterpage.master" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <style type="text/css">.hid { display: none; }</style>
    <form id="form1" runat="server">
        <%-- Mono's static ScriptManager.Register* calls of the code-behind need a ScriptManager on the page. --%>
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlBottom" runat="server">
            <asp:TextBox ID="txtFinder" runat="server" />
            <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
            <asp:LinkButton ID="lnknew" runat="server" Text="New" /> |
            <asp:LinkButton ID="lnkcmd_mylist" runat="server" Text="My list" /> |
            <asp:LinkButton ID="lnkfindall" runat="server" Text="All" /> |
            <asp:LinkButton ID="lnkfind" runat="server" Text="Find" OnClientClick="location.href='../Search/ContactSearch.aspx?Page=Contact';return false;" /> |
            <asp:LinkButton ID="lnkrefind" runat="server" Text="Refind" OnClientClick="location.href='../Search/ContactSearch.aspx?Page=Contact';return false;" /> |
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
            <asp:LinkButton ID="lnkPrintContactlist" runat="server" Text="Print list" />
        </asp:Panel>
        <asp:DataGrid ID="gridContacts" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="25" AllowSorting="True">
            <Columns>
                <asp:TemplateColumn HeaderText="Active">
                    <ItemTemplate>
                        <asp:CheckBox ID="chkStatus" runat="server" Checked='<%# Eval("clc_flag_active").ToString() = "1" %>' />
                        <asp:HiddenField ID="hdnContactuserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="cmd_editContact" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Edit" ToolTip="Edit" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:ImageButton ID="cmd_deleteContact" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Delete" ToolTip="Delete" CommandName="Delete" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="contact_name" HeaderText="Name" SortExpression="contact_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="company_name" HeaderText="Company" SortExpression="company_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="job_title" HeaderText="Title" SortExpression="job_title" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="contact_type" HeaderText="Type" SortExpression="contact_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundColumn DataField="primary_com" HeaderText="Primary phone" SortExpression="primary_com" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:TemplateColumn HeaderText="Assign">
                    <ItemTemplate>
                        <asp:LinkButton ID="cmdAssign" runat="server" CommandName="cmdAssign" Text="Assign" />
                        <asp:Label ID="lblName" runat="server" Text='<%# Eval("contact_name") %>' ToolTip='<%# Eval("contact_name") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:HiddenField ID="hiddenContactId" runat="server" />
        <asp:HiddenField ID="HiddenchkStatus" runat="server" />
        <asp:HiddenField ID="HiddenAssign" runat="server" />
        <asp:HiddenField ID="LO" runat="server" />
    </form>
</asp:Content>
