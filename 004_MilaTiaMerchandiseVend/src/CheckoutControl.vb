Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web

Imports MilaTia.Utilities

''' <summary>
''' Renders a shopping-basket checkout as one composite control: a grid of the basket items kept in
''' the session, the running totals, and a delivery-details form with server-side validators.
''' CreateChildControls builds every child control from the property values and binds the grid to
''' the session cart. The plus and minus buttons in each row change the cart, rebind the grid and
''' refresh the totals through DisplayCost. When a valid form is posted, PayButton_Click records the
''' order and its items, lowers the stock counts, empties the cart and redirects the browser to
''' PayPal with the order number and the total.
''' </summary>
<DefaultProperty("ButtonText"), CLSCompliant(True), AspNetHostingPermission(System.Security.Permissions.SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal), AspNetHostingPermission(System.Security.Permissions.SecurityAction.InheritanceDemand, Level:=AspNetHostingPermissionLevel.Minimal), LicenseProviderAttribute(GetType(Utilities.LicenseProvider)), ToolboxData("<{0}:CheckoutControl runat=""server""> </{0}:CheckoutControl>")> _
Public NotInheritable Class CheckoutControl
	Inherits CompositeControl

	''' <summary>
	''' Declared WithEvents so that the Handles clauses on PayButton_Click and
	''' ValidateEmail_ServerValidate attach to whichever instance CreateChildControls last assigned
	''' here.
	''' </summary>
	Private WithEvents PayButton As Button
	''' <summary>
	''' This is the only validator on EmailField, so it alone decides whether the email address is
	''' accepted.
	''' </summary>
	Private WithEvents ValidateEmail As CustomValidator

	Private m_ButtonText As String = "Pay"
	Private m_ButtonSkinID As String

	''' <summary>
	''' The grid's rows come from the session cart. Its BasketTemplate column raises the plus, minus
	''' and data-binding callbacks handled further down.
	''' </summary>
	Private WithEvents StockGrid As GridView

	''' <summary>
	''' Like the other m_ fields below, this is kept only in a field and is read when
	''' CreateChildControls runs, so a change made after the children exist has no effect until they
	''' are rebuilt.
	''' </summary>
	Private m_AllowPaging As Boolean
	Private m_PageSize As Integer = 10
	Private m_NoStockText As String = "Basket is empty"
	Private m_GridSkinID As String

	''' <summary>
	''' Holds the totals and the delivery form. DisplayCost hides it whenever the cart has no items.
	''' </summary>
	Private PaymentFieldsTable As HtmlTable
	Private EmailField As TextBox
	Private ConfirmEmailField As TextBox
	Private FirstNameField As TextBox
	Private SurnameField As TextBox
	Private Address1Field As TextBox
	Private Address2Field As TextBox
	Private Address3Field As TextBox
	Private CityField As TextBox
	Private PostCodeField As TextBox
	Private CountryField As TextBox
	Private m_TextBoxSkinID As String

	''' <summary>
	''' These widths are in pixels: an Integer assigned to a Unit-typed style width converts to a
	''' pixel Unit.
	''' </summary>
	Private m_DescriptionColumnWidth As Integer = 205
	Private m_ArtistColumnWidth As Integer = 150
	Private m_PriceColumnWidth As Integer = 40
	Private m_BasketColumnWidth As Integer = 70

	''' <summary>
	''' This is a percentage, not a fraction. Any value above zero adds a tax row to the totals, and
	''' zero or a negative value leaves that row out.
	''' </summary>
	Private m_PercentageTax As Single = 0
	Private m_EmailErrorMessage As String = "You must enter email address."
	Private m_ConfirmEmailErrorMessage As String = "Email addresses do not match."
	Private m_InvalidEmailErrorMessage As String = "Entered email address is invalid."
	Private m_FirstNameErrorMessage As String = "You must enter First Name."
	Private m_SurnameErrorMessage As String = "You must enter Surname."
	Private m_Address1ErrorMessage As String = "You must enter Address Line 1."
	Private m_CityErrorMessage As String = "You must enter City."
	Private m_PostCodeErrorMessage As String = "You must enter Post Code."
	Private m_CountryErrorMessage As String = "You must enter Country."

	''' <summary>
	''' These two values go into the PayPal redirect URL, URL-encoded, as the business and item_name
	''' parameters.
	''' </summary>
	Private m_PayPalEmailAddress As String
	Private m_PayPalPaymentDescription As String
	''' <summary>
	''' When Artist is left unset, the grid gets an Artist column. Once it is set, that column is
	''' omitted.
	''' </summary>
	Private m_Artist As String

	Private m_DescriptionColumnText As String = "Description"
	Private m_ArtistColumnText As String = "Artist"
	Private m_PriceColumnText As String = "Price"
	Private m_BasketColumnText As String = "Basket"
	Private m_EmailAddressText As String = "Email Address"
	Private m_ConfirmEmailAddressText As String = "Confirm Email Address"
	Private m_TotalItemCostText As String = "Total Item Cost"
	Private m_TotalDeliveryCostText As String = "Total Delivery Cost"
	Private m_TotalTaxText As String = "Tax"
	Private m_TotalCostText As String = "Total Cost"
	Private m_FirstNameText As String = "First Name"
	Private m_SurnameText As String = "Surname"
	Private m_Address1Text As String = "Address Line 1"
	Private m_Address2Text As String = "Address Line 2"
	Private m_Address3Text As String = "Address Line 3"
	Private m_CityText As String = "City"
	Private m_PostCodeText As String = "Post Code"
	Private m_CountryText As String = "Country"

	''' <summary>
	''' These cells are created in CreateChildControls and filled by DisplayCost. TotalTaxCell stays
	''' Nothing unless the tax rate was positive when the children were built.
	''' </summary>
	Private TotalItemCostCell As HtmlTableCell
	Private TotalTaxCell As HtmlTableCell
	Private TotalCostCell As HtmlTableCell
	Private TotalDeliveryCostCell As HtmlTableCell

	''' <summary>
	''' This stays Nothing when the page has no ScriptManager, so every use of it is guarded.
	''' </summary>
	Private m_ScriptManager As Web.UI.ScriptManager

	Public Sub New()
		MyBase.New()

		' LicenseManager.Validate throws a LicenseException when the provider named in the class
		' attribute grants no valid license, so construction itself fails without one.
		LicenseManager.Validate(GetType(CheckoutControl), Me)

	End Sub

	''' <summary>
	''' Builds an outer two-row layout table: the grid goes in the first row and the payment table
	''' in the second. The payment table holds the total rows, a blank row, a label and input row
	''' for each field, and the Pay button row. Validators find their targets by ID, so the TextBox
	''' IDs set here must match each ControlToValidate and ControlToCompare string.
	''' </summary>
	Protected Overrides Sub CreateChildControls()
		' Clearing first means a second call rebuilds the tree instead of adding a duplicate copy
		' beside the old one.
		Me.Controls.Clear()

		' The ScriptManager is looked up among the page's controls so that the Pay button can
		' later be registered for a full postback.
		m_ScriptManager = WebTools.GetScriptManager(Me.Page.Controls)

		Dim DataTable As New HtmlTable
		With DataTable
			.CellPadding = 0
			.CellSpacing = 0
		End With
		Dim DataTableRow As New HtmlTableRow
		Dim DataTableCell As New HtmlTableCell
		DataTable.Rows.Add(DataTableRow)
		DataTableRow.Cells.Add(DataTableCell)

		StockGrid = New GridView()
		DataTableCell.Controls.Add(Me.StockGrid)
		With StockGrid
			' A fixed ID gives the grid, and the buttons inside its template, stable names across
			' postbacks, so their events and view state map back to the same controls.
			.ID = "StockGrid"

			.EnableViewState = True
			.AutoGenerateColumns = False

			.AllowPaging = Me.AllowPaging
			.PageSize = Me.PageSize

			.EmptyDataText = Me.NoStockText
			' ShoppingCart returns Nothing when the session can't be read. In that case the grid
			' is left without a data source and shows EmptyDataText after DataBind.
			If Not Me.ShoppingCart Is Nothing Then
				.DataSource = Me.ShoppingCart.Values
			End If
			.SkinID = Me.GridSkinID
		End With


		' Create Description column

		Dim DescriptionColumn As New BoundField
		With DescriptionColumn
			.HeaderText = Me.DescriptionColumnText
			.DataField = "Description"

			.HeaderStyle.Width = DescriptionColumnWidth
			.HeaderStyle.HorizontalAlign = HorizontalAlign.Left

			.ItemStyle.Width = DescriptionColumnWidth
			.ItemStyle.HorizontalAlign = HorizontalAlign.Left
		End With
		StockGrid.Columns.Add(DescriptionColumn)


		' Create Artist column if necessary
		If m_Artist = String.Empty Then
			' VB's string equality treats Nothing and String.Empty as equal, so the unset default
			' of m_Artist also reaches this branch and shows the Artist column.
			Dim ArtistColumn As New BoundField
			With ArtistColumn
				.HeaderText = Me.ArtistColumnText
				.DataField = "Artist"

				.HeaderStyle.Width = ArtistColumnWidth
				.HeaderStyle.HorizontalAlign = HorizontalAlign.Left

				.ItemStyle.Width = ArtistColumnWidth
				.ItemStyle.HorizontalAlign = HorizontalAlign.Left
			End With
			StockGrid.Columns.Add(ArtistColumn)
		End If

		' Create Price column
		Dim PriceColumn As New BoundField
		With PriceColumn
			.HeaderText = Me.PriceColumnText
			.DataField = "Price"

			' With encoding switched off, the currency format string is applied to the numeric
			' price itself rather than to its encoded text. {0:c} formats with the current
			' culture's currency symbol.
			.HtmlEncode = False
			.DataFormatString = "{0:c}"

			.HeaderStyle.Width = PriceColumnWidth
			.HeaderStyle.HorizontalAlign = HorizontalAlign.Center

			.ItemStyle.Width = PriceColumnWidth
			.ItemStyle.HorizontalAlign = HorizontalAlign.Center
		End With
		StockGrid.Columns.Add(PriceColumn)

		' Create Basket column
		Dim BasketColumn As New TemplateField
		With BasketColumn
			.HeaderText = Me.BasketColumnText

			.HeaderStyle.Width = BasketColumnWidth
			.HeaderStyle.HorizontalAlign = HorizontalAlign.Center

			.ItemStyle.Width = BasketColumnWidth
			.ItemStyle.HorizontalAlign = HorizontalAlign.Center
			' The template is given the data field "ID". Each handler then receives that item's ID
			' as a string, which the handlers convert with CInt to use as the cart key.
			Dim basketTemplate As New BasketTemplate("ID")
			AddHandler basketTemplate.PlusButtonClicked, AddressOf Me.PlusButtonClicked
			AddHandler basketTemplate.MinusButtonClicked, AddressOf Me.MinusButtonClicked
			AddHandler basketTemplate.ItemDataBinding, AddressOf BasketDataBinding
			.ItemTemplate = basketTemplate
		End With
		StockGrid.Columns.Add(BasketColumn)

		' Binding has to happen after all columns are added. Otherwise the rows are generated
		' without the Basket template and the template's data-binding callback never fills the
		' quantity boxes.
		StockGrid.DataBind()

		' Add payment fields to layout table
		DataTableRow = New HtmlTableRow
		DataTable.Rows.Add(DataTableRow)
		DataTableCell = New HtmlTableCell
		DataTableRow.Cells.Add(DataTableCell)

		' CellSpacing 5 spaces the label and input cells apart. The 100% width lets the
		' right-aligned totals line up with the grid above.
		PaymentFieldsTable = New HtmlTable
		With PaymentFieldsTable
			.CellPadding = 0
			.CellSpacing = 5
			.Width = "100%"
		End With

		DataTableCell.Controls.Add(Me.PaymentFieldsTable)

		DataTableRow = New HtmlTableRow
		Me.PaymentFieldsTable.Rows.Add(DataTableRow)

		TotalItemCostCell = New HtmlTableCell
		DataTableRow.Cells.Add(TotalItemCostCell)

		DataTableRow = New HtmlTableRow
		Me.PaymentFieldsTable.Rows.Add(DataTableRow)

		TotalDeliveryCostCell = New HtmlTableCell()
		DataTableRow.Cells.Add(TotalDeliveryCostCell)

		' The tax row exists only when the rate is positive at build time. DisplayCost applies the
		' same test before it touches TotalTaxCell.
		If m_PercentageTax > 0 Then
			DataTableRow = New HtmlTableRow
			Me.PaymentFieldsTable.Rows.Add(DataTableRow)

			TotalTaxCell = New HtmlTableCell()
			DataTableRow.Cells.Add(TotalTaxCell)
		End If

		DataTableRow = New HtmlTableRow
		Me.PaymentFieldsTable.Rows.Add(DataTableRow)

		TotalCostCell = New HtmlTableCell()
		DataTableRow.Cells.Add(TotalCostCell)

		' This call must come after all four total cells exist, because DisplayCost writes into
		' each of them. It also sets the payment table's visibility from the cart count.
		DisplayCost()

		' This row holds one empty cell and acts as a gap between the totals and the input fields.
		DataTableRow = New HtmlTableRow
		Me.PaymentFieldsTable.Rows.Add(DataTableRow)


		DataTableCell = New HtmlTableCell
		DataTableRow.Cells.Add(DataTableCell)


		' Add EmailAddress
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.EmailAddressText & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell()
		EmailField = New TextBox
		With EmailField
			.ID = "EmailField"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 100
		End With
		DataTableCell.Controls.Add(EmailField)


		' ValidateEmptyText makes the server handler run even when the box is empty, so
		' WebTools.ValidateEmailAddress also decides whether an empty address passes.
		' EnableClientScript is False here and on every other validator, so all checks run only on
		' the server during postback.
		ValidateEmail = New CustomValidator
		With ValidateEmail
			.ID = "ValidateEmail"
			.ControlToValidate = "EmailField"
			.ErrorMessage = InvalidEmailErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.ValidateEmptyText = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(ValidateEmail)

		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add ConfirmEmailAddress
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.ConfirmEmailAddressText & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		ConfirmEmailField = New TextBox
		With ConfirmEmailField
			.ID = "ConfirmEmailField"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 100
		End With
		DataTableCell.Controls.Add(ConfirmEmailField)

		' Despite its name, EmailErrorMessage becomes the message shown when the confirmation box
		' is empty.
		Dim ConfirmEmailRequired As New RequiredFieldValidator
		With ConfirmEmailRequired
			.ID = "ConfirmEmailRequired"
			.ControlToValidate = "ConfirmEmailField"
			.ErrorMessage = m_EmailErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(ConfirmEmailRequired)

		' The comparison runs only when the confirmation box has text, because a CompareValidator
		' skips empty input. The required validator above covers the empty case.
		Dim ConfirmEmailCompare As New CompareValidator
		With ConfirmEmailCompare
			.ID = "ConfirmEmailCompare"
			.ControlToValidate = "ConfirmEmailField"
			.ControlToCompare = "EmailField"
			.Operator = ValidationCompareOperator.Equal
			.ErrorMessage = m_ConfirmEmailErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(ConfirmEmailCompare)

		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add FirstNameField
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.FirstNameText & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		FirstNameField = New TextBox
		With FirstNameField
			.ID = "FirstNameField"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(FirstNameField)

		Dim FirstNameRequired As New RequiredFieldValidator
		With FirstNameRequired
			.ID = "FirstNameRequired"
			.ControlToValidate = "FirstNameField"
			.ErrorMessage = m_FirstNameErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(FirstNameRequired)

		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add SurnameField
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.SurnameText & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		SurnameField = New TextBox
		With SurnameField
			.ID = "SurnameField"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(SurnameField)

		Dim SurnameRequired As New RequiredFieldValidator
		With SurnameRequired
			.ID = "SurnameRequired"
			.ControlToValidate = "SurnameField"
			.ErrorMessage = m_SurnameErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(SurnameRequired)

		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add Address1Field
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.Address1Text & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		Address1Field = New TextBox
		With Address1Field
			.ID = "Address1Field"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(Address1Field)

		Dim Address1Required As New RequiredFieldValidator
		With Address1Required
			.ID = "Address1Required"
			.ControlToValidate = "Address1Field"
			.ErrorMessage = m_Address1ErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(Address1Required)
		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add Address2Field
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.Address2Text & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		Address2Field = New TextBox
		With Address2Field
			.ID = "Address2Field"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(Address2Field)

		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add Address3Field
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.Address3Text & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		Address3Field = New TextBox
		With Address3Field
			.ID = "Address3Field"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(Address3Field)

		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add CityField
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.CityText & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		CityField = New TextBox
		With CityField
			.ID = "CityField"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(CityField)

		Dim CityRequired As New RequiredFieldValidator
		With CityRequired
			.ID = "CityRequired"
			.ControlToValidate = "CityField"
			.ErrorMessage = m_CityErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(CityRequired)
		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add PostCodeField
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.PostCodeText & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		PostCodeField = New TextBox
		With PostCodeField
			.ID = "PostCodeField"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(PostCodeField)

		Dim PostCodeRequired As New RequiredFieldValidator
		With PostCodeRequired
			.ID = "PostCodeRequired"
			.ControlToValidate = "PostCodeField"
			.ErrorMessage = m_PostCodeErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(PostCodeRequired)
		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add CountryField
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableCell.InnerHtml = Me.CountryText & ":"
		DataTableRow.Cells.Add(DataTableCell)

		DataTableCell = New HtmlTableCell
		CountryField = New TextBox
		With CountryField
			.ID = "CountryField"
			.SkinID = Me.TextBoxSkinID
			.MaxLength = 50
		End With
		DataTableCell.Controls.Add(CountryField)

		Dim CountryRequired As New RequiredFieldValidator
		With CountryRequired
			.ID = "CountryRequired"
			.ControlToValidate = "CountryField"
			.ErrorMessage = m_CountryErrorMessage
			.Text = "*"
			.SetFocusOnError = True
			.EnableClientScript = False
		End With
		DataTableCell.Controls.Add(CountryRequired)
		DataTableRow.Cells.Add(DataTableCell)
		PaymentFieldsTable.Rows.Add(DataTableRow)


		' Add PayButton
		DataTableRow = New HtmlTableRow
		DataTableCell = New HtmlTableCell
		DataTableRow.Cells.Add(DataTableCell)

		' UseSubmitBehavior False renders a plain button whose postback is done by script added
		' after OnClientClick. The button can therefore disable itself to block a second click and
		' still post back once.
		PayButton = New Button
		With Me.PayButton
			.EnableViewState = True
			.Text = ButtonText
			' CausesValidation runs every validator in the form before the Click handler, which is
			' what makes Page.IsValid meaningful there.
			.CausesValidation = True
			.SkinID = Me.ButtonSkinID
			.UseSubmitBehavior = False
			.OnClientClick = "this.disabled=true;"
		End With

		DataTableCell.Controls.Add(PayButton)
		Me.PaymentFieldsTable.Rows.Add(DataTableRow)

		' RegisterPostBackControl makes the button do a full-page postback even when the control
		' sits inside an UpdatePanel, so the redirect that follows a valid click is a normal page
		' response.
		If Not m_ScriptManager Is Nothing Then
			m_ScriptManager.RegisterPostBackControl(PayButton)
		End If

		' The layout table is added to Controls only after everything inside it is built, which
		' makes it this control's single child.
		Me.Controls.Add(DataTable)
	End Sub

	''' <summary>
	''' The order of steps matters. First the order is created, then one order line is added and the
	''' stock is lowered for each cart item, then the total is captured before the cart is cleared,
	''' and finally the browser is redirected. If validation fails, nothing runs and the page
	''' re-renders with the validator asterisks.
	''' </summary>
	Private Sub PayButton_Click(ByVal source As Object, ByVal e As System.EventArgs) Handles PayButton.Click
		If Page.IsValid Then
			' The new order number is kept in the session. Each order line below reads it back as
			' a string, and the redirect also sends it as item_number.
			Page.Session("OrderNumber") = Orders.CreateOrder(EmailField.Text, FirstNameField.Text, SurnameField.Text, Address1Field.Text, _
																															 Address2Field.Text, Address3Field.Text, CityField.Text, _
																															 PostCodeField.Text, CountryField.Text, m_PercentageTax)
			' Update Stock table with new quantities
			For Each Item As ShoppingCartItem In Me.ShoppingCart.Values
				' The stock row is read fresh for each item, so the new count is based on the
				' stored quantity at the time of payment, not on the quantity seen when the item
				' went into the cart.
				Dim Stock As SalesDataSet.StockRow = MerchandiseVend.Stock.GetStockItem(Item.ID)

				' Price and delivery cost come from the cart item, not from the stock row, so each
				' order line records what the buyer saw in the basket.
				OrderItems.AddItemToOrder(CStr(Page.Session("OrderNumber")), Stock.ID, Item.Quantity, Item.Price, _
																	Item.DeliveryCost)

				' Update stock quantities
				MerchandiseVend.Stock.UpdateStockItemCount(Stock.ID, Stock.Quantity - Item.Quantity)
			Next

			' This total is read before Clear below, because the redirect needs the amount after
			' the cart has been emptied.
			Dim totalCost As Single = Me.ShoppingCart.TotalCost

			' Empty basket
			Me.ShoppingCart.Clear()

			' Every parameter that comes from text is escaped before it is put into the query
			' string. The amount is the Single total converted to text by concatenation. The
			' currency is fixed at GBP, and no_shipping and no_note turn off those prompts on the
			' PayPal page.
			Me.Page.Response.Redirect("https://www.paypal.com/xclick/business=" & HttpUtility.UrlEncode(m_PayPalEmailAddress) & "&item_name=" & HttpUtility.UrlEncode(m_PayPalPaymentDescription) & "&item_number=" & _
																Page.Session("OrderNumber") & "&amount=" & totalCost & "&no_shipping=1&no_note=1&currency_code=GBP&bn=PP-BuyNowBF&payer_email=" & Uri.EscapeDataString(EmailField.Text))
		End If
	End Sub

	''' <summary>
	''' The basket quantity never goes above the stored stock quantity. For example, with 3 in stock
	''' and 3 in the basket the click changes nothing, while with 2 in the basket it becomes 3.
	''' After either case the grid is rebound and the totals are redrawn.
	''' </summary>
	Private Sub PlusButtonClicked(ByVal data As String)
		' Add 1 to quantity in basket, if stock available
		Dim Stock As SalesDataSet.StockRow = MerchandiseVend.Stock.GetStockItem(CInt(data))

		If Me.ShoppingCart.Item(CInt(data)).Quantity < Stock.Quantity Then
			Me.ShoppingCart.Item(CInt(data)).Quantity += 1
		End If
		StockGrid.DataBind()
		DisplayCost()
	End Sub

	''' <summary>
	''' An item whose quantity drops to zero is removed from the cart, so its row disappears when
	''' the grid is rebound. For example, a quantity of 1 becomes 0 and the item is removed. If that
	''' was the last item, DisplayCost hides the payment table.
	''' </summary>
	Private Sub MinusButtonClicked(ByVal data As String)
		' Subtract 1 from quantity in basket, and remove from basket if 0
		Me.ShoppingCart.Item(CInt(data)).Quantity -= 1
		If Me.ShoppingCart.Item(CInt(data)).Quantity = 0 Then
			Me.ShoppingCart.Remove(CInt(data))
		End If
		StockGrid.DataBind()
		DisplayCost()
	End Sub

	''' <summary>
	''' This is called by the template as each row binds. The box shows the cart quantity when the
	''' ID is in the cart and "0" otherwise, so a missing key never reaches the cart's indexer.
	''' </summary>
	Private Sub BasketDataBinding(ByVal control As TextBox, ByVal data As String)
		If Me.ShoppingCart.ContainsKey(CInt(data)) Then
			control.Text = CStr(Me.ShoppingCart.Item(CInt(data)).Quantity)
		Else
			control.Text = "0"
		End If
	End Sub

	''' <summary>
	''' The validator compares nothing itself. The result of WebTools.ValidateEmailAddress for the
	''' posted text becomes the validity of the field.
	''' </summary>
	Private Sub ValidateEmail_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles ValidateEmail.ServerValidate
		args.IsValid = WebTools.ValidateEmailAddress(args.Value)
	End Sub

	''' <summary>
	''' The cart is created on first access and stored in the session under a fixed key, so every
	''' request in the same session shares one cart. Callers must handle a Nothing result, which the
	''' Catch returns whenever the session can't be used.
	''' </summary>
	Private ReadOnly Property ShoppingCart() As ShoppingCart
		Get
			Try
				If Page.Session("MerchandiseShoppingCart") Is Nothing Then
					Me.Page.Session("MerchandiseShoppingCart") = New ShoppingCart
				End If
				Return CType(Page.Session("MerchandiseShoppingCart"), ShoppingCart)
			Catch ex As Exception
				' Unable to retrieve shopping cart due to using this control in a creation wizard
				Return Nothing
			End Try
		End Get
	End Property

	''' <summary>
	''' All four amounts start at zero, so the labels still render zero totals when there is no
	''' cart. The figures come from the cart's own properties and are formatted with the current
	''' culture's currency.
	''' </summary>
	Private Sub DisplayCost()
		Dim PreTaxCost As Single = 0
		Dim PreTaxDeliveryCost As Single = 0
		Dim TaxCost As Single = 0
		Dim TotalCost As Single = 0

		If Not Me.ShoppingCart Is Nothing Then
			' The payment table is shown only when the cart has at least one item. An empty basket
			' therefore shows only the grid's empty text.
			PaymentFieldsTable.Visible = (Me.ShoppingCart.Count() > 0)

			' The control's rate is pushed onto the cart before any total is read, so every figure
			' below is read after the cart holds the rate this control displays.
			Me.ShoppingCart.PercentageTax = PercentageTax

			PreTaxCost = Me.ShoppingCart.PreTaxTotalCost
			PreTaxDeliveryCost = Me.ShoppingCart.PreTaxTotalDeliveryCost
			TaxCost = Me.ShoppingCart.TotalTax
			TotalCost = Me.ShoppingCart.TotalCost
		End If

		With TotalItemCostCell
			.Align = "Right"
			.InnerHtml = Me.TotalItemCostText & ": " & Format(PreTaxCost, "c")
			' ColSpan 2 lets each total cell span both the label column and the input column of
			' the rows below.
			.ColSpan = 2
		End With

		' This guard matches the one that creates TotalTaxCell. The cell exists only when the rate
		' was positive while the children were being built.
		If PercentageTax > 0 Then
			With TotalTaxCell
				.Align = "Right"
				' For example, with a rate of 20 and tax of 3.5 under a UK culture, this cell
				' reads "Tax (20%): £3.50".
				.InnerHtml = Me.TotalTaxText & " (" & PercentageTax & "%): " & Format(TaxCost, "c")
				.ColSpan = 2
			End With
		End If

		With TotalDeliveryCostCell
			.Align = "Right"
			.InnerHtml = Me.TotalDeliveryCostText & ": " & Format(PreTaxDeliveryCost, "c")
			.ColSpan = 2
		End With

		With TotalCostCell
			.Align = "Right"
			.InnerHtml = "<b>" & Me.TotalCostText & ": " & Format(TotalCost, "c") & "</b>"
			.ColSpan = 2
		End With
	End Sub

#Region "Properties"

	<Bindable(False), Category("Appearance"), Description("The text displayed on the Pay button"), Localizable(True), _
			DefaultValue("Pay")> _
	Public Property ButtonText() As String
		Get
			Return m_ButtonText
		End Get
		Set(ByVal Value As String)
			m_ButtonText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(False), Description("Determines whether or not the song rows are spread across a number of pages."), Localizable(False)> _
	Public Property AllowPaging() As Boolean
		Get
			Return m_AllowPaging
		End Get
		Set(ByVal Value As Boolean)
			m_AllowPaging = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), Description("The number of songs shown on a page when AllowPaging is set to True."), _
		DefaultValue(10), Localizable(False)> _
	Public Property PageSize() As Integer
		Get
			Return m_PageSize
		End Get
		Set(ByVal Value As Integer)
			m_PageSize = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Basket is empty"), Description("The text that is displayed when the song basket is empty."), Localizable(True)> _
	Public Property NoStockText() As String
		Get
			Return m_NoStockText
		End Get
		Set(ByVal Value As String)
			m_NoStockText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(205), Description("The width in pixels of the Description column."), Localizable(False)> _
	Public Property DescriptionColumnWidth() As Integer
		Get
			Return m_DescriptionColumnWidth
		End Get
		Set(ByVal Value As Integer)
			' The column width is stored for the next build of the grid. The base Width is then
			' reassigned from the shadowed Width property.
			m_DescriptionColumnWidth = Value
			MyBase.Width = Width
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(150), Description("The width in pixels of the Artist column."), Localizable(False)> _
	Public Property ArtistColumnWidth() As Integer
		Get
			Return m_ArtistColumnWidth
		End Get
		Set(ByVal Value As Integer)
			m_ArtistColumnWidth = Value
			MyBase.Width = Width
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(40), Description("The width in pixels of the Price column."), Localizable(False)> _
	Public Property PriceColumnWidth() As Integer
		Get
			Return m_PriceColumnWidth
		End Get
		Set(ByVal Value As Integer)
			m_PriceColumnWidth = Value
			MyBase.Width = Width
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(70), Description("The width in pixels of the Basket column."), Localizable(False)> _
	Public Property BasketColumnWidth() As Integer
		Get
			Return m_BasketColumnWidth
		End Get
		Set(ByVal Value As Integer)
			m_BasketColumnWidth = Value
			MyBase.Width = Width
		End Set
	End Property

	''' <summary>
	''' This hides the base Unit-typed Width and returns its number as an Integer, whatever the
	''' unit. CInt rounds halves to even, so 120.5 becomes 120 and 121.5 becomes 122.
	''' </summary>
	Public Shadows ReadOnly Property Width() As Integer
		Get
			Return CInt(MyBase.Width.Value)
		End Get
	End Property

	Public Shadows ReadOnly Property Height() As Integer
		Get
			Return CInt(MyBase.Height.Value)
		End Get
	End Property

	<Bindable(False), Category("Appearance"), Description("Percentage of tax to be added to total price."), DefaultValue(0), Localizable(False)> _
	Public Property PercentageTax() As Single
		Get
			Return m_PercentageTax
		End Get
		Set(ByVal Value As Single)
			m_PercentageTax = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("You must enter email address."), Description("The text that is displayed by a validation summary if no email address is entered."), Localizable(False)> _
	Public Property EmailErrorMessage() As String
		Get
			Return m_EmailErrorMessage
		End Get
		Set(ByVal Value As String)
			m_EmailErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Email addresses do not match."), Description("The text that is displayed by a validation summary if no confirm email address is entered."), Localizable(False)> _
	Public Property ConfirmEmailErrorMessage() As String
		Get
			Return m_ConfirmEmailErrorMessage
		End Get
		Set(ByVal Value As String)
			m_ConfirmEmailErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Entered email address is invalid."), Description("The text that is displayed by a validation summary if an entered email address is invalid."), Localizable(False)> _
	Public Property InvalidEmailErrorMessage() As String
		Get
			Return m_InvalidEmailErrorMessage
		End Get
		Set(ByVal Value As String)
			m_InvalidEmailErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("You must enter First Name."), Description("The text that is displayed by a validation summary if no First Name is entered."), Localizable(False)> _
	Public Property FirstNameErrorMessage() As String
		Get
			Return m_FirstNameErrorMessage
		End Get
		Set(ByVal Value As String)
			m_FirstNameErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("You must enter Surname."), Description("The text that is displayed by a validation summary if no Surname is entered."), Localizable(False)> _
	Public Property SurnameErrorMessage() As String
		Get
			Return m_SurnameErrorMessage
		End Get
		Set(ByVal Value As String)
			m_SurnameErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("You must enter Address Line 1."), Description("The text that is displayed by a validation summary if no Address Line 1 is entered."), Localizable(False)> _
	Public Property Address1ErrorMessage() As String
		Get
			Return m_Address1ErrorMessage
		End Get
		Set(ByVal Value As String)
			m_Address1ErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("You must enter City."), Description("The text that is displayed by a validation summary if no City is entered."), Localizable(False)> _
	Public Property CityErrorMessage() As String
		Get
			Return m_CityErrorMessage
		End Get
		Set(ByVal Value As String)
			m_CityErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("You must enter Post Code."), Description("The text that is displayed by a validation summary if no Post Code is entered."), Localizable(False)> _
	Public Property PostCodeErrorMessage() As String
		Get
			Return m_PostCodeErrorMessage
		End Get
		Set(ByVal Value As String)
			m_PostCodeErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("You must enter Country."), Description("The text that is displayed by a validation summary if no Country is entered."), Localizable(False)> _
	Public Property CountryErrorMessage() As String
		Get
			Return m_CountryErrorMessage
		End Get
		Set(ByVal Value As String)
			m_CountryErrorMessage = Value
		End Set
	End Property

	<Bindable(False), Category("Action"), DefaultValue(""), Description("The email address of the PayPal account to which payment is to be sent."), Localizable(False)> _
	Public Property PayPalEmailAddress() As String
		Get
			Return m_PayPalEmailAddress
		End Get
		Set(ByVal Value As String)
			m_PayPalEmailAddress = Value
		End Set
	End Property

	<Bindable(False), Category("Action"), DefaultValue(""), Description("The text which describes to PayPal what the payment is for."), Localizable(False)> _
	Public Property PayPalPaymentDescription() As String
		Get
			Return m_PayPalPaymentDescription
		End Get
		Set(ByVal Value As String)
			m_PayPalPaymentDescription = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(""), Description("The artist whose songs are to be displayed."), Localizable(False)> _
	Public Property Artist() As String
		Get
			Return m_Artist
		End Get
		Set(ByVal Value As String)
			m_Artist = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(""), Description("The SkinId of the gridview control skin that provides the skin of the control gridviews."), Localizable(False)> _
	Public Property GridSkinID() As String
		Get
			Return m_GridSkinID
		End Get
		Set(ByVal Value As String)
			m_GridSkinID = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue(""), Description("The SkinId of the button control skin that provides the skin of the control buttons."), Localizable(False)> _
	Public Property ButtonSkinID() As String
		Get
			Return m_ButtonSkinID
		End Get
		Set(value As String)
			m_ButtonSkinID = value
		End Set
	End Property


	''' <summary>
	''' Reading this property first makes sure the child controls exist. The value is applied to
	''' every TextBox in the form when those controls are created.
	''' </summary>
	<Bindable(False), Category("Appearance"), DefaultValue(""), Description("The SkinId of the textbox control skin that provides the skin of the control textboxes."), Localizable(False)> _
	Public Property TextBoxSkinID() As String
		Get
			EnsureChildControls()
			Return m_TextBoxSkinID
		End Get
		Set(ByVal Value As String)
			m_TextBoxSkinID = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Description"), Description("The text that is displayed in the header of the Description column."), Localizable(False)> _
	Public Property DescriptionColumnText() As String
		Get
			Return m_DescriptionColumnText
		End Get
		Set(ByVal Value As String)
			m_DescriptionColumnText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Artist"), Description("The text that is displayed in the header of the Artist column."), Localizable(False)> _
	Public Property ArtistColumnText() As String
		Get
			Return m_ArtistColumnText
		End Get
		Set(ByVal Value As String)
			m_ArtistColumnText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Price"), Description("The text that is displayed in the header of the Price column."), Localizable(False)> _
	Public Property PriceColumnText() As String
		Get
			Return m_PriceColumnText
		End Get
		Set(ByVal Value As String)
			m_PriceColumnText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Basket"), Description("The text that is displayed in the header of the Basket column."), Localizable(False)> _
	Public Property BasketColumnText() As String
		Get
			Return m_BasketColumnText
		End Get
		Set(ByVal Value As String)
			m_BasketColumnText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Email Address"), Description("The text that is displayed beside the Email Address text box."), Localizable(False)> _
	Public Property EmailAddressText() As String
		Get
			Return m_EmailAddressText
		End Get
		Set(ByVal Value As String)
			m_EmailAddressText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Confirm Email Address"), Description("The text that is displayed beside the Confirm Email Address text box."), Localizable(False)> _
	Public Property ConfirmEmailAddressText() As String
		Get
			Return m_ConfirmEmailAddressText
		End Get
		Set(ByVal Value As String)
			m_ConfirmEmailAddressText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Total Item Cost"), Description("The text that is displayed beside the Total Item Cost value."), Localizable(False)> _
	Public Property TotalItemCostText() As String
		Get
			Return m_TotalItemCostText
		End Get
		Set(ByVal Value As String)
			m_TotalItemCostText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Total Delivery Cost"), Description("The text that is displayed beside the Total Delivery Cost value."), Localizable(False)> _
	Public Property TotalDeliveryCostText() As String
		Get
			Return m_TotalDeliveryCostText
		End Get
		Set(ByVal Value As String)
			m_TotalDeliveryCostText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Tax"), Description("The text that is displayed beside the Tax value."), Localizable(False)> _
	Public Property TotalTaxText() As String
		Get
			Return m_TotalTaxText
		End Get
		Set(ByVal Value As String)
			m_TotalTaxText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Total Cost"), Description("The text that is displayed beside the Total Cost value."), Localizable(False)> _
	Public Property TotalCostText() As String
		Get
			Return m_TotalCostText
		End Get
		Set(ByVal Value As String)
			m_TotalCostText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("First Name"), Description("The text that is displayed beside the First Name text box."), Localizable(False)> _
	Public Property FirstNameText() As String
		Get
			Return m_FirstNameText
		End Get
		Set(ByVal Value As String)
			m_FirstNameText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Surname"), Description("The text that is displayed beside the Surname text box."), Localizable(False)> _
	Public Property SurnameText() As String
		Get
			Return m_SurnameText
		End Get
		Set(ByVal Value As String)
			m_SurnameText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Address Line 1"), Description("The text that is displayed beside the Address Line 1 text box."), Localizable(False)> _
	Public Property Address1Text() As String
		Get
			Return m_Address1Text
		End Get
		Set(ByVal Value As String)
			m_Address1Text = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Address Line 2"), Description("The text that is displayed beside the Address Line 2 text box."), Localizable(False)> _
	Public Property Address2Text() As String
		Get
			Return m_Address2Text
		End Get
		Set(ByVal Value As String)
			m_Address2Text = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Address Line 3"), Description("The text that is displayed beside the Address Line 3 text box."), Localizable(False)> _
	Public Property Address3Text() As String
		Get
			Return m_Address3Text
		End Get
		Set(ByVal Value As String)
			m_Address3Text = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("City"), Description("The text that is displayed beside the City text box."), Localizable(False)> _
	Public Property CityText() As String
		Get
			Return m_CityText
		End Get
		Set(ByVal Value As String)
			m_CityText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Post Code"), Description("The text that is displayed beside the Post Code text box."), Localizable(False)> _
	Public Property PostCodeText() As String
		Get
			Return m_PostCodeText
		End Get
		Set(ByVal Value As String)
			m_PostCodeText = Value
		End Set
	End Property

	<Bindable(False), Category("Appearance"), DefaultValue("Country"), Description("The text that is displayed beside the Country text box."), Localizable(False)> _
	Public Property CountryText() As String
		Get
			Return m_CountryText
		End Get
		Set(ByVal Value As String)
			m_CountryText = Value
		End Set
	End Property

#End Region

End Class
