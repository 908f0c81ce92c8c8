<%@ Page Inherits="my_project.select_products" AutoEventWireup="false" %>
<html>
<head><title>Products</title></head>
<body>
<form id="Form1" runat="server">
  <asp:DataGrid id="DataGrid1" runat="server" AllowPaging="True" PageSize="5">
    <Columns><asp:ButtonColumn CommandName="Select" Text="Select" /></Columns>
  </asp:DataGrid>
  <asp:Image id="Image1" runat="server" />
  <p>Quantity: <asp:TextBox id="TextBox1" runat="server" />
    <asp:Button id="Button1" runat="server" Text="Order" /></p>
  <asp:Label id="Label4" runat="server" Visible="False" Text="Your balance is not enough for this order" />
  <p><asp:Label id="Label1" runat="server" /> <asp:Label id="Label2" runat="server" /> <asp:Label id="Label3" runat="server" /></p>
  <asp:DropDownList id="quan" runat="server" Visible="False" />
  <asp:DropDownList id="dp1" runat="server" Visible="False" />
  <p><asp:LinkButton id="LinkButton1" runat="server" Text="Finish ordering" />
    <asp:LinkButton id="LinkButton2" runat="server" Visible="False" Text="Go to the invoice" />
    <asp:LinkButton id="LinkButton3" runat="server" Enabled="False" Text="Cancel today's orders" /></p>
</form>
</body>
</html>
