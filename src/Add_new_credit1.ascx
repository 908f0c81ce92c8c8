<%@ Control Inherits="my_project.Add_new_credit1" AutoEventWireup="false" %>
<p><asp:Label id="Label1" runat="server" Text="Welcome " />
  <asp:LinkButton id="LinkButton1" runat="server" Text="Users" />
  <asp:LinkButton id="LinkButton2" runat="server" Text="All products" />
  <asp:LinkButton id="LinkButton3" runat="server" Text="Admin settings" />
  <asp:LinkButton id="LinkButton5" runat="server" Text="Advertisements" />
  <asp:LinkButton id="LinkButton8" runat="server" Text="Add branch" />
  <asp:LinkButton id="LinkButton6" runat="server" Text="Back" />
  <asp:LinkButton id="LinkButton4" runat="server" Text="Log out" /></p>
