Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Provides an control that processes orders coming from PayPal when using 
''' PDT (Payment Data Transfer) facility in response to a paid order.
''' </summary>
<ToolboxData("<{0}:OrderProcessingControl runat=""server""> </{0}:OrderProcessingControl>")> _
<LicenseProviderAttribute(GetType(MilaTia.Utilities.LicenseProvider))> _
<CLSCompliant(True)> _
<AspNetHostingPermission(SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal)> _
<AspNetHostingPermission(SecurityAction.InheritanceDemand, Level:=AspNetHostingPermissionLevel.Minimal)> _
Public NotInheritable Class OrderProcessingControl : Inherits CompositeControl

#Region " Private Variables "

    Private m_PayPalEmailAddress As String = "PayPalEmailAddress"

#End Region

#Region " Public Interface "

    Public Sub New()
        LicenseManager.Validate(GetType(OrderProcessingControl), Me)
    End Sub

    ''' <summary>
    ''' Gets or sets the email address of the PayPal account to which payments are to be made.
    ''' </summary>
    ''' <value>A string holding the email address to which payments are to be made</value>
    <Category("Action"), _
     Bindable(False), _
     Localizable(False), _
     DefaultValue("PayPalEmailAddress"), _
     Description("The email address of the PayPal account to which payment is to be made.")> _
    Public Property PayPalEmailAddress() As String
        Get
            Return m_PayPalEmailAddress
        End Get
        Set(ByVal value As String)
            m_PayPalEmailAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the width of the Order Processing Control
    ''' </summary>
    ''' <value>The width of the Payment Processing Control as an Integer.</value>
    Public Shadows ReadOnly Property Width() As Integer
        Get
            Return CInt(MyBase.Width.Value)
        End Get
    End Property

    ''' <summary>
    ''' Gets the height of the Order Processing Control
    ''' </summary>
    ''' <value>The height of the Payment Processing Control as an Integer.</value>
    Public Shadows ReadOnly Property Height() As Integer
        Get
            Return CInt(MyBase.Height.Value)
        End Get
    End Property

    ''' <summary>
    ''' Processes the order for the specified order number.
    ''' </summary>
    ''' <param name="orderNumber">The order number for the order to be processed</param>
    ''' <param name="value">The transaction amount of the order</param>
    ''' <param name="emailAddress">The email address of the buyer of the order</param>
    Public Function ProcessOrder(ByVal orderNumber As String, ByVal value As Single, ByVal emailAddress As String) As Boolean

        Dim order As SalesDataSet.OrdersRow = Orders.GetOrder(orderNumber, False)

        If Not order Is Nothing Then

            If m_PayPalEmailAddress <> emailAddress OrElse CSng(Format(order.Value, "0.00")) <> value Then

                RaiseEvent PossibleFraudAttempt(orderNumber, CStr(value), emailAddress)

            Else

                Orders.SetPaymentStatus(orderNumber, True)

                Dim items As SalesDataSet.OrderItemsDataTable = OrderItems.GetOrderItems(order.ID)

                RaiseEvent OrderRetrieved(order, items)

                Return True

            End If

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Raised once the order has been retrieved and checked
    ''' </summary>
    ''' <param name="order">The order that has been retrieved from the database</param>
    ''' <param name="orderItems">The order items for the order retrieved from the database</param>
    Public Event OrderRetrieved(ByVal order As SalesDataSet.OrdersRow, ByVal orderItems As SalesDataSet.OrderItemsDataTable)

    ''' <summary>
    ''' Raised where there is a possible fraud attempt because the details don't match what is conatained in the database.
    ''' </summary>
    ''' <param name="orderNumber">The order number for which the details don't match what is conatained in the database.</param>
    ''' <param name="value">The transaction value as passed in by PayPal</param>
    ''' <param name="emailAddress">The email address as passed in by PayPal</param>
    Public Event PossibleFraudAttempt(ByVal orderNumber As String, ByVal value As String, ByVal emailAddress As String)

    Protected Overrides Sub CreateChildControls()
        Controls.Clear()
        If DesignMode = True Then
            Dim label As New Label()
            label.Text = "Order Processing Control"
            Me.Controls.Add(label)
        End If
    End Sub

#End Region

End Class
