<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Recurrence.aspx.vb" Inherits="ElriTec.Recurrence" EnableEventValidation="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Recurrence</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form2" runat="server">
        <asp:Panel ID="PnlMainPanel" runat="server">
            <asp:Panel ID="PnlEventTime" runat="server">
                <asp:Label ID="lblStart" runat="server" Text="Start" />
                <asp:DropDownList ID="DDStartTime" runat="server" onchange="document.getElementById('txtStartTime').value = this.value;" />
                <asp:TextBox ID="txtStartTime" runat="server" Columns="8" />
                <asp:Label ID="Label7" runat="server" Text="End" />
                <asp:DropDownList ID="DDEndTime" runat="server" onchange="document.getElementById('txtEndTime').value = this.value;" />
                <asp:TextBox ID="txtEndTime" runat="server" Columns="8" />
                <asp:Label ID="Label10" runat="server" Text="Hours" />
                <asp:TextBox ID="TxtHrs" runat="server" Columns="5" />
            </asp:Panel>
            <asp:Panel ID="PnlContainer" runat="server">
                <asp:Panel ID="ClientGeneral" runat="server">
                    <asp:CheckBox ID="chkIsRecurring" runat="server" Text="Recurring" />
                </asp:Panel>
                <fieldset><legend>Pattern</legend>
                <asp:Panel ID="PnlPattern" runat="server" style="float:left;margin-right:2em">
                    <asp:RadioButton ID="optDailypattern" runat="server" GroupName="pattern" Text="Daily" AutoPostBack="true" /><br />
                    <asp:RadioButton ID="optWeeklyPattern" runat="server" GroupName="pattern" Text="Weekly" AutoPostBack="true" /><br />
                    <asp:RadioButton ID="optMonthlyPattern" runat="server" GroupName="pattern" Text="Monthly" AutoPostBack="true" /><br />
                    <asp:RadioButton ID="optYearlyPattern" runat="server" GroupName="pattern" Text="Yearly" AutoPostBack="true" />
                </asp:Panel>
                <asp:Panel ID="PnlDaily" runat="server" style="top:0px;left:0px">
                    <asp:RadioButton ID="optEveryDaily" runat="server" GroupName="daily" Text="Every" AutoPostBack="true" />
                    <asp:TextBox ID="txtDailyFrequency" runat="server" Columns="3" Text="1" /> <asp:Label ID="Label1" runat="server" Text="day(s)" /><br />
                    <asp:RadioButton ID="optEveryWeekDay" runat="server" GroupName="daily" Text="Every weekday" AutoPostBack="true" />
                </asp:Panel>
                <asp:Panel ID="PnlWeekly" runat="server">
                    <asp:RadioButton ID="optEveryWeekly" runat="server" GroupName="weekly" Text="Recur every" AutoPostBack="true" />
                    <asp:TextBox ID="txtWeekly" runat="server" Columns="3" Text="1" /> <asp:Label ID="Label2" runat="server" Text="week(s) on:" />
                    <asp:Panel ID="pnlDays" runat="server">
                        <asp:CheckBox ID="ChkSun" runat="server" Text="Sun" AutoPostBack="true" /> <asp:CheckBox ID="ChkMon" runat="server" Text="Mon" AutoPostBack="true" />
                        <asp:CheckBox ID="ChkTue" runat="server" Text="Tue" AutoPostBack="true" /> <asp:CheckBox ID="ChkWed" runat="server" Text="Wed" AutoPostBack="true" />
                        <asp:CheckBox ID="ChkThu" runat="server" Text="Thu" AutoPostBack="true" /> <asp:CheckBox ID="ChkFri" runat="server" Text="Fri" AutoPostBack="true" />
                        <asp:CheckBox ID="ChkSat" runat="server" Text="Sat" AutoPostBack="true" />
                    </asp:Panel>
                </asp:Panel>
                <asp:Panel ID="PnlMonthly" runat="server">
                    <asp:RadioButton ID="optEveryMonthly" runat="server" GroupName="monthly" Text="Day" AutoPostBack="true" Checked="true" />
                    <asp:TextBox ID="txtDay" runat="server" Columns="3" Text="1" /> <asp:Label ID="Label3" runat="server" Text="of every" />
                    <asp:TextBox ID="txtMonthly" runat="server" Columns="3" Text="1" /> <asp:Label ID="Label4" runat="server" Text="month(s)" /><br />
                    <asp:RadioButton ID="optTheMonthly" runat="server" GroupName="monthly" Text="The" AutoPostBack="true" />
                    <asp:DropDownList ID="cmbDayTypeMonthly" runat="server">
                        <asp:ListItem Value="0">First</asp:ListItem><asp:ListItem Value="1">Second</asp:ListItem><asp:ListItem Value="2">Third</asp:ListItem>
                        <asp:ListItem Value="3">Fourth</asp:ListItem><asp:ListItem Value="4">Last</asp:ListItem>
                    </asp:DropDownList>
                    <asp:DropDownList ID="cmbDayMonthly" runat="server">
                        <asp:ListItem Value="7">Day</asp:ListItem><asp:ListItem Value="8">Weekday</asp:ListItem><asp:ListItem Value="9">Weekend day</asp:ListItem>
                        <asp:ListItem Value="0">Sunday</asp:ListItem><asp:ListItem Value="1">Monday</asp:ListItem><asp:ListItem Value="2">Tuesday</asp:ListItem>
                        <asp:ListItem Value="3">Wednesday</asp:ListItem><asp:ListItem Value="4">Thursday</asp:ListItem><asp:ListItem Value="5">Friday</asp:ListItem>
                        <asp:ListItem Value="6">Saturday</asp:ListItem>
                    </asp:DropDownList>
                    <asp:Label ID="Label5" runat="server" Text="of every" /> <asp:TextBox ID="txtMonthly2" runat="server" Columns="3" Text="1" />
                    <asp:Label ID="Label6" runat="server" Text="month(s)" />
                </asp:Panel>
                <asp:Panel ID="PnlYearly" runat="server">
                    <asp:RadioButton ID="optEveryYearly" runat="server" GroupName="yearly" Text="Every" AutoPostBack="true" Checked="true" />
                    <asp:DropDownList ID="cmbMonthEvery" runat="server">
                        <asp:ListItem Value="1">January</asp:ListItem><asp:ListItem Value="2">February</asp:ListItem><asp:ListItem Value="3">March</asp:ListItem>
                        <asp:ListItem Value="4">April</asp:ListItem><asp:ListItem Value="5">May</asp:ListItem><asp:ListItem Value="6">June</asp:ListItem>
                        <asp:ListItem Value="7">July</asp:ListItem><asp:ListItem Value="8">August</asp:ListItem><asp:ListItem Value="9">September</asp:ListItem>
                        <asp:ListItem Value="10">October</asp:ListItem><asp:ListItem Value="11">November</asp:ListItem><asp:ListItem Value="12">December</asp:ListItem>
                    </asp:DropDownList>
                    <asp:TextBox ID="txtYearly" runat="server" Columns="3" /><br />
                    <asp:RadioButton ID="optTheYearly" runat="server" GroupName="yearly" Text="The" AutoPostBack="true" />
                    <asp:DropDownList ID="cmbDayTypeYearly" runat="server">
                        <asp:ListItem Value="0">First</asp:ListItem><asp:ListItem Value="1">Second</asp:ListItem><asp:ListItem Value="2">Third</asp:ListItem>
                        <asp:ListItem Value="3">Fourth</asp:ListItem><asp:ListItem Value="4">Last</asp:ListItem>
                    </asp:DropDownList>
                    <asp:DropDownList ID="cmbDayYearly" runat="server">
                        <asp:ListItem Value="7">Day</asp:ListItem><asp:ListItem Value="8">Weekday</asp:ListItem><asp:ListItem Value="9">Weekend day</asp:ListItem>
                        <asp:ListItem Value="0">Sunday</asp:ListItem><asp:ListItem Value="1">Monday</asp:ListItem><asp:ListItem Value="2">Tuesday</asp:ListItem>
                        <asp:ListItem Value="3">Wednesday</asp:ListItem><asp:ListItem Value="4">Thursday</asp:ListItem><asp:ListItem Value="5">Friday</asp:ListItem>
                        <asp:ListItem Value="6">Saturday</asp:ListItem>
                    </asp:DropDownList>
                    <asp:Label ID="Label9" runat="server" Text="of" />
                    <asp:DropDownList ID="cmbMonth2" runat="server">
                        <asp:ListItem Value="1">January</asp:ListItem><asp:ListItem Value="2">February</asp:ListItem><asp:ListItem Value="3">March</asp:ListItem>
                        <asp:ListItem Value="4">April</asp:ListItem><asp:ListItem Value="5">May</asp:ListItem><asp:ListItem Value="6">June</asp:ListItem>
                        <asp:ListItem Value="7">July</asp:ListItem><asp:ListItem Value="8">August</asp:ListItem><asp:ListItem Value="9">September</asp:ListItem>
                        <asp:ListItem Value="10">October</asp:ListItem><asp:ListItem Value="11">November</asp:ListItem><asp:ListItem Value="12">December</asp:ListItem>
                    </asp:DropDownList>
                </asp:Panel>
                </fieldset>
                <fieldset><legend><asp:Label ID="lblRangeOfRecurrence" runat="server" Text="Range of recurrence" /></legend>
                <asp:Panel ID="PnlRange" runat="server">
                    <asp:Label ID="lblRangeOfRecurrence0" runat="server" Text="Start" /> <asp:TextBox ID="txtDate" runat="server" Columns="10" /><br />
                    <asp:RadioButton ID="optNoEnd" runat="server" GroupName="range" Text="No end date" AutoPostBack="true" /><br />
                    <asp:RadioButton ID="optEndAfter" runat="server" GroupName="range" Text="End after" AutoPostBack="true" />
                    <asp:TextBox ID="txtEndAfter" runat="server" Columns="3" Text="10" /> <asp:Label ID="LblEndAfterDays" runat="server" Text="occurrences" /><br />
                    <asp:RadioButton ID="optEndBy" runat="server" GroupName="range" Text="End by" AutoPostBack="true" />
                    <asp:TextBox ID="txtDateRangeEndBy" runat="server" Columns="10" />
                    <asp:Label ID="lblRangeOfRecurrence1" runat="server" />
                </asp:Panel>
                </fieldset>
            </asp:Panel>
            <asp:Panel ID="Panel1" runat="server">
                <asp:ImageButton ID="ImageBtnSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" />
                <asp:LinkButton ID="lnkSave" runat="server" Text="Save" /> |
                <asp:ImageButton ID="ImageBtnReturn" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Return" OnClientClick="window.close(); return false;" />
                <asp:LinkButton ID="LnkReturn" runat="server" Text="Return" /> |
                <asp:LinkButton ID="lnkRemoveRecurrence" runat="server" Text="Remove recurrence" OnClientClick="return confirm('Remove the recurrence? The other events of the series are deleted.');" />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="PanelUpdateRecurrenceAlert" runat="server" style="display:none">
            <asp:ImageButton ID="imgDeleteButton" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Close" OnClientClick="document.getElementById('PanelUpdateRecurrenceAlert').style.display='none'; return false;" />
            <asp:Label ID="lblTextDesc" runat="server" />
            <asp:Button ID="cmdPnlUpdateCurrentEvent" runat="server" Text="This event" />
            <asp:Button ID="cmdPnlwholeSeries" runat="server" Text="Whole series" />
            <asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" OnClientClick="document.getElementById('PanelUpdateRecurrenceAlert').style.display='none'; return false;" />
        </asp:Panel>
        <asp:HiddenField ID="HiddenFldChkOnSave" runat="server" />
        <asp:HiddenField ID="hdnRepeating" runat="server" />
        <asp:HiddenField ID="HiddenOverwriteRecurrence" runat="server" />
    </form>
</body>
</html>
