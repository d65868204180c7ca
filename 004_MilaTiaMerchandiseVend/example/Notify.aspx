<%@ Page Inherits="MilaTia.ShopExample.NotifyPage" %>
<html><head><meta charset="utf-8" /><title>Payment notification</title></head>
<body>
  <paypal:ResponderControl ID="Responder" runat="server" OnPaymentVerified="PaymentVerified"
    OnPaymentError="PaymentError" OnHttpError="HttpError" />
  <shop:OrderProcessingControl ID="Processor" runat="server" PayPalEmailAddress="sales@shop.test"
    OnOrderRetrieved="OrderRetrieved" OnPossibleFraudAttempt="PossibleFraudAttempt" />
  <asp:Label ID="Result" runat="server" />
</body></html>
