<%@ Page Inherits="my_project.addtoinvoice" AutoEventWireup="false" %>
<html>
<head><title>Today's orders</title></head>
<body>
<form id="Form1" runat="server">
  <asp:Label id="Label1" runat="server" Text="Today's orders" />
  <asp:DataGrid id="DataGrid1" runat="server">
    <Columns><asp:TemplateColumn /></Columns>
  </asp:DataGrid>
  <asp:Button id="Button1" runat="server" Text="Confirm the invoice" />
  <asp:Label id="Label2" runat="server" />
</form>
</body>
</html>
