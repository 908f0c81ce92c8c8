<%@ Page AutoEventWireup="false" %>
<%@ Register TagPrefix="uc1" TagName="adduser" Src="adduser.ascx" %>
<html>
<head><title>Users</title></head>
<body>
<form id="Form1" runat="server">
  <uc1:adduser id="adduser1" runat="server" />
</form>
</body>
</html>
