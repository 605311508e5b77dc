<%@ Page Inherits="StoreExample.SearchPage" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Search - Example store</title><link rel="stylesheet" href="style.css" /></head>
<body>
<form id="SearchForm" runat="server">
  <h1>Search</h1>
  <asp:DataList id="Results" runat="server" />
  <p><a href="Default.aspx">Back to the store</a></p>
</form>
</body>
</html>
