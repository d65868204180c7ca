Imports System.Data.OleDb
Imports System.Web.Configuration

''' <summary>
''' Provides operations and access to the orders storeed by the shopping basket. 
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class Orders

#Region " Public Interface "

    ''' <summary>
    ''' Creates a new order.
    ''' </summary>
    ''' <param name="emailAddress">The email address from which the order was placed.</param>
    ''' <param name="firstName">The buyer's first name.</param>
    ''' <param name="surname">The buyer's surname.</param>
    ''' <param name="address1">The buyer's first address line.</param>
    ''' <param name="address2">The buyer's second address line.</param>
    ''' <param name="address3">The buyer's third address line.</param>
    ''' <param name="city">The buyer's city.</param>
    ''' <param name="postCode">The buyer's postcode.</param>
    ''' <param name="country">The buyer's country.</param>
    ''' <param name="taxPercent">The percentage of tax applicable to the order.</param>
    ''' <returns>A string containing the order ID of the newly created order.</returns>
    Public Shared Function CreateOrder(ByVal emailAddress As String, _
                                       ByVal firstName As String, _
                                       ByVal surname As String, _
                                       ByVal address1 As String, _
                                       ByVal address2 As String, _
                                       ByVal address3 As String, _
                                       ByVal city As String, _
                                       ByVal postCode As String, _
                                       ByVal country As String, _
                                       ByVal taxPercent As Single) As String

        Dim connection As OleDbConnection = Nothing

        Try
            Dim newID As String = Format(Now.Year, "0000") & Format(Now.Month, "00") & Format(Now.Day, "00") & Now.TimeOfDay.Ticks
            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()

            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "INSERT INTO [Orders] ([ID], [EmailAddress], [OrderDate], [FirstName], [Surname], [Address1], [Address2], [Address3], [City], [PostCode], [Country], [TaxPercent])" & _
                                 " VALUES(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

            sqlCmd.Parameters.Add("@ID", System.Data.OleDb.OleDbType.VarChar).Value = newID
            sqlCmd.Parameters.Add("@EmailAddress", System.Data.OleDb.OleDbType.VarChar).Value = emailAddress
            sqlCmd.Parameters.Add("@OrderDate", System.Data.OleDb.OleDbType.Date).Value = Now
            sqlCmd.Parameters.Add("@FirstName", System.Data.OleDb.OleDbType.VarChar).Value = firstName
            sqlCmd.Parameters.Add("@Surname", System.Data.OleDb.OleDbType.VarChar).Value = surname
            sqlCmd.Parameters.Add("@Address1", System.Data.OleDb.OleDbType.VarChar).Value = address1
            sqlCmd.Parameters.Add("@Address2", System.Data.OleDb.OleDbType.VarChar).Value = address2
            sqlCmd.Parameters.Add("@Address3", System.Data.OleDb.OleDbType.VarChar).Value = address3
            sqlCmd.Parameters.Add("@City", System.Data.OleDb.OleDbType.VarChar).Value = city
            sqlCmd.Parameters.Add("@PostCode", System.Data.OleDb.OleDbType.VarChar).Value = postCode
            sqlCmd.Parameters.Add("@Country", System.Data.OleDb.OleDbType.VarChar).Value = country
            sqlCmd.Parameters.Add("@TaxPercent", System.Data.OleDb.OleDbType.Numeric).Value = taxPercent

            sqlCmd.ExecuteNonQuery()

            Return newID
        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Deletes the order that matches the specified order number.
    ''' </summary>
    ''' <param name="ID">The order number of the order to be deleted.</param>
    ''' <remarks>Deleting an order will also delete all order itel associated with the order.</remarks>
    Public Shared Sub DeleteOrder(ByVal ID As String)

        Dim connection As OleDbConnection = Nothing
        Dim transaction As OleDbTransaction = Nothing

        Try

            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            transaction = connection.BeginTransaction()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()

            sqlCmd.Transaction = transaction
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "DELETE FROM [OrderItems] WHERE [OrderID] = ?"
            sqlCmd.Parameters.Add("@OrderID", System.Data.OleDb.OleDbType.VarChar).Value = ID
            sqlCmd.ExecuteNonQuery()

            sqlCmd = connection.CreateCommand()

            'Delete the order
            sqlCmd.Transaction = transaction
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "DELETE FROM [Orders] WHERE [ID] = ?"
            sqlCmd.Parameters.Add("@ID", System.Data.OleDb.OleDbType.VarChar).Value = ID
            sqlCmd.ExecuteNonQuery()

            transaction.Commit()
        Catch
            If Not transaction Is Nothing Then transaction.Rollback()
            Throw
        Finally
            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Retrieves the order that matches the specified order key and thePayment confirmation status. 
    ''' </summary>
    ''' <param name="orderNumber">The order key of the order to be retrieved.</param>
    ''' <param name="paymentConfirmed">Whether or not payment has been confirmed by the client.</param>
    ''' <returns>An OrderRow object.</returns>
    ''' <remarks>This method can be useful in checking an order when receiving a response from PayPal via the IPN receiver page.</remarks>
    Public Shared Function GetOrder(ByVal orderNumber As String, ByVal paymentConfirmed As Boolean) As SalesDataSet.OrdersRow

        Dim connection As OleDbConnection = Nothing
        Try
            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "SELECT  O.ID, O.EmailAddress, O.OrderDate, O.FirstName, O.Surname, O.Address1," & _
                                 " O.Address2, O.Address3, O.City, O.PostCode, O.Country, O.PaymentConfirmed," & _
                                 " O.TaxPercent, SUM((OI.Price + OI.DeliveryCost)  * OI.Quantity) * (O.TaxPercent / 100) AS [Tax]," & _
                                 " SUM((OI.Price + OI.DeliveryCost)  * OI.Quantity) + (SUM((OI.Price + OI.DeliveryCost)  * OI.Quantity) * (O.TaxPercent / 100)) AS [Value]" & _
                                 " FROM [Orders] O, [OrderItems] OI, [Stock] S" & _
                                 " WHERE O.ID = ? AND O.PaymentConfirmed = " & CInt(paymentConfirmed) & _
                                 " AND OI.OrderID = O.ID AND OI.StockID = S.ID" & _
                                 " GROUP BY O.ID, O.EmailAddress, O.OrderDate, O.FirstName, O.Surname, O.Address1," & _
                                 " O.Address2, O.Address3, O.City, O.PostCode, O.Country, O.PaymentConfirmed, O.TaxPercent"
            sqlCmd.Parameters.Add("@ID", System.Data.OleDb.OleDbType.VarChar).Value = orderNumber

            Dim adapter As New OleDbDataAdapter(sqlCmd)
            Dim ordersTable As New SalesDataSet.OrdersDataTable()
            adapter.Fill(ordersTable)

            If ordersTable.Count = 1 Then

                Return ordersTable(0)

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
    ''' Retrieves all orders.
    ''' </summary>
    ''' <returns>An OrdersDataTable object.</returns>
    Public Shared Function GetOrders() As SalesDataSet.OrdersDataTable

        Dim connection As OleDbConnection = Nothing
        Try
            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "SELECT  O.ID, O.EmailAddress, O.OrderDate, O.FirstName, O.Surname, O.Address1," & _
                                 " O.Address2, O.Address3, O.City, O.PostCode, O.Country, O.PaymentConfirmed," & _
                                 " O.TaxPercent, SUM((OI.Price + OI.DeliveryCost) * OI.Quantity) * (O.TaxPercent / 100) AS [Tax]," & _
                                 " SUM((OI.Price + OI.DeliveryCost)  * OI.Quantity) + (SUM((OI.Price + OI.DeliveryCost)  * OI.Quantity) * (O.TaxPercent / 100)) AS [Value]" & _
                                 " FROM [Orders] O, [OrderItems] OI, [Stock] S" & _
                                 " WHERE OI.OrderID = O.ID AND OI.StockID = S.ID" & _
                                 " GROUP BY O.ID, O.EmailAddress, O.OrderDate, O.FirstName, O.Surname, O.Address1," & _
                                 " O.Address2, O.Address3, O.City, O.PostCode, O.Country, O.PaymentConfirmed, O.TaxPercent" & _
                                 " ORDER BY O.OrderDate DESC"

            Dim adapter As New OleDbDataAdapter(sqlCmd)
            Dim ordersTable As New SalesDataSet.OrdersDataTable()
            adapter.Fill(ordersTable)

            Return ordersTable

        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Set the payment status of an order
    ''' </summary>
    ''' <param name="orderNumber">The order number for which to set the status</param>
    ''' <param name="confirmed">Payment status</param>
    Public Shared Sub SetPaymentStatus(ByVal orderNumber As String, ByVal confirmed As Boolean)

        Dim connection As OleDbConnection = Nothing
        Try
            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()
            sqlCmd.CommandText = "UPDATE [Orders] SET [PaymentConfirmed] = ? WHERE [ID] = ?"
            sqlCmd.Parameters.Add("@PaymentConfirmed", System.Data.OleDb.OleDbType.Integer).Value = CInt(confirmed)
            sqlCmd.Parameters.Add("@ID", System.Data.OleDb.OleDbType.VarChar).Value = orderNumber
            sqlCmd.ExecuteNonQuery()

        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Updates an existing order
    ''' </summary>
    ''' <param name="ID">The order key of the order to be updated</param>
    ''' <param name="emailAddress">The email address from which the order was placed.</param>
    ''' <param name="orderDate">The date on which the order was placed.</param>
    ''' <param name="firstName">The buyer's first name.</param>
    ''' <param name="surname">The buyer's surname.</param>
    ''' <param name="address1">The buyer's first address line.</param>
    ''' <param name="address2">The buyer's second address line.</param>
    ''' <param name="address3">The buyer's third address line.</param>
    ''' <param name="city">The buyer's city.</param>
    ''' <param name="postCode">The buyer's postcode.</param>
    ''' <param name="country">The buyer's country.</param>
    ''' <param name="paymentConfirmed">Whether or not payment has been confirmed by the client.</param>
    ''' <param name="taxPercent">The percentage of tax applicable to the order.</param>
    ''' <param name="value">The total value of the order.</param>
    Public Shared Sub UpdateOrder(ByVal ID As String, _
                                  ByVal emailAddress As String, _
                                  ByVal orderDate As Date, _
                                  ByVal firstName As String, _
                                  ByVal surname As String, _
                                  ByVal address1 As String, _
                                  ByVal address2 As String, _
                                  ByVal address3 As String, _
                                  ByVal city As String, _
                                  ByVal postCode As String, _
                                  ByVal country As String, _
                                  ByVal paymentConfirmed As Boolean, _
                                  ByVal taxPercent As Single, _
                                  ByVal value As Single)

        Dim connection As OleDbConnection = Nothing
        Try

            connection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString())
            connection.Open()
            Dim sqlCmd As OleDbCommand = connection.CreateCommand()

            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = "UPDATE [Orders] SET [EmailAddress] = ?, [OrderDate] = ?, [FirstName] = ?, [Surname] = ?, [Address1] = ?, " & _
                                 "[Address2] = ?, [Address3] = ?, [City] = ?, [PostCode] = ?, [Country] = ?, [PaymentConfirmed] = ?, " & _
                                 "[TaxPercent] = ? WHERE [ID] = ?"

            sqlCmd.Parameters.Add("@EmailAddress", System.Data.OleDb.OleDbType.VarChar).Value = emailAddress
            sqlCmd.Parameters.Add("@OrderDate", System.Data.OleDb.OleDbType.Date).Value = orderDate
            sqlCmd.Parameters.Add("@FirstName", System.Data.OleDb.OleDbType.VarChar).Value = firstName
            sqlCmd.Parameters.Add("@Surname", System.Data.OleDb.OleDbType.VarChar).Value = surname
            sqlCmd.Parameters.Add("@Address1", System.Data.OleDb.OleDbType.VarChar).Value = address1
            sqlCmd.Parameters.Add("@Address2", System.Data.OleDb.OleDbType.VarChar).Value = address2
            sqlCmd.Parameters.Add("@Address3", System.Data.OleDb.OleDbType.VarChar).Value = address3
            sqlCmd.Parameters.Add("@City", System.Data.OleDb.OleDbType.VarChar).Value = city
            sqlCmd.Parameters.Add("@PostCode", System.Data.OleDb.OleDbType.VarChar).Value = postCode
            sqlCmd.Parameters.Add("@Country", System.Data.OleDb.OleDbType.VarChar).Value = country
            sqlCmd.Parameters.Add("@PaymentConfirmed", System.Data.OleDb.OleDbType.Integer).Value = CInt(paymentConfirmed)
            sqlCmd.Parameters.Add("@TaxPercent", System.Data.OleDb.OleDbType.Numeric).Value = taxPercent
            sqlCmd.Parameters.Add("@ID", System.Data.OleDb.OleDbType.VarChar).Value = ID

            sqlCmd.ExecuteNonQuery()

        Finally

            If Not connection Is Nothing Then
                If connection.State = ConnectionState.Open Then connection.Close()
            End If

        End Try

    End Sub

#End Region

End Class
