<%@ Page Inherits="StoreExample.DefaultPage" AutoEventWireup="false" %>
<%@ Register TagPrefix="store" Namespace="TorriTra.IXNOTRO.Core.UIControls" Assembly="TorriTra.IXNOTRO.Core" %>
<!DOCTYPE html>
<html>
<head><title>Example store</title><link rel="stylesheet" href="style.css" /></head>
<body>
<form id="StoreForm" runat="server">
  <div id="Sidebar">
    <store:CategoryList2 id="Categories" runat="server" />
    <store:SearchBoxForm id="SearchBox" runat="server" />
    <store:MailingListSignupForm id="MailingList" runat="server" />
  </div>
  <div id="Main">
    <h1>Example store</h1>
    <table>
      <tr><th>Site name</th><td><asp:Label id="SiteName" runat="server" /></td></tr>
      <tr><th>Culture</th><td><asp:Label id="SiteCultureCode" runat="server" /></td></tr>
      <tr><th>Last order number</th><td><asp:Label id="LastOrderNumber" runat="server" /></td></tr>
      <tr><th>Standard root</th><td><asp:Label id="SiteStandardRoot" runat="server" /></td></tr>
      <tr><th>Secure root</th><td><asp:Label id="SiteSecureRoot" runat="server" /></td></tr>
    </table>
    <h2>Departments</h2>
    <store:SingleCategoryDisplay id="KitchenDisplay" runat="server" />
    <store:SingleCategoryDisplay id="BooksDisplay" runat="server" />
    <asp:PlaceHolder id="KitchenChildren" runat="server" />
    <h2>Kitchen</h2>
    <asp:DataList id="KitchenGrid" runat="server" RepeatColumns="3" RepeatDirection="Horizontal" />
    <h2>Tea</h2>
    <asp:DataList id="TeaDetails" runat="server" />
    <h2>Price list</h2>
    <asp:DataList id="PriceList" runat="server" />
    <h2>From Amazon</h2>
    <store:SingleProductDisplay id="AmazonProduct" runat="server" ProductID="B000STAND1" />
  </div>
</form>
</body>
</html>
