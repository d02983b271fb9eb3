<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TEList.aspx.vb" Inherits="ElriTec.TEList" MasterPageFile="~/Masterpage.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <form id="form1" runat="server">
        <div>
            <a href="TimeAndExpense.aspx?Page=Time&amp;destinationpage=TEDetail">New slip</a> |
            <a href="../Search/TimeSearch.aspx?Page=Time">Find</a>
        </div>
        <asp:GridView ID="gridTE" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="25">
            <Columns>
                <asp:BoundField DataField="slip_date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundField DataField="clc_user_name" HeaderText="Employee" />
                <asp:BoundField DataField="project_number" HeaderText="Project #" />
                <asp:BoundField DataField="project_name" HeaderText="Project" />
                <asp:BoundField DataField="phase_name" HeaderText="Phase" />
                <asp:BoundField DataField="job_code_name" HeaderText="Job code" />
                <asp:BoundField DataField="description" HeaderText="Description" />
                <asp:BoundField DataField="hours" HeaderText="Hours" />
                <asp:BoundField DataField="total" HeaderText="Total" DataFormatString="{0:0.00}" />
                <asp:TemplateField HeaderText="Status">
                    <ItemTemplate><img src='<%# Eval("completion_image").ToString().Replace("media:///", "../AO_Images/") %>' alt='<%# System.IO.Path.GetFileNameWithoutExtension(Eval("completion_image").ToString()).Replace("slip_", "") %>' /></ItemTemplate>
                </asp:TemplateField>
            </Columns>
            <EmptyDataTemplate>No slips.</EmptyDataTemplate>
        </asp:GridView>
        <asp:Label ID="lblTotal" runat="server" />
    </form>
</asp:Content>
