<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectBugdetPhase.aspx.vb" Inherits="ElriTec.ProjectBugdetPhase" %>
<%-- Budget phase grid (display only; its data source is given no query by the code). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Budget phases</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:BoundField DataField="phase_name" HeaderText="Phase" />
                <asp:BoundField DataField="budget_hours" HeaderText="Hours" />
                <asp:BoundField DataField="budget_fees_fixed" HeaderText="Fee" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" />
    </form>
</body>
</html>
