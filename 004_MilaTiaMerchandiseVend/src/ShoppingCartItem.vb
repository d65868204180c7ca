''' <summary>
''' Represents a shopping cart item
''' </summary>
<Serializable(), CLSCompliant(True)> _
Friend NotInheritable Class ShoppingCartItem
    Public Property ID() As Integer

    Public Property Description() As String

    Public Property Artist() As String

    Public Property Price() As Single

    Public Property DeliveryCost() As Single

    Public Property Quantity() As Integer

    Public Property ImageData() As Byte()

    ''' <summary>
    ''' Create a ShoppingCartItem from a record in the Stock table
    ''' </summary>
    ''' <param name="stockItem"></param>
    Public Sub New(ByVal stockItem As SalesDataSet.StockRow)
        ' Each value is copied from the row, so later changes to the stock record do not reach
        ' this item.
        ID = stockItem.ID

        Description = stockItem.Description

        Artist = stockItem.Artist

        Price = stockItem.Price

        DeliveryCost = stockItem.DeliveryCost

        ' Quantity starts as the quantity held on the stock row.
        Quantity = stockItem.Quantity

        ' Reading a null column through the typed row throws, so ImageData stays Nothing when the
        ' record has no image. Rows from the GetStock queries never include ImageData.
        If Not stockItem.IsImageDataNull Then
            ImageData = stockItem.ImageData
        End If
    End Sub
End Class
