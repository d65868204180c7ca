Imports MilaTia.MerchandiseVend

''' <summary>
''' The data calls MerchandiseVend's controls make, each test on a fresh database made from the
''' shipped schema by sqlite3 in a temporary folder; App.config names it as MerchandiseVendDB
''' (Data Source=|DataDirectory|\shop.db) and the test points DataDirectory at the folder.
''' </summary>
Public Class MerchandiseVendDataTests

    ''' <summary>
    ''' Arbitrary bytes stored with each new stock item; tests compare them byte for byte after a
    ''' round trip.
    ''' </summary>
    Private ReadOnly Image As Byte() = {137, 80, 78, 71, 0, 255}

    Public Sub New()
        ' The schema file is found five folders above the test binaries, under the shop project's
        ' source folder.
        Dim schema = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "004_MilaTiaMerchandiseVend", "src", "MerchandiseVend.sql"))
        Dim folder = NewTempFolder()
        ' sqlite3 gets two arguments, the new shop.db path and a ".read" command for the schema,
        ' and creates the database as it runs that command.
        Using sqlite = Process.Start(New ProcessStartInfo("sqlite3", """" & Path.Combine(folder, "shop.db") & """ "".read " & schema & """") With {.UseShellExecute = False})
            ' Waits up to 10 s. A non-zero exit means the schema failed, so the test fails in its
            ' constructor before any data call.
            Assert.True(sqlite.WaitForExit(10000))
            Assert.Equal(0, sqlite.ExitCode)
        End Using
        ' xUnit makes a new instance for each test, so each test's DataDirectory points to its own
        ' new database.
        AppDomain.CurrentDomain.SetData("DataDirectory", folder)
    End Sub

    Private Function NewStock(description As String, artist As String, price As Single, deliveryCost As Single, quantity As Integer) As Integer
        Stock.AddStockItem(description, artist, price, deliveryCost, quantity, Image)
        ' The new ID is found by artist and description; Single fails if one artist gets the same
        ' description twice.
        Return Stock.GetStock(artist).Rows.Cast(Of SalesDataSet.StockRow)().Single(Function(r) r.Description = description).ID
    End Function

    Private Function Descriptions(table As SalesDataSet.StockDataTable) As String
        ' Descriptions are joined in the order the query returns them, so comparisons check that
        ' order too.
        Return String.Join(",", table.Rows.Cast(Of SalesDataSet.StockRow)().Select(Function(r) r.Description))
    End Function

    Private Function NewOrder(surname As String, taxPercent As Single) As String
        ' Customer fields are fixed and only the surname and tax percent vary; the order ID comes
        ' back as a string.
        Return Orders.CreateOrder("ann@shop.test", "Ann", surname, "1 Road", "Flat 2", "Area", "Town", "AB1 2CD", "UK", taxPercent)
    End Function

    <Fact>
    Public Sub StockIsListedAllByArtistAndAvailableOnlyInArtistAndDescriptionOrder()
        ' The T-shirt has quantity 0, so it appears in the full lists but not in the available
        ' ones; Distinct confirms four separate IDs.
        Dim ids = {NewStock("T-shirt", "Tia", 15, 3, 0), NewStock("Poster", "Mila", 5, 1, 2), NewStock("Mug", "Mila", 9.99F, 2.5F, 3), NewStock("CD", "Tia", 10, 1, 4)}
        Assert.Equal(4, ids.Distinct().Count())

        ' Stock is ordered by artist, then description, and the mug and poster's artist sorts
        ' first.
        Assert.Equal("Mug,Poster,CD,T-shirt", Descriptions(Stock.GetStock()))
        Assert.Equal("CD,T-shirt", Descriptions(Stock.GetStock("Tia")))
        Assert.Equal("Mug,Poster,CD", Descriptions(Stock.GetAvailableStock()))
        Assert.Equal("CD", Descriptions(Stock.GetAvailableStock("Tia")))
    End Sub

    <Fact>
    Public Sub StockItemComesWithoutItsImageWhichGetStockImageGives()
        Dim id = NewStock("Mug", "Mila", 9.99F, 2.5F, 3)

        Dim item = Stock.GetStockItem(id)
        Assert.Equal({"Mug", "Mila"}, {item.Description, item.Artist})
        Assert.Equal(9.99F, item.Price)
        Assert.Equal(2.5F, item.DeliveryCost)
        Assert.Equal(3, item.Quantity)
        ' GetStockItem leaves the image column null; the bytes come only from GetStockImage.
        Assert.True(item.IsImageDataNull())
        Assert.Equal(Image, Stock.GetStockImage(id))
        Assert.Equal(9.99F, Stock.GetStockItemPrice(id))
        Assert.Equal("Mug", Stock.GetStockDescription(id))

        ' No row has id + 1, since only one item exists. The item and image come back Nothing, the
        ' description empty and the price zero.
        Assert.Null(Stock.GetStockItem(id + 1))
        Assert.Equal("", Stock.GetStockDescription(id + 1))
        Assert.Equal(0F, Stock.GetStockItemPrice(id + 1))
        Assert.Null(Stock.GetStockImage(id + 1))
    End Sub

    <Fact>
    Public Sub StockUpdatesLandInTheirColumnsAndDeleteRemovesTheItem()
        Dim id = NewStock("Mug", "Mila", 9.99F, 2.5F, 3)
        Dim other = NewStock("CD", "Mila", 10, 1, 4)

        ' As the stock grid's ObjectDataSource calls it: the delivery cost arrives as text.
        Stock.UpdateStockItem(id, "Big mug", "Tia", 12.5F, "3.25", 7)
        Dim item = Stock.GetStockItem(id)
        Assert.Equal({"Big mug", "Tia"}, {item.Description, item.Artist})
        Assert.Equal({12.5F, 3.25F}, {item.Price, item.DeliveryCost})
        Assert.Equal(7, item.Quantity)

        Stock.UpdateStockItemImage(id, New Byte() {1, 2, 3})
        Assert.Equal(New Byte() {1, 2, 3}, Stock.GetStockImage(id))
        ' A count change touches only its own row, not the other item.
        Stock.UpdateStockItemCount(id, 5)
        Assert.Equal(5, Stock.GetStockItem(id).Quantity)
        Assert.Equal(4, Stock.GetStockItem(other).Quantity)

        Stock.DeleteStockItem(id)
        Assert.Null(Stock.GetStockItem(id))
        ' Only the other item is left.
        Assert.Equal("CD", Descriptions(Stock.GetStock()))
    End Sub

    <Fact>
    Public Sub CreatedOrderWithTwoItemsHasItsColumnsTaxAndValue()
        Dim mug = NewStock("Mug", "Mila", 9.99F, 2.5F, 3)
        Dim cd = NewStock("CD", "Tia", 5, 1, 4)
        Dim before = Now.AddSeconds(-1)
        Dim id = Orders.CreateOrder("ann@shop.test", "Ann", "Lee", "1 Road", "Flat 2", "Area", "Town", "AB1 2CD", "UK", 20)
        ' Each line holds a quantity, a unit price and a unit delivery cost.
        OrderItems.AddItemToOrder(id, mug, 2, 9.99F, 2.5F)
        OrderItems.AddItemToOrder(id, cd, 1, 5, 1)

        Dim order = Orders.GetOrder(id, False)
        Assert.Equal(id, order.ID)
        Assert.Equal({"ann@shop.test", "Ann", "Lee", "1 Road", "Flat 2", "Area", "Town", "AB1 2CD", "UK"},
                     {"EmailAddress", "FirstName", "Surname", "Address1", "Address2", "Address3", "City", "PostCode", "Country"}.Select(Function(c) CStr(order(c))))
        Assert.InRange(CDate(order("OrderDate")), before, Now.AddSeconds(1))
        Assert.False(CBool(order("PaymentConfirmed")))
        Assert.Equal(20.0F, CSng(order("TaxPercent")))
        ' Each unit costs price plus delivery. Two mugs at 12.49 make 24.98 and one CD at 5 + 1
        ' makes 6, so net is 30.98; 20% tax is 6.196 and the value 37.176.
        Assert.Equal((12.49 * 2 + 6) * 0.2, CDbl(order("Tax")), 3)
        Assert.Equal((12.49 * 2 + 6) * 1.2, CDbl(order.Value), 3)

        ' An unpaid order is not found when paid orders are asked for.
        Assert.Null(Orders.GetOrder(id, True))
    End Sub

    <Fact>
    Public Sub PaymentStatusSetDecidesWhichStatusGetOrderFindsTheOrderUnder()
        Dim id = NewOrder("Lee", 0)
        OrderItems.AddItemToOrder(id, NewStock("Mug", "Mila", 9.99F, 2.5F, 3), 1, 9.99F, 2.5F)

        ' Once paid, only the paid lookup finds the order. At 0% tax the value is just 9.99 + 2.5
        ' = 12.49.
        Orders.SetPaymentStatus(id, True)
        Assert.Null(Orders.GetOrder(id, False))
        Assert.True(CBool(Orders.GetOrder(id, True)("PaymentConfirmed")))
        Assert.Equal(12.49F, Orders.GetOrder(id, True).Value)
    End Sub

    <Fact>
    Public Sub OrdersAreListedNewestFirstAndUpdatedInPlace()
        Dim mug = NewStock("Mug", "Mila", 10, 2, 3)
        Dim first = NewOrder("First", 10)
        OrderItems.AddItemToOrder(first, mug, 1, 10, 2)
        ' The pause gives the second order a later OrderDate, so newest first is unambiguous.
        Threading.Thread.Sleep(50)
        Dim second = NewOrder("Second", 10)
        OrderItems.AddItemToOrder(second, mug, 2, 10, 2)

        Dim listed = Orders.GetOrders()
        Assert.Equal({second, first}, {listed(0).ID, listed(1).ID})
        ' At 10% tax, two mugs at 10 + 2 are 24, giving 26.4; one mug is 12, giving 13.2.
        Assert.Equal({26.4F, 13.2F}, {listed(0).Value, listed(1).Value})

        Dim placed = #2024-03-05 14:30:00#
        ' The order is marked paid, so the check below uses the paid lookup. A tax of 6 and a
        ' value of 18 on net 12 match the 50 given as the tax percent.
        Orders.UpdateOrder(first, "bo@shop.test", placed, "Bo", "Ray", "2 Lane", "", "", "City", "ZZ9", "FR", True, 50, 0)
        Dim order = Orders.GetOrder(first, True)
        Assert.Equal({"bo@shop.test", "Bo", "Ray", "2 Lane", "", "", "City", "ZZ9", "FR"},
                     {"EmailAddress", "FirstName", "Surname", "Address1", "Address2", "Address3", "City", "PostCode", "Country"}.Select(Function(c) CStr(order(c))))
        Assert.Equal(placed, CDate(order("OrderDate")))
        Assert.Equal(6.0F, CSng(order("Tax")))
        Assert.Equal(18.0F, order.Value)
    End Sub

    <Fact>
    Public Sub DeleteOrderRemovesItsItemsAndTheOrderTogether()
        Dim mug = NewStock("Mug", "Mila", 10, 2, 3)
        Dim kept = NewOrder("Kept", 0)
        OrderItems.AddItemToOrder(kept, mug, 1, 10, 2)
        Dim gone = NewOrder("Gone", 0)
        OrderItems.AddItemToOrder(gone, mug, 1, 10, 2)
        OrderItems.AddItemToOrder(gone, mug, 2, 10, 2)

        ' DeleteOrder removes both of the order's items and the order itself; the other order and
        ' its item stay.
        Orders.DeleteOrder(gone)

        Assert.Null(Orders.GetOrder(gone, False))
        Assert.Equal(0, OrderItems.GetOrderItems(gone).Count)
        Assert.Equal(kept, Orders.GetOrders().Single().ID)
        Assert.Equal(1, OrderItems.GetOrderItems(kept).Count)
    End Sub

    <Fact>
    Public Sub OrderItemsAreListedFetchedAndDeletedAndTellWhetherStockIsOnAnOrder()
        Dim mug = NewStock("Mug", "Mila", 9.99F, 2.5F, 3)
        Dim cd = NewStock("CD", "Tia", 5, 1, 4)
        Dim id = NewOrder("Lee", 0)
        ' False while no order holds the mug.
        Assert.False(OrderItems.OrderItemExistsForStockID(mug))

        ' The item keeps the price and delivery cost passed here, 8.5 and 1.5, not the stock's
        ' 9.99 and 2.5.
        OrderItems.AddItemToOrder(id, mug, 2, 8.5F, 1.5F)
        OrderItems.AddItemToOrder(id, cd, 1, 5, 1)
        Assert.True(OrderItems.OrderItemExistsForStockID(mug))

        Dim items = OrderItems.GetOrderItems(id)
        Assert.Equal(2, items.Count)
        ' Rows are read untyped; OrderID is compared as text since CreateOrder returns a string.
        Dim mugItem = items.Rows.Cast(Of DataRow)().Single(Function(r) CInt(r("StockID")) = mug)
        Assert.Equal({id, "Mug", "Mila"}, {CStr(mugItem("OrderID")), CStr(mugItem("Description")), CStr(mugItem("Artist"))})
        Assert.Equal({8.5F, 1.5F}, {CSng(mugItem("Price")), CSng(mugItem("DeliveryCost"))})
        Assert.Equal(2, CInt(mugItem("Quantity")))

        Dim itemID = CInt(mugItem("ID"))
        Assert.Equal(mug, CInt(OrderItems.GetOrderItem(itemID)("StockID")))
        OrderItems.DeleteOrderItem(itemID)
        Assert.Null(OrderItems.GetOrderItem(itemID))
        Assert.Equal(1, OrderItems.GetOrderItems(id).Count)
        ' Deleting the only item that held the mug makes the check false again.
        Assert.False(OrderItems.OrderItemExistsForStockID(mug))
    End Sub

End Class
