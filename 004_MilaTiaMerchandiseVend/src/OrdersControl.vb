' A server control that shows orders and, beneath them, the items of whichever order the user
' selects. CreateChildControls builds two ObjectDataSources and two read-only GridViews and places
' the grids inside one HTML table. Selecting an order row copies that row's ID into the items data
' source's orderNumber parameter, which the items grid then uses for its query. Deleting an order
' row rebinds the items grid. Every appearance and text property is copied into the grids only
' while child controls are built, so it has to be set before that happens.
Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' ToolboxData gives the markup inserted when the control is dropped from the toolbox. The two
''' hosting-permission attributes require callers, and any derived type, to hold at least Minimal
''' ASP.NET hosting permission.
''' </summary>
<ToolboxData("<{0}:OrdersControl runat=""server""> </{0}:OrdersControl>"), CLSCompliant(true), System.Web.AspNetHostingPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Level:=System.Web.AspNetHostingPermissionLevel.Minimal), System.Web.AspNetHostingPermissionAttribute(System.Security.Permissions.SecurityAction.InheritanceDemand, Level:=System.Web.AspNetHostingPermissionLevel.Minimal)>  _
Public NotInheritable Class OrdersControl
    Inherits CompositeControl

#Region "Declarations"

#Region "Controls"

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to whatever GridView is assigned here. Each
    ''' time CreateChildControls assigns a new grid, VB moves the handlers onto it.
    ''' </summary>
    Private WithEvents OrdersGrid As GridView
    ''' <summary>
    ''' Read only in CreateChildControls, where it is applied to both grids, so changing it later on
    ''' the same request has no effect on grids that already exist.
    ''' </summary>
    Private m_AllowPaging As Boolean
    ''' <summary>
    ''' Both grids use this page size. It is not checked here. GridView rejects values below 1, so a
    ''' bad value fails when CreateChildControls assigns it.
    ''' </summary>
    Private m_PageSize As Integer = 10
    Private m_NoOrdersText As String = "No Orders available"
    ''' <summary>
    ''' Shown by the items grid whenever its query returns no rows, which includes the state before
    ''' any order has been selected.
    ''' </summary>
    Private m_NoOrderItemsText As String = "Select an Order to view its items"

    Private OrdersDataSource As ObjectDataSource
    ''' <summary>
    ''' WithEvents is needed for the same reason as OrdersGrid: its SelectedIndexChanged handler
    ''' attaches through Handles.
    ''' </summary>
    Private WithEvents OrderItemsGrid As GridView
    Private OrderItemsDataSource As ObjectDataSource

#End Region

#Region "PrivateFields"

    ''' <summary>
    ''' Copied as-is to the SkinID of both grids. It only has an effect when the page applies a
    ''' theme that defines a matching GridView skin.
    ''' </summary>
    Private m_GridSkinID As String
    ''' <summary>
    ''' All of these plain fields hold their values for the current request only. None of them are
    ''' stored in view state, so they must be set again on each request, typically from declarative
    ''' markup.
    ''' </summary>
    Private m_OrdersTableTitle As String = "Orders"
    Private m_OrderNumberColumnText As String = "Order Number"
    Private m_EmailAddressColumnText As String = "Email Address"
    Private m_OrderDateColumnText As String = "Order Date"
    Private m_FirstNameColumnText As String = "First Name"
    Private m_SurnameColumnText As String = "Surname"
    Private m_Address1ColumnText As String = "Address Line 1"
    Private m_Address2ColumnText As String = "Address Line 2"
    Private m_Address3ColumnText As String = "Address Line 3"
    Private m_CityColumnText As String = "City"
    Private m_PostCodeColumnText As String = "Post Code"
    Private m_CountryColumnText As String = "Country"
    Private m_PaymentConfirmedColumnText As String = "Payment Confirmed"
    Private m_TaxPercentColumnText As String = "Tax %"
    Private m_TaxColumnText As String = "Tax"
    Private m_ValueColumnText As String = "Value"
    Private m_OrderItemsTableTitle As String = "Order Items"
    Private m_DescriptionColumnText As String = "Description"
    Private m_ArtistColumnText As String = "Artist"
    Private m_PriceColumnText As String = "Price"
    Private m_DeliveryCostColumnText As String = "Delivery Cost"
    Private m_QuantityColumnText As String = "Quantity"

#End Region

#End Region

#Region "Properties"

#Region "Appearance"

    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue(False), Description("Determines whether or not the song rows are spread across a number of pages.")> _
    Public Property AllowPaging() As Boolean
        Get
            Return m_AllowPaging
        End Get
        Set(ByVal Value As Boolean)
            m_AllowPaging = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue(10), Description("The number of songs shown on a page when AllowPaging is set to True.")> _
    Public Property PageSize() As Integer
        Get
            Return m_PageSize
        End Get
        Set(ByVal Value As Integer)
            m_PageSize = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(True), DefaultValue("No Orders available"), Description("The text that is displayed when the Orders database is empty.")> _
    Public Property NoOrdersText() As String
        Get
            Return m_NoOrdersText
        End Get
        Set(ByVal Value As String)
            m_NoOrdersText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(True), DefaultValue("Select an Order to view its items"), Description("The text that is displayed when no Order is selected.")> _
    Public Property NoOrderItemsText() As String
        Get
            Return m_NoOrderItemsText
        End Get
        Set(ByVal value As String)
            m_NoOrderItemsText = value
        End Set
    End Property
    ''' <summary>
    ''' Converts the base Unit value to Integer, which rounds and ignores the unit type. A width of
    ''' 120.6px returns 121, and 50% returns 50. An empty Unit gives 0.
    ''' </summary>
    Public ReadOnly Property Width() As Integer
        Get
            Return CType(MyBase.Width.Value, Integer)
        End Get
    End Property
    ''' <summary>
    ''' Rounds the same way as Width, and also ignores the unit type, so a height of 30.5px returns
    ''' 30 because VB rounds halves to the even integer.
    ''' </summary>
    Public ReadOnly Property Height() As Integer
        Get
            Return CType(MyBase.Height.Value, Integer)
        End Get
    End Property

#End Region

#Region "Grid"

    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue(""), Description("The SkinId of the gridview control skin that provides the skin of the control gridviews.")> _
    Public Property GridSkinID() As [String]
        Get
            Return m_GridSkinID
        End Get
        Set(ByVal Value As [String])
            m_GridSkinID = Value
        End Set
    End Property

#End Region

#Region "Text"

    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Orders"), Description("The text that is displayed above the Orders table.")> _
    Public Property OrdersTableTitle() As String
        Get
            Return m_OrdersTableTitle
        End Get
        Set(ByVal Value As String)
            m_OrdersTableTitle = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Order Number"), Description("The text that is displayed in the header of the Order Number column.")> _
    Public Property OrderNumberColumnText() As String
        Get
            Return m_OrderNumberColumnText
        End Get
        Set(ByVal Value As String)
            m_OrderNumberColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Email Address"), Description("The text that is displayed in the header of the Email Address column.")> _
    Public Property EmailAddressColumnText() As String
        Get
            Return m_EmailAddressColumnText
        End Get
        Set(ByVal Value As String)
            m_EmailAddressColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Order Date"), Description("The text that is displayed in the header of the Order Date column.")> _
    Public Property OrderDateColumnText() As String
        Get
            Return m_OrderDateColumnText
        End Get
        Set(ByVal Value As String)
            m_OrderDateColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("First Name"), Description("The text that is displayed in the header of the First Name column.")> _
    Public Property FirstNameColumnText() As String
        Get
            Return m_FirstNameColumnText
        End Get
        Set(ByVal Value As String)
            m_FirstNameColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Surname"), Description("The text that is displayed in the header of the Surname column.")> _
    Public Property SurnameColumnText() As String
        Get
            Return m_SurnameColumnText
        End Get
        Set(ByVal Value As String)
            m_SurnameColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Address Line 1"), Description("The text that is displayed in the header of the Address Line 1 column.")> _
    Public Property Address1ColumnText() As String
        Get
            Return m_Address1ColumnText
        End Get
        Set(ByVal Value As String)
            m_Address1ColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Address Line 2"), Description("The text that is displayed in the header of the Address Line 2 column.")> _
    Public Property Address2ColumnText() As String
        Get
            Return m_Address2ColumnText
        End Get
        Set(ByVal Value As String)
            m_Address2ColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Address Line 3"), Description("The text that is displayed in the header of the Address Line 3 column.")> _
    Public Property Address3ColumnText() As String
        Get
            Return m_Address3ColumnText
        End Get
        Set(value As String)
            m_Address3ColumnText = value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("City"), Description("The text that is displayed in the header of the City column.")> _
    Public Property CityColumnText() As String
        Get
            Return m_CityColumnText
        End Get
        Set(ByVal Value As String)
            m_CityColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Post Code"), Description("The text that is displayed in the header of the Post Code column.")> _
    Public Property PostCodeColumnText() As String
        Get
            Return m_PostCodeColumnText
        End Get
        Set(ByVal Value As String)
            m_PostCodeColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Country"), Description("The text that is displayed in the header of the Country column.")> _
    Public Property CountryColumnText() As String
        Get
            Return m_CountryColumnText
        End Get
        Set(ByVal Value As String)
            m_CountryColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Payment Confirmed"), Description("The text that is displayed in the header of the Payment Confirmed column.")> _
    Public Property PaymentConfirmedColumnText() As String
        Get
            Return m_PaymentConfirmedColumnText
        End Get
        Set(ByVal Value As String)
            m_PaymentConfirmedColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Tax %"), Description("The text that is displayed in the header of the Tax Percent column.")> _
    Public Property TaxPercentColumnText() As String
        Get
            Return m_TaxPercentColumnText
        End Get
        Set(ByVal Value As String)
            m_TaxPercentColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Tax"), Description("The text that is displayed in the header of the Tax column.")> _
    Public Property TaxColumnText() As String
        Get
            Return m_TaxColumnText
        End Get
        Set(ByVal Value As String)
            m_TaxColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Value"), Description("The text that is displayed in the header of the Value column.")> _
    Public Property ValueColumnText() As String
        Get
            Return m_ValueColumnText
        End Get
        Set(ByVal Value As String)
            m_ValueColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Order Items"), Description("The text that is displayed above the Orders Items table.")> _
    Public Property OrderItemsTableTitle() As String
        Get
            Return m_OrderItemsTableTitle
        End Get
        Set(ByVal Value As String)
            m_OrderItemsTableTitle = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Description"), Description("The text that is displayed in the header of the Description column.")> _
    Public Property DescriptionColumnText() As String
        Get
            Return m_DescriptionColumnText
        End Get
        Set(ByVal Value As String)
            m_DescriptionColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Artist"), Description("The text that is displayed in the header of the Artist column.")> _
    Public Property ArtistColumnText() As String
        Get
            Return m_ArtistColumnText
        End Get
        Set(ByVal Value As String)
            m_ArtistColumnText = Value
        End Set
    End Property
    <Category("Appearance"),  Bindable(False), Localizable(False), DefaultValue("Price"), Description("The text that is displayed in the header of the Price column.")> _
    Public Property PriceColumnText() As String
        Get
            Return m_PriceColumnText
        End Get
        Set(ByVal Value As String)
            m_PriceColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Delivery Cost"), Description("The text that is displayed in the header of the Delivery Cost column.")> _
    Public Property DeliveryCostColumnText() As String
        Get
            Return m_DeliveryCostColumnText
        End Get
        Set(ByVal Value As String)
            m_DeliveryCostColumnText = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False), Localizable(False), DefaultValue("Quantity"), Description("The text that is displayed in the header of the Quantity column.")> _
    Public Property QuantityColumnText() As String
        Get
            Return m_QuantityColumnText
        End Get
        Set(ByVal Value As String)
            m_QuantityColumnText = Value
        End Set
    End Property

#End Region

#End Region

#Region "Constructors"

#Region "New"

    Public Sub New()
        MyBase.New()
        ' Throws if the license manager rejects this type, so construction fails before any child
        ' control exists.
        LicenseManager.Validate(GetType(OrdersControl), Me)
    End Sub

#End Region

#End Region

#Region "Public Methods"

#Region "Overrides"

#Region "CreateChildControls"

    ''' <summary>
    ''' Rebuilds the whole control tree from the current property values, which means properties set
    ''' after this runs do not reach the grids. Each grid finds its data source through
    ''' DataSourceID, which is resolved by ID inside this control's naming container. For that
    ''' reason both data sources are added to this control's own Controls collection, not nested
    ''' inside the table.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        ' Discards children from any earlier build so that a second call does not duplicate the
        ' data sources, grids or table.
        Controls.Clear()

        ' Reading the orders calls GetOrders on the type named by TypeName. A delete from the
        ' orders grid calls DeleteOrder on that same type, passing the deleted row's ID key.
        OrdersDataSource = New ObjectDataSource()
        With OrdersDataSource
            .ID = "OrdersDataSource"
            .SelectMethod = "GetOrders"
            .DeleteMethod = "DeleteOrder"
            .TypeName = "MilaTia.MerchandiseVend.Orders"
        End With

        ' Reading the items calls GetOrderItems with one parameter, orderNumber. That parameter is
        ' the only link between the two grids.
        OrderItemsDataSource = New ObjectDataSource()
        With OrderItemsDataSource
            .ID = "OrderItemsDataSource"
            .SelectMethod = "GetOrderItems"
            ' Creates the parameter with an empty string as its default value.
            ' OrdersGrid_SelectedIndexChanged overwrites that default with the selected order's
            ' ID. Until that happens, the query runs with the empty string.
            .SelectParameters.Add("orderNumber", String.Empty)
            .TypeName = "MilaTia.MerchandiseVend.OrderItems"
        End With

#Region "Orders"

        ' The layout is one column of four rows: orders title, orders grid, items title, items
        ' grid. CellSpacing of 10 puts a 10-pixel gap between these rows.
        Dim wholeControlTable As New HtmlTable()
        With wholeControlTable
            .CellPadding = 0
            .CellSpacing = 10
        End With

        Dim ordersTitleRow As New HtmlTableRow()
        Dim ordersTitleCell As New HtmlTableCell()
        wholeControlTable.Rows.Add(ordersTitleRow)
        ordersTitleRow.Cells.Add(ordersTitleCell)
        ' The title is written as inner HTML, wrapped in a bold tag, and is not encoded.
        ordersTitleCell.InnerHtml = "<b>" + Me.OrdersTableTitle + "</b>"

        Dim ordersGridRow As New HtmlTableRow()
        Dim ordersGridCell As New HtmlTableCell()
        ordersGridRow.Cells.Add(ordersGridCell)
        wholeControlTable.Rows.Add(ordersGridRow)

        OrdersGrid = New GridView()
        ' The grid is placed in its cell before it is configured. This is harmless because the
        ' table is not yet in the control tree, so nothing is tracked until the table is added at
        ' the end.
        ordersGridCell.Controls.Add(OrdersGrid)
        With OrdersGrid
            .ID = "OrdersGrid"
            ' View state keeps the rendered rows and the selected index across postbacks.
            ' SelectedIndexChanged and SelectedValue depend on this to identify the clicked order.
            .EnableViewState = True
            .AutoGenerateColumns = False
            ' Must equal the ID given to OrdersDataSource above, or the grid cannot find its data
            ' at bind time.
            .DataSourceID = "OrdersDataSource"
            .AllowPaging = Me.AllowPaging
            .PageSize = Me.PageSize
            .EmptyDataText = Me.NoOrdersText
            ' The generated Select link is the only way a user chooses an order, and choosing one
            ' drives what the items grid shows.
            .AutoGenerateSelectButton = True
            ' With ID as the data key, SelectedValue returns the selected order's ID, and a delete
            ' sends that ID to DeleteOrder.
            .DataKeyNames = New String() {"ID"}
            ' The generated Delete link triggers DeleteOrder through the data source.
            ' OrdersGrid_RowDeleted then refreshes the items grid.
            .AutoGenerateDeleteButton = True
            .SkinID = Me.GridSkinID
        End With

        ' Columns are added explicitly because AutoGenerateColumns is off. Each DataField must
        ' match a property or column name in the rows that GetOrders returns. The column order
        ' here is the display order.
        Dim orderNumberColumn As New BoundField()
        With orderNumberColumn
            .HeaderText = Me.OrderNumberColumnText
            .DataField = "ID"
            ' Every column in both grids is read-only. The grids offer no editing, so only select
            ' and delete actions ever reach the data source.
            .ReadOnly = True
            ' A Unit built from an integer is in pixels, so this column is 200 pixels wide. Header
            ' and item widths are set to the same value so headers line up with their cells.
            .HeaderStyle.Width = New Unit(200)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(200)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(orderNumberColumn)

        Dim emailAddressColumn As New BoundField()
        With emailAddressColumn
            .HeaderText = Me.EmailAddressColumnText
            .DataField = "EmailAddress"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(emailAddressColumn)

        Dim orderDateColumn As New BoundField()
        With orderDateColumn
            .HeaderText = Me.OrderDateColumnText
            .DataField = "OrderDate"
            ' HtmlEncode is turned off so the format string is applied to the raw date value
            ' rather than to an already-converted string.
            .HtmlEncode = False
            ' The {0:d} format renders a short date in the current culture with no time part.
            .DataFormatString = "{0:d}"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(100)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(100)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center
        End With
        OrdersGrid.Columns.Add(orderDateColumn)

        Dim firstNameColumn As New BoundField()
        With firstNameColumn
            .HeaderText = Me.FirstNameColumnText
            .DataField = "FirstName"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(firstNameColumn)

        Dim surnameColumn As New BoundField()
        With surnameColumn
            .HeaderText = Me.SurnameColumnText
            .DataField = "Surname"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(surnameColumn)

        Dim address1Column As New BoundField()
        With address1Column
            .HeaderText = Me.Address1ColumnText
            .DataField = "Address1"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(address1Column)

        Dim address2Column As New BoundField()
        With address2Column
            .HeaderText = Me.Address2ColumnText
            .DataField = "Address2"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(address2Column)

        Dim address3Column As New BoundField()
        With address3Column
            .HeaderText = Me.Address3ColumnText
            .DataField = "Address3"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(address3Column)

        Dim cityColumn As New BoundField()
        With cityColumn
            .HeaderText = Me.CityColumnText
            .DataField = "City"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(cityColumn)

        Dim postCodeColumn As New BoundField()
        With postCodeColumn
            .HeaderText = Me.PostCodeColumnText
            .DataField = "PostCode"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(postCodeColumn)

        Dim countryColumn As New BoundField()
        With countryColumn
            .HeaderText = Me.CountryColumnText
            .DataField = "Country"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrdersGrid.Columns.Add(countryColumn)

        Dim paymentConfirmedColumn As New BoundField()
        With paymentConfirmedColumn
            .HeaderText = Me.PaymentConfirmedColumnText
            ' No format string is set, so the value is shown as whatever its default string
            ' conversion produces.
            .DataField = "PaymentConfirmed"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center
        End With
        OrdersGrid.Columns.Add(paymentConfirmedColumn)

        Dim taxPercentColumn As New BoundField()
        With taxPercentColumn
            .HeaderText = Me.TaxPercentColumnText
            ' Also unformatted: the stored percentage is printed as it stands, with no percent
            ' sign added by the grid.
            .DataField = "TaxPercent"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(70)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(70)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center
        End With
        OrdersGrid.Columns.Add(taxPercentColumn)

        Dim taxColumn As New BoundField()
        With taxColumn
            .HeaderText = Me.TaxColumnText
            .DataField = "Tax"
            ' Encoding is disabled again so that the currency format below applies to the numeric
            ' value.
            .HtmlEncode = False
            ' The {0:c} format renders currency using the current culture's symbol and decimal
            ' places, so a Tax of 2.5 appears as a culture-specific amount such as 2.50 with a
            ' symbol.
            .DataFormatString = "{0:c}"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(70)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(70)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center
        End With
        OrdersGrid.Columns.Add(taxColumn)

        Dim valueColumn As New BoundField()
        With valueColumn
            .HeaderText = Me.ValueColumnText
            .DataField = "Value"
            .HtmlEncode = False
            ' Uses the same currency formatting as the Tax column, so both money columns follow
            ' the same culture.
            .DataFormatString = "{0:c}"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(70)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(70)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center
        End With
        OrdersGrid.Columns.Add(valueColumn)

#End Region

#Region "Order Items"

        Dim orderItemsTitleRow As New HtmlTableRow()
        Dim orderItemsTitleCell As New HtmlTableCell()
        wholeControlTable.Rows.Add(orderItemsTitleRow)
        orderItemsTitleRow.Cells.Add(orderItemsTitleCell)
        ' Inserted unencoded inside a bold tag, just like the orders title.
        orderItemsTitleCell.InnerHtml = "<b>" + Me.OrderItemsTableTitle + "</b>"

        Dim orderItemsRow As New HtmlTableRow()
        Dim orderItemsCell As New HtmlTableCell()
        orderItemsRow.Cells.Add(orderItemsCell)
        wholeControlTable.Rows.Add(orderItemsRow)

        ' The items grid has no select or delete buttons. The user can only page through the rows
        ' of the order chosen in the orders grid.
        OrderItemsGrid = New GridView()
        orderItemsCell.Controls.Add(OrderItemsGrid)
        With OrderItemsGrid
            .ID = "OrderItemsGrid"
            .EnableViewState = True
            .AutoGenerateColumns = False
            ' Must equal the ID given to OrderItemsDataSource, whose orderNumber parameter decides
            ' which order's rows appear.
            .DataSourceID = "OrderItemsDataSource"
            ' Paging settings are shared with the orders grid, so one AllowPaging and PageSize
            ' pair controls both.
            .AllowPaging = Me.AllowPaging
            .PageSize = Me.PageSize
            ' Shown whenever GetOrderItems returns no rows. That is the case before a selection,
            ' and also after a selected order's items are gone.
            .EmptyDataText = Me.NoOrderItemsText
            ' DataKeyNames is set here too, so each item row keeps its own ID key, even though no
            ' action in this control reads that key.
            .DataKeyNames = New String() {"ID"}
            .SkinID = Me.GridSkinID
        End With

        ' Reuses OrderNumberColumnText as its header but binds to the item's OrderID field. Both
        ' grids therefore label the order reference the same way.
        Dim orderNumberColumn2 As New BoundField()
        With orderNumberColumn2
            .HeaderText = Me.OrderNumberColumnText
            .DataField = "OrderID"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(200)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(200)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrderItemsGrid.Columns.Add(orderNumberColumn2)

        Dim descriptionColumn As New BoundField()
        With descriptionColumn
            .HeaderText = Me.DescriptionColumnText
            .DataField = "Description"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(200)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(200)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrderItemsGrid.Columns.Add(descriptionColumn)

        Dim artistColumn As New BoundField()
        With artistColumn
            .HeaderText = Me.ArtistColumnText
            .DataField = "Artist"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(150)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = New Unit(150)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        OrderItemsGrid.Columns.Add(artistColumn)

        Dim priceColumn As New BoundField()
        With priceColumn
            .HeaderText = Me.PriceColumnText
            .DataField = "Price"
            .HtmlEncode = False
            ' Item prices use the same culture-based currency format as the order money columns.
            .DataFormatString = "{0:c}"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(70)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(70)
            ' The header is centered but the cells are right-aligned, so the digits of the amounts
            ' line up beneath one another.
            .ItemStyle.HorizontalAlign = HorizontalAlign.Right
        End With
        OrderItemsGrid.Columns.Add(priceColumn)

        Dim deliveryCostColumn As New BoundField()
        With deliveryCostColumn
            .HeaderText = Me.DeliveryCostColumnText
            .DataField = "DeliveryCost"
            .HtmlEncode = False
            .DataFormatString = "{0:c}"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(130)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(130)
            ' Right-aligned like Price, so the two money columns in the items grid line up on
            ' their digits.
            .ItemStyle.HorizontalAlign = HorizontalAlign.Right
        End With
        OrderItemsGrid.Columns.Add(deliveryCostColumn)

        Dim quantityColumn As New BoundField()
        With quantityColumn
            .HeaderText = Me.QuantityColumnText
            .DataField = "Quantity"
            .ReadOnly = True
            .HeaderStyle.Width = New Unit(100)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = New Unit(100)
            ' The quantity is shown unformatted and right-aligned, without a format string.
            .ItemStyle.HorizontalAlign = HorizontalAlign.Right
        End With
        OrderItemsGrid.Columns.Add(quantityColumn)

#End Region

        ' The data sources are added directly to this control, not to the table, so DataSourceID
        ' lookups within this naming container can find them.
        Controls.Add(OrdersDataSource)
        Controls.Add(OrderItemsDataSource)

        ' Added last. Until this point the table and grids were built outside the live control
        ' tree.
        Controls.Add(wholeControlTable)
    End Sub

#End Region

#End Region

#End Region

#Region "Private Methods"

#Region "Event Handlers"

    ''' <summary>
    ''' Runs when a row's Select link is clicked. Setting the parameter's default value changes what
    ''' the items data source's next select passes to GetOrderItems. For example, selecting the
    ''' order whose ID is 42 makes the items query run with orderNumber "42".
    ''' </summary>
    Private Sub OrdersGrid_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles OrdersGrid.SelectedIndexChanged
        'Can't use SelectedValue directly - the compiler has trouble with implicit casting and the Late Binding Support setting.
        OrderItemsDataSource.SelectParameters.Item("orderNumber").DefaultValue = CStr(OrdersGrid.SelectedValue)
    End Sub

    ''' <summary>
    ''' After DeleteOrder has run, the items grid is bound again. The orderNumber parameter is not
    ''' changed here, so the query reuses the last selected order number, including when that was
    ''' the deleted order.
    ''' </summary>
    Protected Sub OrdersGrid_RowDeleted(ByVal sender As Object, ByVal e As GridViewDeletedEventArgs) Handles OrdersGrid.RowDeleted
        OrderItemsGrid.DataBind()
    End Sub

    ''' <summary>
    ''' Rebinds the items grid whenever its own selection changes. The grid generates no select
    ''' button, so this handler runs only if a select command reaches the grid some other way.
    ''' </summary>
    Private Sub OrderItemsGrid_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles OrderItemsGrid.SelectedIndexChanged
        OrderItemsGrid.DataBind()
    End Sub

#End Region

#End Region

End Class
