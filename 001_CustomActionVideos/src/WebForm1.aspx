<%@ Page Language="C#" AutoEventWireup="false" Inherits="CustomActionVideos.WebForm1" %>
<!DOCTYPE html>
<html>
<head>
  <title>Videos</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:DataGrid id="gridVideos" runat="server" AllowPaging="True" PageSize="5" OnPageIndexChanged="OnNewPage"
      CellPadding="3" BorderWidth="1">
      <HeaderStyle Font-Bold="True" />
      <PagerStyle Mode="NumericPages" />
    </asp:DataGrid>
  </form>
</body>
</html>
