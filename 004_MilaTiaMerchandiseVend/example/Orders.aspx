<%@ Page Title="Orders" %>
<html><head><meta charset="utf-8" /><title>Orders</title></head>
<body><form runat="server">
  <h1>Orders</h1>
  <shop:OrdersControl ID="Orders" runat="server" />
</form></body></html>
