Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports MilaTia.MerchandiseVend

''' <summary>
''' A browser on the example shop (stubs/start-shop.sh serves it; .ci/run starts it before the
''' tests): one session cookie, and each page's form posted back with its hidden and text fields.
''' </summary>
Public Class ShopBrowser
    ''' <summary>
    ''' Every relative URL in this class resolves against this base through the client's
    ''' BaseAddress; the trailing slash makes "Stock.aspx" append to the path rather than replace
    ''' its last segment.
    ''' </summary>
    Public Const Shop As String = "http://127.0.0.1:8640/"
    Public Const PayPal As String = "http://127.0.0.1:8642/"
    ''' <summary>
    ''' These are two different images, given as bytes. AddStock uploads Red unless told otherwise,
    ''' so tests compare Image() with Red or Blue to tell which upload the shop kept.
    ''' </summary>
    Public Shared ReadOnly Red As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC")
    Public Shared ReadOnly Blue As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGNgYPgPAAEDAQAIicLsAAAAAElFTkSuQmCC")
    ''' <summary>
    ''' Redirects are not followed, so a 3xx response's Location reaches Take and the tests (the
    ''' checkout redirect, the PayPal URL). The cookie container keeps the session cookie, and with
    ''' it the basket, across requests.
    ''' </summary>
    ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(Shop), .Timeout = TimeSpan.FromSeconds(90)}
    ''' <summary>
    ''' These hold the state of the last response. Post rebuilds the form from Html and posts it
    ''' back to Page, so a Post has to follow an Open or Post of the same page.
    ''' </summary>
    Public Html As String, Location As String, Page As String

    Function Open(url As String) As String
        ' The query is dropped, so later postbacks go to the bare page path.
        Page = url.Split("?"c)(0)
        Return Take(client.GetAsync(url).Result)
    End Function

    ''' <summary>Posts the page's form with these fields set (a submit button's name, __EVENTTARGET, a file as bytes).</summary>
    Function Post(ParamArray fields As Object()) As String
        Dim values As New Dictionary(Of String, Object)
        ' Only inputs of type hidden or text are carried over, such as the view state fields.
        ' Checkboxes, selects and textareas on the page are not sent unless given in fields.
        For Each tag As Match In Regex.Matches(Html, "<input[^>]*type=""(hidden|text)""[^>]*>")
            values(Attr(tag.Value, "name")) = Attr(tag.Value, "value")
        Next
        ' The fields come in name/value pairs, so an odd count fails on fields(i + 1). Each pair
        ' overwrites the page's own value for that name, and a later pair overwrites an earlier
        ' one.
        For i = 0 To fields.Length - 1 Step 2
            values(CStr(fields(i))) = fields(i + 1)
        Next
        ' The form is multipart so that the same path can carry file uploads.
        Dim form As New MultipartFormDataContent
        For Each field In values
            ' A Byte() value becomes a file part named image.png; any other value is sent as its
            ' string.
            If TypeOf field.Value Is Byte() Then form.Add(New ByteArrayContent(field.Value), field.Key, "image.png") Else form.Add(New StringContent(CStr(field.Value)), field.Key)
        Next
        Return Take(client.PostAsync(Page, form).Result)
    End Function

    Function Click(name As String) As String
        ' This sends the button's name with a value, as a browser sends the name of the submit
        ' button that was pressed.
        Return Post(name, "x")
    End Function

    Function ClickImage(name As String) As String
        ' An image button is posted as name.x and name.y (the click coordinates) instead of its
        ' bare name.
        Return Post(name & ".x", "1", name & ".y", "1")
    End Function

    Function PostBack(target As String, Optional argument As String = "") As String
        ' This does what the page's postback script would: it overrides the empty hidden
        ' __EVENTTARGET and __EVENTARGUMENT with the control and argument.
        Return Post("__EVENTTARGET", target, "__EVENTARGUMENT", argument)
    End Function

    ''' <summary>The full name of the control ending in suffix in the grid row that shows text.</summary>
    Function InRow(text As String, suffix As String) As String
        ' This takes the first ctlNN naming container that follows the text (accepting $ or _
        ' separators, so id attributes count) and builds "$ctlNN$suffix". The row's controls must
        ' come after the text in the markup. If the text is absent, IndexOf gives -1 and Substring
        ' throws.
        Dim row = "$" & Regex.Match(Html.Substring(Html.IndexOf(text)), "[$_](ctl\d+)[$_]").Groups(1).Value & "$" & suffix
        ' This walks back from the first occurrence of the row part to the preceding double quote
        ' or semicolon to recover the container prefix. For example,
        ' name="Upkeep$StockGrid$ctl03$DeleteButton" yields "Upkeep$StockGrid".
        Dim at = Html.IndexOf(row, StringComparison.Ordinal), start = Html.LastIndexOfAny({""""c, ";"c}, at) + 1
        ' With an empty suffix, the result ends in "$ctlNN$", ready for control names to be
        ' appended.
        Return Html.Substring(start, at - start) & row
    End Function

    Function Named(value As String) As String
        ' This gives the name of the input whose value is the given text, such as the button
        ' showing "Checkout". It needs name to come directly before value in the tag, and gives ""
        ' when nothing matches.
        Return Regex.Match(Html, "name=""([^""]+)"" value=""" & value & """").Groups(1).Value
    End Function

    Function Image(stockID As String) As Byte()
        ' The request goes through the same client, so the session cookie applies. Html and
        ' Location are left unchanged.
        Return client.GetByteArrayAsync("Image.aspx?StockID=" & stockID).Result
    End Function

    Function Take(response As HttpResponseMessage) As String
        Dim values As IEnumerable(Of String) = Nothing
        ' A response without a Location header resets Location to Nothing. The refusal checks rely
        ' on this to see that no redirect happened.
        Location = If(response.Headers.TryGetValues("Location", values), values.First(), Nothing)
        Html = response.Content.ReadAsStringAsync().Result
        ' Only a success status, or a redirect that carries a Location, passes. A failure reports
        ' the page body as the assertion message.
        Assert.True(response.IsSuccessStatusCode OrElse Location IsNot Nothing, Html)
        Return Html
    End Function

    Shared Function Attr(tag As String, name As String) As String
        ' The leading space stops a match inside a longer attribute name. An absent attribute
        ' gives "", and decoding returns entity-escaped values to the text a browser would post.
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>Adds a stock item on the upkeep page and gives its ID.</summary>
    Function AddStock(description As String, price As String, quantity As String, Optional image As Byte() = Nothing) As String
        ' The page is opened fresh so the posted hidden fields belong to the upkeep form.
        Open("Stock.aspx")
        Post("Upkeep$DescriptionField", description, "Upkeep$ArtistField", "Mila", "Upkeep$PriceField", price,
             "Upkeep$DeliveryCostField", "2.00", "Upkeep$QuantityField", quantity, "Upkeep$ImageFileField", If(image, Red), "Upkeep$AddButton", "Add")
        ' If the shop refuses the item (an empty price, for example), no row shows the description
        ' and the ID comes back empty.
        Return StockID(description)
    End Function

    Function StockID(description As String) As String
        ' This matches a row's ID label followed by the cell holding the description; group 2 is
        ' the ID. The description goes into the pattern as it is, so it must hold no regex
        ' metacharacters.
        Return Regex.Match(Html, "_(ctl\d+)_IDLabel_\d+"">(\d+)</span></td><td[^>]*><span[^>]*>" & description & "<").Groups(2).Value
    End Function

    ''' <summary>Puts count of the item into the basket on the shop front and goes to checkout.</summary>
    Sub Basket(description As String, count As Integer)
        Open("Default.aspx")
        For i = 1 To count
            ' Each plus click adds one of the item to the session's basket.
            Click(InRow(description, "IDPlusButton"))
        Next
        ' The Checkout postback answers with a redirect, which is followed by hand because
        ' automatic redirects are off.
        PostBack(Named("Checkout"))
        Open(Location)
    End Sub

    Function Pay(ParamArray changes As String()) As String
        ' These defaults fill every field with valid values. The __EVENTTARGET is the control
        ' whose value is "Pay", looked up on the current checkout page.
        Dim fields As New List(Of Object) From {"Checkout$EmailField", "ann@shop.test", "Checkout$ConfirmEmailField", "ann@shop.test",
            "Checkout$FirstNameField", "Ann", "Checkout$SurnameField", "Buyer", "Checkout$Address1Field", "1 High St",
            "Checkout$CityField", "Leeds", "Checkout$PostCodeField", "LS1 1AA", "Checkout$CountryField", "UK", "__EVENTTARGET", Named("Pay")}
        ' The changes are appended after the defaults, and Post lets a later pair win, so each
        ' change overrides its default.
        fields.AddRange(changes)
        Return Post(fields.ToArray())
    End Function

    ''' <summary>Buys count of a new item (price 9.99, delivery 2.00, tax 20%, which comes to fractions of a penny); gives the order number and amount sent to PayPal, and the item.</summary>
    Function Order(count As Integer) As String()
        ' A full Guid keeps this item's description unique in the shop's lists.
        Dim description = "Order item " & Guid.NewGuid().ToString("N")
        AddStock(description, "9.99", "5")
        Basket(description, count)
        Pay()
        ' After Pay, Location is the PayPal URL, whose query gives the order number and amount.
        ' For count 1: 9.99 + 2.00 delivery = 11.99, plus 20% = 14.388, which the notification
        ' test expects as 14.39.
        Return {Regex.Match(Location, "item_number=(\d+)").Groups(1).Value, Regex.Match(Location, "amount=([\d.]+)").Groups(1).Value, description}
    End Function

    Function OrderRow(orderNumber As String) As String
        Open("Orders.aspx")
        ' The last "Select$N" before the order number is the grid row index of that order.
        ' Orders.aspx stays in Html for the caller. An order number that is absent, or has no
        ' Select link before it, makes this throw.
        Return Regex.Matches(Html.Substring(0, Html.IndexOf(orderNumber)), "Select\$(\d+)").Cast(Of Match)().Last().Groups(1).Value
    End Function

    Shared Function Unique(name As String) As String
        ' Eight Guid hex digits set this test's items apart from items that other tests or runs
        ' have put on the same shop.
        Return name & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function
End Class

Public Class StockUpkeepPageTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own browser, cookies and
    ''' basket.
    ''' </summary>
    ReadOnly browser As New ShopBrowser

    <Fact>
    Sub AddsAnItemWithItsImage_AndViewsIt()
        Dim description = ShopBrowser.Unique("Poster")
        Dim id = browser.AddStock(description, "12.50", "3")
        ' Without (?s), .* does not cross line breaks, so the description, price £12.50, delivery
        ' £2.00 and quantity 3 must render on one line.
        Assert.Matches(description & "<.*£12\.50.*£2\.00.*>3<", browser.Html)
        Assert.Equal(ShopBrowser.Red, browser.Image(id))
        ' An empty price is refused, so AddStock finds no row and gives "".
        Assert.Empty(browser.AddStock(ShopBrowser.Unique("Pin"), "", "1"))
        Assert.Contains("<li>You must enter Price.</li>", browser.Html)
        ' The row's image button has to show the item's image, served by ID.
        browser.ClickImage(browser.InRow(description, "IDImageButton"))
        Assert.Contains("<img src=""Image.aspx?StockID=" & id & """", browser.Html)
    End Sub

    <Fact>
    Sub EditsAnItemAndChangesItsImage()
        Dim description = ShopBrowser.Unique("Mug")
        Dim id = browser.AddStock(description, "5.00", "4")
        ' The Edit postback puts the row into edit mode. InRow with an empty suffix then gives the
        ' row prefix that the edit controls' names are built on.
        browser.PostBack(browser.InRow(description, "EditButton"))
        Dim row = browser.InRow(description, "")
        ' the price box's maxlength lets a price such as 1234.50 be typed
        Assert.InRange(CInt(ShopBrowser.Attr(Regex.Match(browser.Html, "<input[^>]*" & Regex.Escape(row & "PriceTextBox") & "[^>]*>").Value, "maxlength")), "1234.50".Length, Integer.MaxValue)
        ' Update posts the new description and price together with a Blue upload, replacing the
        ' Red one.
        browser.Post("__EVENTTARGET", row & "UpdateButton", row & "DescriptionTextBox", description & " v2", row & "PriceTextBox", "6.25", row & "IDFileUpload", ShopBrowser.Blue)
        Assert.Matches(description & " v2<.*£6\.25", browser.Html)
        Assert.Equal(ShopBrowser.Blue, browser.Image(id))
    End Sub

    <Fact>
    Sub DeleteIsRefusedWhileTheItemIsOnAnOrder_AndDeletesOtherwise()
        ' Element 2 of Order's result is the item's description.
        Dim ordered = browser.Order(1)(2)
        browser.Open("Stock.aspx")
        ' The first delete is of an item that is on an order, so it must be refused and the row
        ' kept.
        browser.PostBack(browser.InRow(ordered, "DeleteButton"))
        Assert.Contains("<li>Cannot delete a stock item which is currently on an Order.</li>", browser.Html)
        Assert.Contains(ordered, browser.Html)
        Dim spare = ShopBrowser.Unique("Badge")
        Dim spareID = browser.AddStock(spare, "1.00", "1")
        ' the page has a ScriptManager: the second, alternating, row's Delete is a full postback too
        Assert.Contains("'Upkeep$StockGrid$ctl03$DeleteButton'", browser.Html)
        browser.PostBack(browser.InRow(spare, "DeleteButton"))
        Assert.DoesNotContain(spare, browser.Html)
        Assert.DoesNotContain("<li>", browser.Html)
        ' A deleted item's image URL returns a page with an empty StockImage span instead of image
        ' bytes, so the body is read as text.
        Assert.Contains("<span id=""StockImage""></span>", Text.Encoding.UTF8.GetString(browser.Image(spareID)))
    End Sub
End Class

Public Class ShopFrontPageTests
    ReadOnly browser As New ShopBrowser

    <Fact>
    Sub ListsOnlyItemsInStock_AndViewsAnImage()
        Dim inStock = ShopBrowser.Unique("Shirt"), soldOut = ShopBrowser.Unique("Cap")
        Dim id = browser.AddStock(inStock, "15.00", "2", ShopBrowser.Blue)
        ' Quantity 0 stands for sold out, and that item must not be listed on the front.
        browser.AddStock(soldOut, "8.00", "0")
        browser.Open("Default.aspx")
        Assert.Matches(inStock & "<.*Mila<.*£15\.00", browser.Html)
        Assert.DoesNotContain(soldOut, browser.Html)
        browser.ClickImage(browser.InRow(inStock, "IDImageButton"))
        Assert.Contains("<img src=""Image.aspx?StockID=" & id & """", browser.Html)
    End Sub

    <Fact>
    Sub PlusAndMinusChangeTheBasket_NotPastTheStock_AndCheckoutGoesToCheckout()
        Dim description = ShopBrowser.Unique("Scarf")
        browser.AddStock(description, "9.00", "2")
        browser.Open("Default.aspx")
        ' Each call re-reads the current Html, so it reflects the page the last click returned.
        ' The pattern expects value before name in the quantity box's tag.
        Dim quantity = Function() Regex.Match(browser.Html, "value=""(\d+)""[^>]*name=""" & Regex.Escape(browser.InRow(description, "IDTextBox"))).Groups(1).Value
        ' There are only 2 in stock, so the third plus click leaves the quantity at 2.
        For Each expected In {"1", "2", "2"}
            browser.Click(browser.InRow(description, "IDPlusButton"))
            Assert.Equal(expected, quantity())
        Next
        browser.Click(browser.InRow(description, "IDMinusButton"))
        Assert.Equal("1", quantity())
        browser.PostBack(browser.Named("Checkout"))
        ' The redirect is not followed, so its relative Location is checked directly.
        Assert.Equal("/Checkout.aspx", browser.Location)
    End Sub
End Class

Public Class CheckoutPageTests
    ReadOnly browser As New ShopBrowser

    <Fact>
    Sub PlusAndMinusChangeQuantities_AndTheCosts()
        Dim description = ShopBrowser.Unique("Print")
        browser.AddStock(description, "10.00", "5")
        browser.Basket(description, 1)
        browser.Click(browser.InRow(description, "IDPlusButton"))
        ' For 2 items at 10.00: items 20.00, delivery 2 × 2.00 = 4.00, tax 20% of 24.00 = 4.80,
        ' total 28.80. (?s) lets .* span lines.
        Assert.Matches("(?s)Total Item Cost: £20\.00.*Total Delivery Cost: £4\.00.*Tax \(20%\): £4\.80.*Total Cost: £28\.80", browser.Html)
        browser.Click(browser.InRow(description, "IDMinusButton"))
        Assert.Matches("(?s)Total Item Cost: £10\.00.*Total Delivery Cost: £2\.00.*Tax \(20%\): £2\.40.*Total Cost: £14\.40", browser.Html)
    End Sub

    <Fact>
    Sub PayIsRefused_ForAnEmptyRequiredField_DifferingEmails_OrAMailDomainWithoutMailServer()
        Dim description = ShopBrowser.Unique("Tote")
        browser.AddStock(description, "4.00", "1")
        browser.Basket(description, 1)
        ' Each tuple pairs the field overrides with the one error message the shop must show.
        Dim refusals = {({"Checkout$CityField", ""}, "You must enter City."),
                        ({"Checkout$ConfirmEmailField", "bob@shop.test"}, "Email addresses do not match."),
                        ({"Checkout$EmailField", "ann@nomail.test", "Checkout$ConfirmEmailField", "ann@nomail.test"}, "Entered email address is invalid.")}
        For Each refusal In refusals
            browser.Pay(refusal.Item1)
            ' A refused payment re-renders the checkout page with no redirect.
            Assert.Null(browser.Location)
            ' Line breaks are stripped so the error list matches as one line.
            Assert.Matches("<ul><li>" & Regex.Escape(refusal.Item2) & "</li></ul>", browser.Html.Replace(vbCrLf, "").Replace(vbLf, ""))
        Next
    End Sub

    <Fact>
    Sub PayStoresTheOrder_TakesTheStock_EmptiesTheBasket_AndSendsTheBrowserToPayPal()
        Dim description = ShopBrowser.Unique("Poster")
        browser.AddStock(description, "10.00", "5")
        browser.Basket(description, 2)
        browser.Pay()
        ' Two at 10.00 come to 28.80, sent as 28.8. The pattern pins the whole PayPal URL and
        ' captures the order number.
        Dim order = Regex.Match(browser.Location, "^https://www\.paypal\.com/xclick/business=sales%40shop\.test&.*item_number=(\d+)&amount=28\.8&.*currency_code=GBP").Groups(1).Value
        Assert.NotEmpty(order)
        browser.Open("Checkout.aspx")
        Assert.Contains("Basket is empty", browser.Html)
        browser.Open("Stock.aspx")
        ' The stock of 5 drops by the 2 bought.
        Assert.Matches(description & "<.*>3<", browser.Html)
        ' The arguments are evaluated before PostBack runs, so OrderRow has already opened
        ' Orders.aspx, and that page's form is the one posted.
        browser.PostBack("Orders$OrdersGrid", "Select$" & browser.OrderRow(order))
        ' The new order is listed as not paid, with tax £4.80 and total £28.80.
        Assert.Matches(order & "<.*ann@shop\.test<.*>False<.*£4\.80<.*£28\.80<", browser.Html)
        Assert.Matches(order & "<.*" & description & "<.*£10\.00<.*£2\.00<.*>2<", browser.Html)
    End Sub
End Class

Public Class OrdersPageTests
    ReadOnly browser As New ShopBrowser

    <Fact>
    Sub ListsTheOrder_SelectsItForItsItems_AndDeletesIt()
        Dim order = browser.Order(1)
        ' As above, OrderRow opens Orders.aspx before the postback builds its form.
        browser.PostBack("Orders$OrdersGrid", "Select$" & browser.OrderRow(order(0)))
        ' The search starts at the items grid so the match is on the selected order's item rows.
        Assert.Matches(order(0) & "<.*Order item \w+<", browser.Html.Substring(browser.Html.IndexOf("Orders_OrderItemsGrid")))
        browser.PostBack("Orders$OrdersGrid", "Delete$" & browser.OrderRow(order(0)))
        Assert.DoesNotContain(order(0), browser.Html)
    End Sub
End Class

Public Class PaymentNotificationPageTests
    ReadOnly browser As New ShopBrowser

    ''' <summary>PayPal's notification of a payment of the order's amount, verified or not by the PayPal stand-in.</summary>
    <Theory>
    <InlineData("VERIFIED", "sales@shop.test", "0", "True", "marked paid")>
    <InlineData("INVALID", "sales@shop.test", "0", "False", "not verified: INVALID")>
    <InlineData("VERIFIED", "other@shop.test", "0", "False", "Possible fraud attempt")>
    <InlineData("VERIFIED", "sales@shop.test", "0.01", "False", "Possible fraud attempt")>
    Sub MarksTheOrderPaid_OnlyWhenVerifiedAndPaidToTheShop(answer As String, receiver As String, pennyShort As String, paid As String, shown As String)
        Dim order = browser.Order(1)
        Assert.Equal("14.39", order(1))
        Using client As New HttpClient
            ' For non-INVALID cases, the test first tells the server at PayPal which answer to
            ' give for this order. The INVALID case sets no answer.
            If answer <> "INVALID" Then client.PostAsync(ShopBrowser.PayPal & "stand-in/answer?item_number=" & order(0), New StringContent(answer)).Result.EnsureSuccessStatusCode()
            Dim notification As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"item_number", order(0)},
                {"mc_gross", CStr(CDec(order(1)) - CDec(pennyShort))}, {"receiver_email", receiver}, {"payment_status", "Completed"}})
            ' The notification comes from a separate client without the browser's cookies, as a
            ' post from PayPal would.
            Assert.Contains(shown, client.PostAsync(ShopBrowser.Shop & "Notify.aspx", notification).Result.Content.ReadAsStringAsync().Result)
        End Using
        ' This opens Orders.aspx, so the next assertion reads the order's paid column.
        browser.OrderRow(order(0))
        Assert.Matches(order(0) & "<.*>" & paid & "<", browser.Html)
    End Sub
End Class

Public Class ShopHelperTests
    ''' <summary>
    ''' Runs work in an AppDomain of its own and gives what it left as "result": Mono's System.Web, used
    ''' outside a request, changes the domain's configuration system, which then hides this project's
    ''' connection strings from the tests after it.
    ''' </summary>
    Shared Function InOwnDomain(work As CrossAppDomainDelegate) As String
        ' The new domain gets the current setup information, so it finds the same assemblies.
        Dim domain = AppDomain.CreateDomain("web", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' The work has no arguments or return value across the boundary, so it leaves its
            ' string with SetData under "result".
            domain.DoCallBack(work)
            Return CStr(domain.GetData("result"))
        Finally
            ' Unloading in Finally discards the altered configuration even when the work throws.
            AppDomain.Unload(domain)
        End Try
    End Function

    <Fact>
    Sub ShowClientMessageBox_RegistersAnAlertWithTheMessageEscaped()
        Assert.Contains("window.alert(""Can\u0027t delete \""Poster\""\r\n\\ \u003c/script\u003e"");", InOwnDomain(AddressOf ShowMessage))
    End Sub

    Shared Sub ShowMessage()
        Dim page As New Page, script As New StringWriter
        Utils.ShowClientMessageBox("Can't delete ""Poster""" & vbCrLf & "\ </script>", page)
        ' what the page's form renders, through Mono's own (internal) writer
        page.ClientScript.GetType().GetMethod("WriteClientScriptBlocks", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(page.ClientScript, {New HtmlTextWriter(script)})
        ' CrossAppDomainDelegate takes no arguments, so the output goes back through the domain's
        ' data.
        AppDomain.CurrentDomain.SetData("result", script.ToString())
    End Sub

    <Fact>
    Sub GetScriptManager_FindsTheFirstInTheTree_OrNothing()
        Assert.Equal("first, Nothing", InOwnDomain(AddressOf FindScriptManagers))
    End Sub

    Shared Sub FindScriptManagers()
        ' The ScriptManager in the second panel comes before a top-level one added later.
        ' Expecting the nested one means a search that checked every top-level control before any
        ' children would fail.
        Dim page As New Page, panel As New WebControls.Panel, first As New ScriptManager
        panel.Controls.Add(New WebControls.Label)
        panel.Controls.Add(first)
        page.Controls.Add(New WebControls.Panel)
        page.Controls.Add(panel)
        page.Controls.Add(New ScriptManager)
        ' A page with no controls has to give Nothing.
        Dim found = Utilities.WebTools.GetScriptManager(page.Controls), none = Utilities.WebTools.GetScriptManager(New Page().Controls)
        AppDomain.CurrentDomain.SetData("result", If(found Is first, "first", "other") & ", " & If(none Is Nothing, "Nothing", "found"))
    End Sub
End Class
