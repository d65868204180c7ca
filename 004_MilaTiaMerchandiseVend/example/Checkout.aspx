<%@ Page Title="Checkout" %>
<html><head><meta charset="utf-8" /><title>Checkout</title></head>
<body><form runat="server">
  <h1>Checkout</h1>
  <asp:ValidationSummary ID="Errors" runat="server" />
  <shop:CheckoutControl ID="Checkout" runat="server" PayPalEmailAddress="sales@shop.test"
    PayPalPaymentDescription="MilaTia merchandise" PercentageTax="20" />
  <p><a href="Default.aspx">Back to the shop</a></p>
</form></body></html>
