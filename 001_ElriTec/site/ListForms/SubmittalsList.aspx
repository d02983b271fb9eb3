<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SubmittalsList.aspx.vb" Inherits="ElriTec.SubmittalsList" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Submittals found by Search/SubmittalsSearch.aspx (requestFromSearch), or a project's (pid) or contact's (Contact_Id); the row button opens the
     detail page, "Find" quick-searches the list, "Print list" prints the listed rows through the report viewer. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Submittals</title>
    <style type="text/css">.hid { display: none; }</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:TextBox ID="txtFind" runat="server" />
        <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Find" />
        <a id="submittalsListFindLink" runat="server" href="../Search/SubmittalsSearch.aspx">Find</a> |
        <a id="submittalsListReFindLink" runat="server" href="../Search/SubmittalsSearch.aspx?Refined=true">Refind</a> |
        <asp:LinkButton ID="lnkbtnFindAll" runat="server" Text="All" /> |
        <asp:LinkButton ID="lnkPrintSubmittallist" runat="server" Text="Print list" /> |
        <asp:LinkButton ID="lnk_return" runat="server" Text="Return" />
        <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" Visible="false" />
        <asp:GridView ID="GridSubmittalsList" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" AllowSorting="True" EmptyDataText="No Submittals found.">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:Image ID="selectedsubmittal" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Open" ToolTip="Open" style="cursor:pointer" />
                        <asp:HiddenField ID="hdnsubmittalid" runat="server" Value='<%# Eval("submittal_id").ToString() %>' />
                        <asp:HiddenField ID="hdnSubmuserid" runat="server" Value='<%# Eval("created_by_id").ToString() %>' />
                    </ItemTemplate>
                </asp:TemplateField>
                <asp:BoundField DataField="clc_event_date" HeaderText="Date" SortExpression="clc_event_date" HeaderStyle-CssClass="gridHeaderNoSort" DataFormatString="{0:d}" />
                <asp:BoundField DataField="submittal_nr" HeaderText="Submittal No." SortExpression="submittal_nr" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="submittal_type" HeaderText="Type" SortExpression="submittal_type" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_event_description" HeaderText="Description" SortExpression="clc_event_description" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="SubStatus" HeaderText="Status" SortExpression="SubStatus" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_number" HeaderText="Project No." SortExpression="project_number" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="project_name" HeaderText="Project Name" SortExpression="project_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                <asp:BoundField DataField="clc_user_Name" HeaderText="Created by" SortExpression="clc_user_Name" HeaderStyle-CssClass="gridHeaderNoSort" />
            </Columns>
        </asp:GridView>
    </form>
</body>
</html>
