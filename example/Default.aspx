<%@ Page Inherits="StoreExample.DefaultPage" %>
<!DOCTYPE html>
<html>
<head><title>Example store</title></head>
<body>
  <h1>Example store</h1>
  <table>
    <tr><th>Site name</th><td><asp:Label id="SiteName" runat="server" /></td></tr>
    <tr><th>Culture</th><td><asp:Label id="SiteCultureCode" runat="server" /></td></tr>
    <tr><th>Last order number</th><td><asp:Label id="LastOrderNumber" runat="server" /></td></tr>
    <tr><th>Standard root</th><td><asp:Label id="SiteStandardRoot" runat="server" /></td></tr>
    <tr><th>Secure root</th><td><asp:Label id="SiteSecureRoot" runat="server" /></td></tr>
  </table>
</body>
</html>
