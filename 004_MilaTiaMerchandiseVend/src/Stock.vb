' Stock provides the data access for the Stock table in the MerchandiseVendDB database. It adds,
' updates and deletes records, sets a record's quantity or image, and reads the catalogue back as
' typed SalesDataSet tables or single rows. Each method that issues SQL opens its own
' OleDbConnection from the configured connection string, runs one parameterised command and closes
' the connection in a Finally block. The class has no fields, so no connection or state is shared
' between calls and no call order is needed. The listing and single-row queries leave ImageData
' out, so image bytes are read only through GetStockImage.
Imports System.Data.OleDb
Imports System.Web.Configuration

''' <summary>
''' All members are Shared and the class keeps no state. Callers use it as a set of static database
''' helpers.
''' </summary>
<CLSCompliant(True)> _
Public NotInheritable Class Stock
    ''' <summary>
    ''' Inserts one new stock row from the given values. The row's ID is not part of the insert and
    ''' is not returned to the caller.
    ''' </summary>
    Public Shared Sub AddStockItem( _
    ByVal description As String, _
    ByVal artist As String, _
    ByVal price As Single, _
    ByVal deliveryCost As Single, _
    ByVal quantity As Integer, _
    ByVal imageData As Byte())

        Dim SalesDBConnection As OleDbConnection = Nothing

        ' The connection is declared outside the Try so that the Finally block can reach it. It is
        ' still Nothing if the connection string lookup or the constructor throws.
        Try
            ' Establish connection and execute query
            SalesDBConnection = New OleDbConnection( _
                WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim insertCommand As OleDbCommand = SalesDBConnection.CreateCommand()
            insertCommand.CommandType = CommandType.Text
            insertCommand.CommandText = _
                "INSERT INTO Stock ([Description], [Artist], [Price], [DeliveryCost], [Quantity], [ImageData]) VALUES(?, ?, ?, ?, ?, ?)"

            ' OleDb binds parameters by position, not by name. These Add calls must stay in the
            ' same order as the columns in the VALUES list. Reordering them would store values in
            ' the wrong columns without raising an error.
            insertCommand.Parameters.Add("@Description", OleDbType.VarChar).Value = description
            insertCommand.Parameters.Add("@Artist", OleDbType.VarChar).Value = artist
            insertCommand.Parameters.Add("@Price", OleDbType.Numeric).Value = price
            insertCommand.Parameters.Add("@DeliveryCost", OleDbType.Numeric).Value = deliveryCost
            insertCommand.Parameters.Add("@Quantity", OleDbType.Integer).Value = quantity
            insertCommand.Parameters.Add("@ImageData", OleDbType.LongVarBinary).Value = imageData

            insertCommand.ExecuteNonQuery()
        Finally
            ' The Nothing check covers a failure before the connection is created. The State check
            ' skips Close when Open itself failed.
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row with the given ID. If no row matches, ExecuteNonQuery affects zero rows and
    ''' no error is raised.
    ''' </summary>
    Public Shared Sub DeleteStockItem(ByVal ID As Integer)
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            SalesDBConnection = New OleDbConnection( _
                WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim deleteCommand As OleDbCommand = SalesDBConnection.CreateCommand()
            deleteCommand.CommandType = CommandType.Text
            deleteCommand.CommandText = _
                "DELETE FROM [Stock] WHERE [ID] = ?"

            deleteCommand.Parameters.Add("@ID", OleDbType.Integer).Value = ID

            deleteCommand.ExecuteNonQuery()
        Finally
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Queries and returns all items for sale.
    ''' </summary>
    Public Shared Function GetStock() As SalesDataSet.StockDataTable
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            ' Establish connection and execute query
            SalesDBConnection = New OleDbConnection( _
                WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim getStockCmd As OleDbCommand = SalesDBConnection.CreateCommand()

            getStockCmd.CommandType = CommandType.Text
            ' Returns every row, including those with zero quantity, sorted by artist and then by
            ' description. GetAvailableStock is the filtered variant.
            getStockCmd.CommandText = "SELECT ID, Description, Artist, Price, DeliveryCost, Quantity FROM [Stock] Order By Artist, Description"

            Dim adapter As New OleDbDataAdapter(getStockCmd)
            Dim stockTable As New SalesDataSet.StockDataTable()
            ' The connection is already open, so Fill leaves it open. The Finally block below is
            ' what closes it. The filled table is disconnected and stays usable afterwards.
            adapter.Fill(stockTable)

            ' Returning inside the Try still runs the Finally block. The connection is closed
            ' before the caller receives the table.
            Return stockTable
        Finally
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Queries and returns all stock with the artist
    ''' </summary>
    Public Shared Function GetStock(ByVal artist As String) As SalesDataSet.StockDataTable
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            ' Establish connection and execute query
            SalesDBConnection = New OleDbConnection( _
                WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim getStockCmd As OleDbCommand = SalesDBConnection.CreateCommand()

            getStockCmd.CommandType = CommandType.Text
            ' Matches the artist by equality on the single positional parameter. Stock from other
            ' artists is never included.
            getStockCmd.CommandText = "SELECT ID, Description, Artist, Price, DeliveryCost, Quantity FROM [Stock] WHERE Artist = ? Order By Artist, Description"

            getStockCmd.Parameters.Add("@Artist", OleDbType.VarChar).Value = artist
            Dim adapter As New OleDbDataAdapter(getStockCmd)
            Dim stockTable As New SalesDataSet.StockDataTable()
            adapter.Fill(stockTable)

            Return stockTable
        Finally
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs a full single-row query through GetStockItem just to read the price. A caller that also
    ''' needs the description pays for a second query.
    ''' </summary>
    Public Shared Function GetStockItemPrice(ByVal ID As Integer) As Single
        Dim currentItem As SalesDataSet.StockRow = GetStockItem(ID)
        ' Returns 0 when no stock record has this ID.
        If currentItem Is Nothing Then
            Return 0
        End If
        Return currentItem.Price
    End Function

    ''' <summary>
    ''' Save any changes to the database.
    ''' </summary>
    Public Shared Sub UpdateStockItem( _
    ByVal ID As Integer, _
    ByVal description As String, _
    ByVal artist As String, _
    ByVal price As Single, _
    ByVal deliveryCost As String, _
    ByVal quantity As Integer)

        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            SalesDBConnection = New OleDbConnection( _
              WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim updateCommand As OleDbCommand = SalesDBConnection.CreateCommand()
            updateCommand.CommandType = CommandType.Text
            ' The SET columns come first and the ID comes last. The parameters below are added in
            ' exactly that order, because placeholders are matched by position.
            updateCommand.CommandText = _
                "UPDATE [Stock] SET [Description] = ?, [Artist] = ?, [Price] = ?, [deliveryCost] = ?, [Quantity] = ? WHERE [ID] = ?"

            updateCommand.Parameters.Add("@Description", OleDbType.VarChar).Value = description
            updateCommand.Parameters.Add("@Artist", OleDbType.VarChar).Value = artist
            updateCommand.Parameters.Add("@Price", OleDbType.Numeric).Value = price
            updateCommand.Parameters.Add("@DeliveryCost", OleDbType.Numeric).Value = deliveryCost
            updateCommand.Parameters.Add("@Quantity", OleDbType.Numeric).Value = quantity
            updateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = ID

            updateCommand.ExecuteNonQuery()
        Finally
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Queries the database for a single stock item and returns it
    ''' </summary>
    Public Shared Function GetStockItem(ByVal ID As Integer) As SalesDataSet.StockRow
        ' Returns the typed row for one ID. The row is detached from any connection and carries no
        ' image bytes, because ImageData is not selected.
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            ' Establish connection and execute query
            SalesDBConnection = New OleDbConnection( _
              WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim getStockItemCmd As OleDbCommand = SalesDBConnection.CreateCommand()

            getStockItemCmd.CommandType = CommandType.Text
            getStockItemCmd.CommandText = "SELECT ID, Description, Artist, Price, DeliveryCost, Quantity FROM Stock WHERE ID = ?"

            getStockItemCmd.Parameters.Add("@ID", OleDbType.Integer).Value = ID

            Dim adapter As New OleDbDataAdapter(getStockItemCmd)
            Dim stockTable As New SalesDataSet.StockDataTable()
            adapter.Fill(stockTable)

            ' A row is returned only when exactly one record matched. Zero matches, or more than
            ' one, give Nothing, which GetStockItemPrice and GetStockDescription rely on.
            If stockTable.Count = 1 Then
                Return stockTable(0)
            Else
                Return Nothing
            End If
        Finally
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Queries the database for a stock description
    ''' </summary>
    Public Shared Function GetStockDescription(ByVal ID As Integer) As String
        ' Reuses GetStockItem and maps a missing record to an empty string instead of Nothing.
        Dim currentItem As SalesDataSet.StockRow = GetStockItem(ID)
        If currentItem Is Nothing Then
            Return ""
        End If
        Return currentItem.Description
    End Function


    ''' <summary>
    ''' Reads only the ImageData column for one stock ID. It is kept apart from the listing queries
    ''' so that image bytes load only when asked for.
    ''' </summary>
    Public Shared Function GetStockImage(ByVal stockID As Integer) As Byte()

        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            ' Establish connection and execute query
            SalesDBConnection = New OleDbConnection( _
                WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim getStockImageCmd As OleDbCommand = SalesDBConnection.CreateCommand()

            getStockImageCmd.CommandType = CommandType.Text

            getStockImageCmd.CommandText = _
            "SELECT ImageData FROM Stock WHERE ID = ?"

            getStockImageCmd.Parameters.Add("@ID", OleDbType.Integer).Value = stockID

            Dim adapter As New OleDbDataAdapter(getStockImageCmd)
            Dim stockItemImage As New DataTable()

            adapter.Fill(stockItemImage)

            ' The single matched row's first column holds the image bytes and is cast to a Byte
            ' array. If no row matches, the result is Nothing.
            If stockItemImage.Rows.Count = 1 Then
                Return CType(stockItemImage.Rows(0)(0), Byte())
            Else
                Return Nothing
            End If
        Finally
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Save any changes to the database.
    ''' </summary>
    ''' <param name="imageData"></param>
    ''' <param name="ID"></param>
    Public Shared Sub UpdateStockItemImage( _
    ByVal ID As Integer, _
    ByVal imageData As Byte())

        ' Overwrites the stored image for one ID and leaves every other column untouched. An ID
        ' with no row changes nothing.
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            SalesDBConnection = New OleDbConnection( _
              WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim updateCommand As OleDbCommand = SalesDBConnection.CreateCommand()
            updateCommand.CommandType = CommandType.Text
            updateCommand.CommandText = _
                "UPDATE [Stock] SET [ImageData] = ? WHERE [ID] = ?"

            ' The image parameter comes before the ID to match the positional order of the SET and
            ' WHERE placeholders.
            updateCommand.Parameters.Add("@ImageData", OleDbType.LongVarBinary).Value = imageData
            updateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = ID

            updateCommand.ExecuteNonQuery()

        Finally
            If Not SalesDBConnection Is Nothing AndAlso SalesDBConnection.State = ConnectionState.Open Then
                SalesDBConnection.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Save any changes to the database.
    ''' </summary>
    ''' <param name="newCount"></param>
    ''' <param name="ID"></param>
    Public Shared Sub UpdateStockItemCount(ByVal ID As Integer, ByVal newCount As Integer)
        ' Writes newCount as the absolute quantity. It does not add to or subtract from the stored
        ' value, so any adjustment must be worked out by the caller first.
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            SalesDBConnection = New OleDbConnection( _
               WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim updateCommand As OleDbCommand = SalesDBConnection.CreateCommand()
            updateCommand.CommandType = CommandType.Text
            updateCommand.CommandText = _
                "UPDATE [Stock] SET [Quantity] = ? WHERE [ID] = ?"

            updateCommand.Parameters.Add("@Quantity", OleDbType.Integer).Value = newCount
            updateCommand.Parameters.Add("ID", OleDbType.VarChar).Value = ID

            updateCommand.ExecuteNonQuery()
        Finally
            ' Only Nothing is checked here. Close may be called on a connection that never opened
            ' or is already closed.
            If SalesDBConnection IsNot Nothing Then
                SalesDBConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Queries and returns all items for sale for the given artist
    ''' </summary>
    ''' <returns>records found</returns>
    Public Shared Function GetAvailableStock(ByVal artist As String) As SalesDataSet.StockDataTable
        ' Combines the artist filter of GetStock(artist) with the in-stock filter of
        ' GetAvailableStock().
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            ' Establish connection and execute query
            SalesDBConnection = New OleDbConnection(WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim getStockCmd As OleDbCommand = SalesDBConnection.CreateCommand()

            getStockCmd.CommandType = CommandType.Text
            ' Rows with a quantity of zero or below are excluded. For example, stock rows for one
            ' artist with quantities 3, 0 and 1 return only the two rows with quantities 3 and 1.
            getStockCmd.CommandText = "SELECT ID, Description, Artist, Price, DeliveryCost, Quantity FROM [Stock] WHERE [Artist] = ? AND [Quantity] > 0 ORDER BY [Artist], [Description]"

            getStockCmd.Parameters.Add("@ArtistID", OleDbType.VarChar).Value = artist
            Dim adapter As New OleDbDataAdapter(getStockCmd)
            Dim stockTable As New SalesDataSet.StockDataTable
            adapter.Fill(stockTable)

            Return stockTable

        Finally
            If SalesDBConnection IsNot Nothing Then
                SalesDBConnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Queries and returns all items for sale that have a non zero quantity
    ''' </summary>
    Public Shared Function GetAvailableStock() As SalesDataSet.StockDataTable
        ' Returns every in-stock row for all artists, in the same artist-then-description order as
        ' GetStock.
        Dim SalesDBConnection As OleDbConnection = Nothing

        Try
            ' Establish connection and execute query
            SalesDBConnection = New OleDbConnection( _
                WebConfigurationManager.ConnectionStrings("MerchandiseVendDB").ConnectionString)
            SalesDBConnection.Open()

            Dim getStockCmd As OleDbCommand = SalesDBConnection.CreateCommand()

            getStockCmd.CommandType = CommandType.Text
            ' The only condition is Quantity > 0, so no parameters are added to this command.
            getStockCmd.CommandText = "SELECT ID, Description, Artist, Price, DeliveryCost, Quantity FROM [Stock] WHERE [Quantity] > 0 ORDER BY [Artist], [Description]"

            Dim adapter As New OleDbDataAdapter(getStockCmd)

            Dim stockTable As New SalesDataSet.StockDataTable()
            adapter.Fill(stockTable)

            Return stockTable
        Finally
            If SalesDBConnection IsNot Nothing Then
                SalesDBConnection.Close()
            End If
        End Try
    End Function
End Class
