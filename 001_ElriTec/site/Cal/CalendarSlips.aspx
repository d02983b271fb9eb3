<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Calendar_Slip_Create.aspx.vb" Inherits="ElriTec.calenderslip" %>
<!DOCTYPE html>
<html>
<head>
    <title>Create time slips</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label3" runat="server" Text="Please select a Project Phase and Code to be used on the Time Sheets" /><br />
        <table>
            <tr><td><asp:Label ID="lblTM" runat="server" Text="Team member" style="display:none" /></td>
                <td><asp:DropDownList ID="ddTeamMembers" runat="server" style="display:none" /></td></tr>
            <tr><td><asp:Label ID="Label1" runat="server" Text="Phase" /></td>
                <td><asp:TextBox ID="txt_projectphase" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'Hidden_projectphase', 'Project_Phase_ajax', document.getElementById('Hidden_Project_id').value.trim(), '')" /></td></tr>
            <tr><td><asp:Label ID="Label2" runat="server" Text="Code" /></td>
                <td><asp:TextBox ID="txt_jobcode" runat="server" autocomplete="off" onkeyup="fp_TEPick(this, 'Hidden_jobcode', 'ProjectJob_Code_ajax', document.getElementById('Hidden_projectphase').value, '')" /></td></tr>
        </table>
        <asp:ImageButton ID="cmdOk" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="OK" />
        <asp:LinkButton ID="LnkOk" runat="server" Text="OK" /> |
        <asp:ImageButton ID="cmdClose" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Close" />
        <asp:LinkButton ID="lnkClose" runat="server" Text="Close" />
        <asp:HiddenField ID="Hidden_jobcode" runat="server" />
        <asp:HiddenField ID="Hidden_projectphase" runat="server" />
        <asp:HiddenField ID="Hidden_Project_id" runat="server" />
    </form>
</body>
</html>
