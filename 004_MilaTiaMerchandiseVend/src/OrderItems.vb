Imports System.Data.OleDb
Imports System.Web.Configuration

''' <summary>
''' Provides operations and access to the order items storeed by the shopping basket for a specified order ID. 
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class OrderItems

#Region " Public Interface "

    ''' <summary>
    ''' Retrieves the order items for the specified order ID 
    ''' </summary>
    ''' <param name="orderNumber">The order number for which to retrieve the order items.</param>
    ''' <returns>An OrderItemsDataTable Object</returns>
    Public Shared Function GetOrderItems(ByVal orderNumber As String) As SalesDataSet.OrderItemsDataTable

        Dim connection As OleDbConnection = Nothing

        Try

            Dim items As New SalesDataSet.OrderItemsDataTable
            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "SELECT OI.ID, OI.OrderID, S.ID As [StockID], S.Description, S.Artist, OI.Price, OI.DeliveryCost, OI.Quantity" & _
                                 " FROM OrderItems OI, Stock S" & _
                                 " WHERE OI.OrderID = ? AND OI.StockID = S.ID"
            sqlCmd.Parameters.Add("@OrderID", System.Data.OleDb.OleDbType.VarChar).Value = orderNumber

            Dim adapter As New OleDbDataAdapter(sqlCmd)

            adapter.Fill(items)

            Return items

        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Deletes the order item that matches the spcified ID.
    ''' </summary>
    ''' <param name="ID">The Id of the order item to delete.</param>
    Public Shared Sub DeleteOrderItem(ByVal ID As Integer)

        Dim connection As OleDbConnection = Nothing

        Try
            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()

            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "DELETE FROM [OrderItems] WHERE [ID] = ?"

            sqlCmd.Parameters.Add("@ID", System.Data.OleDb.OleDbType.Integer).Value = ID

            sqlCmd.ExecuteNonQuery()
        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Adds an item of stock to the order of the specified order number.
    ''' </summary>
    ''' <param name="orderNumber">The order to which to add an item of stock.</param>
    ''' <param name="stockID">The ID of the item of stock to add to the order.</param>
    ''' <param name="quantity">The number of the item of stock to order.</param>
    ''' <param name="price">The price of the stock item for the order.</param>
    ''' <param name="deliveryCost">The delivery cost for the stock item for the order.</param>
    Public Shared Sub AddItemToOrder(ByVal orderNumber As String, ByVal stockID As Integer, ByVal quantity As Integer, ByVal price As Single, ByVal deliveryCost As Single)

        Dim connection As OleDbConnection = Nothing

        Try

            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()

            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "INSERT INTO [OrderItems] ([OrderID], [StockID], [Quantity], [Price], [DeliveryCost])" & _
                                 " VALUES(?,?,?,?,?)"

            sqlCmd.Parameters.Add("@OrderNumber", System.Data.OleDb.OleDbType.VarChar).Value = orderNumber
            sqlCmd.Parameters.Add("@StockID", System.Data.OleDb.OleDbType.Integer).Value = stockID
            sqlCmd.Parameters.Add("@Quantity", System.Data.OleDb.OleDbType.Integer).Value = quantity
            sqlCmd.Parameters.Add("@Price", System.Data.OleDb.OleDbType.Numeric).Value = price
            sqlCmd.Parameters.Add("@DeliveryCost", System.Data.OleDb.OleDbType.Numeric).Value = deliveryCost

            sqlCmd.ExecuteNonQuery()

        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Retrieves the order item that matchs the specified Id.
    ''' </summary>
    ''' <param name="ID">The ID of the order item to retrieve.</param>
    ''' <returns>An OrderItemsRow object</returns>
    Public Shared Function GetOrderItem(ByVal ID As Integer) As SalesDataSet.OrderItemsRow

        Dim connection As OleDbConnection = Nothing

        Try

            Dim items As New SalesDataSet.OrderItemsDataTable
            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()
            sqlCmd.CommandText = "SELECT OI.ID, OI.OrderID, S.ID As [StockID], S.Description, S.Artist, OI.Price, OI.DeliveryCost, OI.Quantity" & _
                                 " FROM OrderItems OI, Stock S" & _
                                 " WHERE OI.ID = " & ID & " AND OI.StockID = S.ID"

            Dim adapter As New OleDbDataAdapter(sqlCmd)

            adapter.Fill(items)

            If items.Count = 1 Then

                Return items(0)

            Else

                Return Nothing

            End If

        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Determines if an item of stock exists in one or more order items 
    ''' </summary>
    ''' <param name="stockID">The ID of the item of stock for which to test.</param>
    ''' <returns>Boolean</returns>
    Public Shared Function OrderItemExistsForStockID(ByVal stockID As Integer) As Boolean

        Dim connection As OleDbConnection = Nothing

        Try

            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()
            sqlCmd.CommandText = "SELECT COUNT(*) FROM [OrderItems] WHERE [StockID] = ?"
            sqlCmd.Parameters.Add("@StockID", OleDbType.Integer).Value = stockID

            Dim outcome As Object = sqlCmd.ExecuteScalar()

            If Not outcome Is Nothing AndAlso IsNumeric(outcome) Then

                Return outcome > 0

            Else

                Return False

            End If

        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Function

#End Region

End Class
