<%@ Control Inherits="my_project.adduser1" AutoEventWireup="false" %>
<p><asp:Label id="Label1" runat="server" Text="Welcome " />
  <asp:LinkButton id="LinkButton2" runat="server" Text="Delete users" />
  <asp:LinkButton id="LinkButton3" runat="server" Text="Customer settings" />
  <asp:LinkButton id="LinkButton5" runat="server" Text="Back" />
  <asp:LinkButton id="LinkButton4" runat="server" Text="Log out" /></p>
