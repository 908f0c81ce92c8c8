<%@ Page Inherits="my_project.Add_new_branch" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc1" TagName="Add_new_branch1" Src="Add_new_branch1.ascx" %>
<%@ Register TagPrefix="cc1" Namespace="BunnyBear" Assembly="BunnyBear" %>
<html>
<head><title>Add a new branch</title></head>
<body>
<form id="Form1" runat="server">
  <uc1:Add_new_branch1 id="Add_new_branch11" runat="server" />
  <table id="Table1" runat="server">
    <tr><td>Branch name</td><td><asp:TextBox id="TextBox1" runat="server" /></td></tr>
    <tr><td>Country</td><td><asp:TextBox id="TextBox2" runat="server" /></td></tr>
    <tr><td></td><td><asp:ImageButton id="ImageButton1" runat="server" ImageUrl="add.gif" AlternateText="Add branch" Width="80" Height="24" BorderWidth="1" /></td></tr>
  </table>
  <table id="Table2" runat="server">
    <tr><td>From branch</td><td><asp:TextBox id="TextBox3" runat="server" /></td></tr>
    <tr><td>To branch</td><td><asp:DropDownList id="DropDownList1" runat="server" /></td></tr>
    <tr><td>Distance</td><td><asp:TextBox id="TextBox4" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button id="Button1" runat="server" Text="Save distance" /></td></tr>
  </table>
  <cc1:msgBox id="MsgBox1" runat="server" />
</form>
</body>
</html>
