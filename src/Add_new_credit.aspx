<%@ Page AutoEventWireup="false" %>
<%@ Register TagPrefix="uc1" TagName="Add_new_credit1" Src="Add_new_credit1.ascx" %>
<html>
<head><title>Add credit</title></head>
<body>
<form id="Form1" runat="server">
  <uc1:Add_new_credit1 id="Add_new_credit11" runat="server" />
</form>
</body>
</html>
