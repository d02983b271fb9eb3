<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="DateTimeRangeSelector.ascx.vb" Inherits="ElriTec.DateTimeRangeSelector" %>
<%-- Date range picker: a range name (the names mdlGlobalProcs.gp_selStaticDate knows) fills the two dates in the
     user's date format (fp_DateRange in Masterpage.js); "Custom" leaves them to the user, "-None-" empties them. --%>
<asp:DropDownList ID="ddlrange" runat="server" onchange="fp_DateRange(this);">
    <asp:ListItem Value="-None-" Text="-None-" />
    <asp:ListItem Value="Custom" Text="Custom" />
    <asp:ListItem Value="Today" Text="Today" />
    <asp:ListItem Value="Yesterday" Text="Yesterday" />
    <asp:ListItem Value="This Week" Text="This Week" />
    <asp:ListItem Value="Last Week" Text="Last Week" />
    <asp:ListItem Value="Next Week" Text="Next Week" />
    <asp:ListItem Value="This Month" Text="This Month" />
    <asp:ListItem Value="Last Month" Text="Last Month" />
    <asp:ListItem Value="Next Month" Text="Next Month" />
    <asp:ListItem Value="Month To Date" Text="Month To Date" />
    <asp:ListItem Value="This Quarter" Text="This Quarter" />
    <asp:ListItem Value="Last Quarter" Text="Last Quarter" />
    <asp:ListItem Value="Quarter To Date" Text="Quarter To Date" />
    <asp:ListItem Value="This Year" Text="This Year" />
    <asp:ListItem Value="Last Year" Text="Last Year" />
    <asp:ListItem Value="Year To Date" Text="Year To Date" />
    <asp:ListItem Value="Last 7 Days" Text="Last 7 Days" />
    <asp:ListItem Value="Last 30 Days" Text="Last 30 Days" />
    <asp:ListItem Value="Last 12 Months" Text="Last 12 Months" />
</asp:DropDownList>
<asp:TextBox ID="txtfromdate" runat="server" Width="90" onchange="fp_DateRangeCustom(this);" />
-
<asp:TextBox ID="txttodate" runat="server" Width="90" onchange="fp_DateRangeCustom(this);" />
<asp:HiddenField ID="AODateFormat" runat="server" />
