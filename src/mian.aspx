<%@ Page Inherits="my_project.mian" AutoEventWireup="false" %>
<html>
<head><title>Log in</title></head>
<body>
<form id="Form1" runat="server">
  <p>User id: <asp:TextBox id="TextBox1" runat="server" /></p>
  <p>Password: <asp:TextBox id="TextBox2" runat="server" TextMode="Password" /></p>
  <p>User key: <asp:DropDownList id="DropDownList1" runat="server">
    <asp:ListItem Value="0" Text="Admin" />
    <asp:ListItem Value="1" Text="Customer" Selected="True" />
  </asp:DropDownList></p>
  <asp:Button id="Button1" runat="server" Text="Log in" />
  <asp:Label id="Label1" runat="server" />
</form>
</body>
</html>
