Imports System.Runtime.Serialization

''' <summary>
''' Represents a sales shopping cart. Note that the dictionary key is the
''' stock ID.
''' </summary>
<Serializable(), CLSCompliant(True)> _
Friend NotInheritable Class ShoppingCart
    Inherits Dictionary(Of Integer, ShoppingCartItem)

    ''' <summary>
    ''' Tax rate as a percentage, e.g. 17.5 means 17.5%. It starts at 0, so no tax is added until it
    ''' is set.
    ''' </summary>
    Private m_PercentageTax As Single

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Deserialization constructor. Dictionary restores its entries through this, so a serializable
    ''' subclass must pass it on to the base.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        m_PercentageTax = info.GetSingle("PercentageTax")
    End Sub

    ''' <summary>
    ''' Dictionary writes only its own entries, so the tax rate is added here and read back by the
    ''' deserialization constructor.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("PercentageTax", m_PercentageTax)
    End Sub

    ''' <summary>
    ''' Returns the total cost in pounds of the goods within the shopping cart 
    ''' prior to addition of taxes or delivery costs.
    ''' </summary>
    Friend ReadOnly Property PreTaxTotalCost() As Single
        Get
            ' We'll sum up the price for each item by its quantity
            Dim totalCost As Single = 0.0
            For Each item As ShoppingCartItem In Values
                totalCost += item.Price * item.Quantity
            Next

            Return totalCost
        End Get
    End Property

    ''' <summary>
    ''' Returns the total amount of delivery costs for all 
    ''' items within the sales shopping cart.
    ''' </summary>
    Friend ReadOnly Property PreTaxTotalDeliveryCost() As Single
        Get
            ' Here we'll sum up the delivery cost for each item by its quantity
            Dim totalCost As Single = 0.0
            For Each item As ShoppingCartItem In Values
                totalCost += item.DeliveryCost * item.Quantity
            Next

            Return totalCost
        End Get
    End Property

    ''' <summary>
    ''' Returns the total cost in pounds of the items within the shopping cart, 
    ''' including taxes and delivery costs.
    ''' </summary>
    Friend ReadOnly Property TotalCost() As Single
        Get
            ' The tax is already rounded to pence, and the sum is rounded again. Format gives a
            ' "0.00" string that is converted back to Single. Example: 10.00 + 2.50 + 2.19 =
            ' 14.69.
            Return Format(PreTaxTotalCost + PreTaxTotalDeliveryCost + TotalTax, "0.00")
        End Get
    End Property

    ''' <summary>
    ''' Returns the total taxes on the cost of all 
    ''' items within the sales shopping cart.
    ''' </summary>
    Friend ReadOnly Property TotalTax() As Single
        Get
            ' Tax applies to goods and delivery together, rounded to pence. Example: (10.00 +
            ' 2.50) * 0.175 = 2.1875, which becomes 2.19.
            Return Format((PreTaxTotalCost + PreTaxTotalDeliveryCost) * (m_PercentageTax / 100), "0.00")
        End Get
    End Property

    Friend Property PercentageTax() As Single
        Get
            Return m_PercentageTax
        End Get
        Set(ByVal value As Single)
            m_PercentageTax = value
        End Set
    End Property
End Class
