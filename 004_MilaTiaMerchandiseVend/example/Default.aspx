<%@ Page Title="Shop" %>
<html><head><meta charset="utf-8" /><title>Shop</title></head>
<body><form runat="server">
  <h1>Shop</h1>
  <shop:StockControl ID="Stock" runat="server" CheckoutUrl="Checkout.aspx" ImageViewerUrl="Image.aspx"
    ViewButtonImageUrl="view.svg" />
  <p><a href="Stock.aspx">Stock upkeep</a> | <a href="Orders.aspx">Orders</a></p>
</form></body></html>
