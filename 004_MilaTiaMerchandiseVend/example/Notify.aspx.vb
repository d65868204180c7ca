Imports System.Collections.Specialized
Imports MilaTia.MerchandiseVend

''' <summary>
''' The payment-notification page PayPal posts to: its ResponderControl has PayPal verify the
''' notification, and a verified payment is handed to OrderProcessingControl.ProcessOrder.
''' What happened is shown on the page.
''' </summary>
Public Class NotifyPage
    Inherits System.Web.UI.Page

    Protected Processor As OrderProcessingControl
    Protected Result As System.Web.UI.WebControls.Label

    Protected Sub PaymentVerified(orderNumber As String, value As Single, emailAddress As String, payPalData As NameValueCollection)
        If Not Processor.ProcessOrder(orderNumber, value, emailAddress) Then Result.Text &= "Order " & orderNumber & " not marked paid."
    End Sub

    Protected Sub OrderRetrieved(order As SalesDataSet.OrdersRow, orderItems As SalesDataSet.OrderItemsDataTable)
        Result.Text &= "Order " & order.ID & " marked paid."
    End Sub

    Protected Sub PossibleFraudAttempt(orderNumber As String, value As String, emailAddress As String)
        Result.Text &= "Possible fraud attempt: order " & orderNumber & ", " & value & " to " & emailAddress & ". "
    End Sub

    Protected Sub PaymentError(orderNumber As String, payPalResponse As String)
        Result.Text &= "Payment for order " & orderNumber & " not verified: " & payPalResponse
    End Sub

    Protected Sub HttpError(orderNumber As String, statusCode As System.Net.HttpStatusCode)
        Result.Text &= "PayPal answered HTTP " & CInt(statusCode) & " for order " & orderNumber
    End Sub

End Class
