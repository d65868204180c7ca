Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Represents the class that implements a control that displays stock items for
''' purchase. Stock items may be added or removed from the shopping cart. If
''' subsequently, an attempt is made to move to a page which has an associated
''' StockControl instance which has been added to a MasterPage instance then
''' an attempt is made to retain the contents of the corresponding shopping
''' cart.
''' </summary>
''' <remarks>
''' This control consists of a Stock table row and a Checkout button. Each stock item row contains columns
''' for the Description, Artist, View, Price and Basket Tray controls.
''' </remarks>
<ToolboxData("<{0}:StockControl runat=""server""> </{0}:StockControl>"), _
CLSCompliant(True), DefaultProperty("ButtonText"), _
LicenseProvider(GetType(Utilities.LicenseProvider)), _
System.Web.AspNetHostingPermission(System.Security.Permissions.SecurityAction.Demand, Level:=System.Web.AspNetHostingPermissionLevel.Minimal), _
System.Web.AspNetHostingPermission(System.Security.Permissions.SecurityAction.InheritanceDemand, Level:=System.Web.AspNetHostingPermissionLevel.Minimal)> _
Public NotInheritable Class StockControl
    Inherits CompositeControl

#Region "Fields"

    ''' <summary>
    ''' The initial values here must match the DefaultValue attributes on the matching
    ''' properties, because the designer compares against those attributes to decide what to
    ''' write into the markup.
    ''' </summary>
    Private m_ButtonText As String = "Checkout" 'field that stores the value of the ButtonText property
    Private m_ButtonSkinID As String 'field that stores the value of the ButtonSkinID property
    Private m_AllowPaging As Boolean 'field that stores the value of the AllowPaging property
    ''' <summary>
    ''' Takes effect only when AllowPaging is True. It is copied to the grid when the child
    ''' controls are created.
    ''' </summary>
    Private m_PageSize As Integer = 10 'field that stores the value of the PageSize property
    Private m_NoStockText As String = "No stock available"
    Private m_GridSkinID As String 'field that stores the value of the GridSkinID property
    Private StockDataSource As ObjectDataSource 'represents the datasource control that provides the datasource that populates this control
    Private m_ViewButtonImageUrl As String 'field that stores the value of the ViewButtonImageUrl
    Private m_CheckoutUrl As String 'field that stores the value of the CheckoutUrl property
    ''' <summary>
    ''' With the default widths the control is 200 + 150 + 32 + 40 + 70 = 492 pixels wide, or
    ''' 342 pixels when Artist is set and the Artist column is left out.
    ''' </summary>
    Private m_DescriptionColumnWidth As Integer = 200 'field that stores the value of the DescriptionColumnWidth property
    Private m_ArtistColumnWidth As Integer = 150 'field that stores the value of the ArtistColumnWidth property
    Private m_ViewColumnWidth As Integer = 32 'field that stores the value of the ViewColumnWidth property
    Private m_PriceColumnWidth As Integer = 40 'field that stores the value of the PriceColumnWidth property
    Private m_BasketColumnWidth As Integer = 70 'field that stores the value of the BasketColumnWidth property
    ''' <summary>
    ''' Left as Nothing until set. VB string equality treats Nothing as equal to String.Empty,
    ''' so an unset Artist behaves like an empty one: every artist is listed and the Artist
    ''' column is shown.
    ''' </summary>
    Private m_Artist As String 'field that stores the value of the Artist property
    Private m_ImageViewerUrl As String 'field that stores the value of the ImageViewerUrl property
    Private m_ImageViewerWidth As Integer = 300 'field that stores the value of the ImageViewerWidth property
    Private m_ImageViewerHeight As Integer = 200 'field that stores the value of the ImageViewerHeight property
    Private m_DescriptionColumnText As String = "Description" 'field that stores the value of the DescriptionColumnText property
    Private m_ArtistColumnText As String = "Artist" 'field that stores the value of the ArtistColumnText property
    Private m_PriceColumnText As String = "Price" 'field that stores the value of the PriceColumnText property
    Private m_ViewColumnText As String = "View" 'field that stores the value of the ViewColumnText property
    Private m_BasketColumnText As String = "Basket" 'field that stores the value of the BasketColumnText property
    Private ImageViewer As Panel 'displays the image of the selected stock item 
    Private ImageViewerImage As Image 'displays the stock image viewer
    ''' <summary>
    ''' WithEvents fields re-attach their Handles clauses whenever a new instance is assigned,
    ''' so the controls recreated in CreateChildControls stay wired to the handlers below.
    ''' </summary>
    Private WithEvents ImageViewerCloseButton As Button 'represents the close button which when clicked closes the image viewer
    Private m_ImageViewerBorderStyle As BorderStyle = BorderStyle.Solid 'field that stores the value of the ImageViewerBorderStyle property
    ''' <summary>
    ''' A Unit string without a suffix is read as pixels, so the default border is 2 pixels.
    ''' </summary>
    Private m_ImageViewerBorderWidth As Unit = Unit.Parse("2") 'field that stores the value of the ImageViewerBorderWidth property
    Private m_ImageViewerBackColor As System.Drawing.Color = System.Drawing.Color.White 'field that stores the value of the ImageViewerBackColor property
    Private m_ImageViewerCloseButtonText As String = "Close" 'field that stores the value of the ImageViewerCloseButtonText property
    Private WithEvents CheckoutButton As Button 'represents the Checkout button
    Private WithEvents StockGrid As GridView 'represents the gridview control for the stock table

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the text displayed on the checkout button.
    ''' </summary>
    ''' <value>The text displayed on the checkout button.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text displayed on the Checkout button."), _
    System.ComponentModel.Bindable(False), Localizable(True), System.ComponentModel.DefaultValue("Checkout")> _
    Public Property ButtonText() As String
        Get
            Return m_ButtonText
        End Get
        Set(ByVal value As String)
            m_ButtonText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether to show each stock item on a separate Web page.
    ''' </summary>
    ''' <value>True if paging is enabled; otherwise false.</value>
    <Bindable(False), Category("Appearance"), _
    Description("Determines whether or not the song rows are spread across a number of pages."), _
    Localizable(False), System.ComponentModel.DefaultValue(False)> Public Property AllowPaging() As Boolean
        Get
            Return m_AllowPaging
        End Get
        Set(ByVal value As Boolean)
            m_AllowPaging = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the maximum number of stock items listed per page when paging is enabled.
    ''' </summary>
    ''' <value>The maximum number of stock items listed per page.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The number of songs shown on a page when AllowPaging is set to True."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(10)> _
    Public Property PageSize() As Integer
        Get
            Return m_PageSize
        End Get
        Set(ByVal value As Integer)
            m_PageSize = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text displayed by this control when the data-bound control does not contain any rows.
    ''' </summary>
    ''' <value>The message to display when the data-bound control does not contain any rows.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text that is displayed when the stock database is empty."), Bindable(False), _
    Localizable(True), System.ComponentModel.DefaultValue("No stock available")> _
    Public Property NoStockText() As String
        Get
            Return m_NoStockText
        End Get
        Set(ByVal value As String)
            m_NoStockText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the file path or URL to the image shown in the View column.
    ''' </summary>
    ''' <value>The file path or URL to the image shown in the View column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The location of the image used for the View column buttons."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue("")> _
    Public Property ViewButtonImageUrl() As String
        Get
            Return m_ViewButtonImageUrl
        End Get
        Set(ByVal value As String)
            m_ViewButtonImageUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the file path or URL to the page which is navigated to when the checkout button is clicked.
    ''' </summary>
    ''' <value>The file path or URL to the page which is navigated to when the checkout button is clicked.</value>
    ''' <remarks>
    ''' If this property is not set then the page that the stock control is on is reloaded when the checkout
    ''' button is clicked.
    ''' </remarks>
    <System.ComponentModel.Category("Action"), _
    System.ComponentModel.Description("The location of the page to navigate to when the Checkout button is clicked."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue("")> _
    Public Property CheckoutUrl() As String
        Get
            Return m_CheckoutUrl
        End Get
        Set(ByVal value As String)
            m_CheckoutUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the width in pixels of the Description column.
    ''' </summary>
    ''' <value>The width in pixels of the Description column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The width in pixels of the Description column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(200)> _
    Public Property DescriptionColumnWidth() As Integer
        Get
            Return m_DescriptionColumnWidth
        End Get
        Set(ByVal value As Integer)
            ' Width here is this class's own Integer property, not the base Unit. It converts
            ' to a pixel Unit, which keeps the base width equal to the sum of the displayed
            ' column widths.
            m_DescriptionColumnWidth = value

            'since the width of this control is the sum of all the columns, then when a column width is
            'changed this controls width has also changed. Therefore, the Width property is set to its new
            'value.
            MyBase.Width = Width
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the width in pixels of the Artist column.
    ''' </summary>
    ''' <value>The width in pixels of the Artist column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The width in pixels of the Artist column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(150)> _
    Public Property ArtistColumnWidth() As Integer
        Get
            Return m_ArtistColumnWidth
        End Get
        Set(ByVal value As Integer)
            m_ArtistColumnWidth = value

            'since the width of this control is the sum of all the columns, then when a column width is
            'changed this controls width has also changed. Therefore, the Width property is set to its new
            'value.
            MyBase.Width = Width
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the width in pixels of the View column.
    ''' </summary>
    ''' <value>The width in pixels of the View column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The width in pixels of the View column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(32)> _
    Public Property ViewColumnWidth() As Integer
        Get
            Return m_ViewColumnWidth
        End Get
        Set(ByVal value As Integer)
            m_ViewColumnWidth = value

            'since the width of this control is the sum of all the columns, then when a column width is
            'changed this controls width has also changed. Therefore, the Width property is set to its new
            'value.
            MyBase.Width = Width
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the width in pixels of the Price column.
    ''' </summary>
    ''' <value>The width in pixels of the Price column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The width in pixels of the Price column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(40)> _
    Public Property PriceColumnWidth() As Integer
        Get
            Return m_PriceColumnWidth
        End Get
        Set(ByVal value As Integer)
            m_PriceColumnWidth = value

            'since the width of this control is the sum of all the columns, then when a column width is
            'changed this controls width has also changed. Therefore, the Width property is set to its new
            'value.
            MyBase.Width = Width
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the width in pixels of the Basket column.
    ''' </summary>
    ''' <value>The width in pixels of the Basket column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The width in pixels of the Basket column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(70)> _
    Public Property BasketColumnWidth() As Integer
        Get
            Return m_BasketColumnWidth
        End Get
        Set(ByVal value As Integer)
            m_BasketColumnWidth = value

            'since the width of this control is the sum of all the columns, then when a column width is
            'changed this controls width has also changed. Therefore, the Width property is set to its new
            'value.
            MyBase.Width = Width
        End Set
    End Property

    ''' <summary>
    ''' Gets the width in pixels of this control.
    ''' </summary>
    ''' <value>The width of this control.</value>
    Public Shadows ReadOnly Property Width() As Integer
        Get
            'if showing all artists
            If m_Artist = String.Empty Then
                'return the width as all columns are displayed
                Return m_DescriptionColumnWidth + m_ArtistColumnWidth + m_ViewColumnWidth + m_PriceColumnWidth + m_BasketColumnWidth
            Else 'artist of stock item is implicit
                'return the width as the Artist column is not displayed
                Return m_DescriptionColumnWidth + m_ViewColumnWidth + m_PriceColumnWidth + m_BasketColumnWidth
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the height in pixels of this control.
    ''' </summary>
    ''' <value>The height of this control.</value>
    Public Shadows ReadOnly Property Height() As Integer
        Get
            'defers to the Height property of the base control
            Return CType(MyBase.Height.Value, Integer)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the artist whose stock items are displayed.
    ''' </summary>
    ''' <value>The artist whose stock items are displayed.</value>
    <System.ComponentModel.Category("Action"), _
    System.ComponentModel.Description("The name of the specific artist whose songs are to be displayed. When this property is set the Artist column is not displayed."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue("")> _
    Public Property Artist() As String
        Get
            Return m_Artist
        End Get
        Set(ByVal value As String)
            m_Artist = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the SkinId of the GridView control skin that provides the skin of the control
    ''' gridviews.
    ''' </summary>
    ''' <value>The SkinId of the GridView control skin that provides the skin of the control gridview.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The SkinId of the gridview control skin that provides the skin of the control gridviews."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue("")> _
    Public Property GridSkinID() As String
        Get
            Return m_GridSkinID
        End Get
        Set(ByVal value As String)
            m_GridSkinID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the SkinId of the button control skin that provides the skin of the control
    ''' buttons.
    ''' </summary>
    ''' <value>The SkinId of the button control skin that provides the skin of the control buttons.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The SkinId of the button control skin that provides the skin of the control buttons."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue("")> _
    Public Property ButtonSkinID() As String
        Get
            Return m_ButtonSkinID
        End Get
        Set(ByVal value As String)
            m_ButtonSkinID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the URL of the page containing an instance of DisplayImageControl 
    ''' which when navigated to displays the image for the selected stock item.
    ''' </summary>
    ''' <value>The URL of the page containing the DisplayImageControl.</value>
    ''' <remarks>
    ''' This control searches for the first instance of DisplayImageControl in the page to which it navigates.
    ''' Therefore, only one instance of DisplayImageControl should be added to each web page intended
    ''' to display images.
    ''' </remarks>
    <System.ComponentModel.Category("Action"), _
    System.ComponentModel.Description("The URL of the page which contains an instance of DisplayImageControl."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue("")> _
    Public Property ImageViewerUrl() As String
        Get
            Return m_ImageViewerUrl
        End Get
        Set(ByVal value As String)
            m_ImageViewerUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the width in pixels of the image that is displayed of a stock item.
    ''' </summary>
    ''' <value>The width of the image of the stock item.</value>
    <System.ComponentModel.Category("Action"), _
    System.ComponentModel.Description("The width in pixels of the image that is displayed of a stock item."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue(300)> _
    Public Property ImageViewerWidth() As Integer
        Get
            Return m_ImageViewerWidth
        End Get
        Set(ByVal value As Integer)
            m_ImageViewerWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the height in pixels of the image that is displayed of a stock item.
    ''' </summary>
    ''' <value>The height of the image of the stock item.</value>
    <System.ComponentModel.Category("Action"), _
    System.ComponentModel.Description("The height in pixels of the image that is displayed of a stock item."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue(200)> _
    Public Property ImageViewerHeight() As Integer
        Get
            Return m_ImageViewerHeight
        End Get
        Set(ByVal value As Integer)
            m_ImageViewerHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text displayed in the header of the Description column.
    ''' </summary>
    ''' <value>The text displayed in the header of the Description column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text that is displayed in the header of the Description column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue("Description")> _
    Public Property DescriptionColumnText() As String
        Get
            Return m_DescriptionColumnText
        End Get
        Set(ByVal value As String)
            m_DescriptionColumnText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text displayed in the header of the Artist column.
    ''' </summary>
    ''' <value>The text displayed in the header of the Artist column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text that is displayed in the header of the Artist column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue("Artist")> _
    Public Property ArtistColumnText() As String
        Get
            Return m_ArtistColumnText
        End Get
        Set(ByVal value As String)
            m_ArtistColumnText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text displayed in the header of the Price column.
    ''' </summary>
    ''' <value>The text displayed in the header of the Price column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text that is displayed in the header of the Price column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue("Price")> _
    Public Property PriceColumnText() As String
        Get
            Return m_PriceColumnText
        End Get
        Set(ByVal value As String)
            m_PriceColumnText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text displayed in the header of the View column.
    ''' </summary>
    ''' <value>The text displayed in the header of the View column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text that is displayed in the header of the View column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue("View")> _
    Public Property ViewColumnText() As String
        Get
            Return m_ViewColumnText
        End Get
        Set(ByVal value As String)
            m_ViewColumnText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text displayed in the header of the Basket column.
    ''' </summary>
    ''' <value>The text displayed in the header of the Basket column.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text that is displayed in the header of the Basket column."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue("Basket")> _
    Public Property BasketColumnText() As String
        Get
            Return m_BasketColumnText
        End Get
        Set(ByVal value As String)
            m_BasketColumnText = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the style applied to the Image Viewer border width.
    ''' </summary>
    ''' <value>One of the BorderStyle values.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The style applied to the Image Viewer border."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(GetType(BorderStyle), "Solid")> _
    Public Property ImageViewerBorderStyle() As BorderStyle
        Get
            Return m_ImageViewerBorderStyle
        End Get
        Set(ByVal value As BorderStyle)
            m_ImageViewerBorderStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the width of the Image Viewer border.
    ''' </summary>
    ''' <value>An Unit that represents the border width.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The width of the Image Viewer border."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue(GetType(Unit), "2")> _
    Public Property ImageViewerBorderWidth() As Unit
        Get
            Return m_ImageViewerBorderWidth
        End Get
        Set(ByVal value As Unit)
            m_ImageViewerBorderWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the background color of the Image Viewer.
    ''' </summary>
    ''' <value>A System.Drawing.Color that represents the background color.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The background color of the Image Viewer."), _
    Bindable(False), Localizable(False), System.ComponentModel.DefaultValue(GetType(System.Drawing.Color), "White")> _
    Public Property ImageViewerBackColor() As System.Drawing.Color
        Get
            Return m_ImageViewerBackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_ImageViewerBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the text displayed on the Image Viewer close button.
    ''' </summary>
    ''' <value>The text displayed on the Image Viewer close button.</value>
    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.Description("The text that is displayed on the Image Viewer close button."), Bindable(False), _
    Localizable(False), System.ComponentModel.DefaultValue("Close")> _
    Public Property ImageViewerCloseButtonText() As String
        Get
            Return m_ImageViewerCloseButtonText
        End Get
        Set(ByVal value As String)
            m_ImageViewerCloseButtonText = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Initializes a new instance of the StockControl class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' LicenseManager.Validate throws a LicenseException when the license provider grants
        ' no valid license, so the control cannot be constructed without one.
        System.ComponentModel.LicenseManager.Validate(GetType(StockControl), Me) 'license validation
    End Sub

#End Region

#Region "Protected"

    ''' <summary>
    ''' Synchronously creates a StockControl control and adds it to the Controls collection.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        ' Builds the whole child tree: the data source, the stock grid and its columns, the
        ' checkout button and the hidden image viewer. Every property is read at this point,
        ' so later property changes only show once the children are recreated. Clearing first
        ' stops a second call from adding a duplicate set of children.
        Controls.Clear() 'clear any existing controls

        'Create and configure the datasource control to point to the Stock table
        StockDataSource = New ObjectDataSource
        StockDataSource.ID = "StockDataSource"
        With StockDataSource
            ' The method name is resolved by reflection on TypeName when the grid selects its
            ' data. Renaming the method on Stock therefore fails only at run time.
            .SelectMethod = "GetAvailableStock" 'sets the method name that retrieves only available stock items
            If m_Artist <> String.Empty Then 'artist is implicit
                ' ObjectDataSource matches parameters to method arguments by name, so Stock
                ' needs an overload with an argument named artist. With no artist set, the
                ' parameterless overload is called.
                .SelectParameters.Add("artist", m_Artist) 'sets the artist as a parameters
            End If
            ' Must be the namespace-qualified type name, or the reflection lookup fails.
            .TypeName = "MilaTia.MerchandiseVend.Stock" 'sets the source object that retrieves the data
        End With

        'Create a table
        Dim stockTable As New HtmlControls.HtmlTable()

        'Create a row for the stock table
        Dim stockRow As New HtmlControls.HtmlTableRow()

        'Create a cell for the stock table
        Dim stockCell As New HtmlControls.HtmlTableCell()
        stockTable.Rows.Add(stockRow)
        stockRow.Cells.Add(stockCell)

        'Create a gridview control
        Me.StockGrid = New GridView()
        stockCell.Controls.Add(Me.StockGrid)

        'Configures the GridView control to display the data contained by the underlying datasource
        With Me.StockGrid
            .ID = "StockGrid"
            .EnableViewState = True 'enables view state for this control
            ' Columns are added explicitly below, and the order of the Add calls is the
            ' on-screen column order. Because the Artist column is conditional, every later
            ' column index shifts by one depending on whether Artist is set.
            .AutoGenerateColumns = False 'disable automatic creation of columns from the datasource
            ' Must match the ID given to the data source above. That data source is added to
            ' this control's Controls at the end of this method, and this control is a naming
            ' container, so the lookup resolves inside it.
            .DataSourceID = "StockDataSource" 'set the datasource

            'Configure paging
            .AllowPaging = Me.AllowPaging
            .PageSize = Me.PageSize

            'Configure the displayed message when the data-bound control does not contain any rows
            .EmptyDataText = Me.NoStockText

            'Set the skin of this gridview
            .SkinID = Me.GridSkinID
        End With

        'Create and configure the Description column
        Dim descriptionColumn As New BoundField()
        With descriptionColumn
            .HeaderText = Me.m_DescriptionColumnText
            .DataField = "Description"
            .HeaderStyle.Width = CType(Me.m_DescriptionColumnWidth, Unit)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            .ItemStyle.Width = CType(Me.m_DescriptionColumnWidth, Unit)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        Me.StockGrid.Columns.Add(descriptionColumn)

        'Create and configure the Artist column only if all artists are stocked
        If m_Artist = String.Empty Then
            Dim artistColumn As New BoundField()
            With artistColumn
                .HeaderText = Me.m_ArtistColumnText
                .DataField = "Artist"
                .HeaderStyle.Width = CType(Me.m_ArtistColumnWidth, Unit)
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Left
                .ItemStyle.Width = CType(Me.m_ArtistColumnWidth, Unit)
                .ItemStyle.HorizontalAlign = HorizontalAlign.Left
            End With
            Me.StockGrid.Columns.Add(artistColumn)
        End If

        'Create and configure the View column
        Dim viewColumn As New TemplateField()
        With viewColumn
            'set the header
            .HeaderText = Me.m_ViewColumnText
            .HeaderStyle.Width = CType(Me.m_ViewColumnWidth, Unit)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = CType(Me.m_ViewColumnWidth, Unit)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center

            'set the content to an ImageButtonTemplate
            .ItemTemplate = New ImageButtonTemplate("ID", Me.m_ViewButtonImageUrl, "View")
        End With
        Me.StockGrid.Columns.Add(viewColumn)

        'Create and configure the price column
        Dim priceColumn As New BoundField()
        With priceColumn
            .HeaderText = Me.m_PriceColumnText
            .DataField = "Price"

            'the price of an item is displayed in the current individual culture currency format e.g. £10.00 or $10.00
            .HtmlEncode = False
            .DataFormatString = "{0:c}"

            'sets alignment for the price column and header
            .HeaderStyle.Width = CType(Me.m_PriceColumnWidth, Unit)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = CType(Me.m_PriceColumnWidth, Unit)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Left
        End With
        Me.StockGrid.Columns.Add(priceColumn)

        'Create and configure the Basket Tray column
        Dim cartColumn As New TemplateField()
        With cartColumn
            'set the header
            .HeaderText = Me.m_BasketColumnText
            .HeaderStyle.Width = CType(Me.m_BasketColumnWidth, Unit)
            .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            .ItemStyle.Width = CType(Me.m_BasketColumnWidth, Unit)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center

            'set the content to a BasketTemplate
            Dim basketTemplate As New BasketTemplate("ID")

            'register event handlers for clicking the plus and minus buttons
            AddHandler basketTemplate.PlusButtonClicked, AddressOf Me.PlusButtonClicked
            ' Each call creates a fresh template, so these registrations never pile up across
            ' rebuilds. Every handler parses the string it receives as an Integer stock ID.
            AddHandler basketTemplate.MinusButtonClicked, AddressOf Me.MinusButtonClicked

            'register the event handler to handle the binding of the text box to the data control value
            AddHandler basketTemplate.ItemDataBinding, AddressOf Me.BasketDataBinding
            .ItemTemplate = basketTemplate
        End With
        Me.StockGrid.Columns.Add(cartColumn)

        'Create and configure the button control
        Dim checkoutRow As New HtmlControls.HtmlTableRow()
        Dim checkoutCell As New HtmlControls.HtmlTableCell()
        checkoutRow.Cells.Add(checkoutCell)
        Me.CheckoutButton = New Button()
        Me.CheckoutButton.EnableViewState = True
        Me.CheckoutButton.Text = Me.m_ButtonText
        Me.CheckoutButton.SkinID = Me.m_ButtonSkinID
        ' With submit behaviour off, the button posts back through __doPostBack, which names
        ' the button in __EVENTTARGET. A disabled submit button is left out of the posted
        ' form, so under the default behaviour the Click event would never fire.
        Me.CheckoutButton.UseSubmitBehavior = False
        ' Disabling the button on the client blocks a second click while the postback is in
        ' flight. The page rendered in response shows the button enabled again.
        Me.CheckoutButton.OnClientClick = "this.disabled=true;"
        checkoutCell.Controls.Add(Me.CheckoutButton)

        stockTable.Rows.Add(checkoutRow)

        'Create the ImageViewer
        Me.ImageViewer = New Panel()
        With Me.ImageViewer
            'css style to ensure that the Image Viewer panel does not affect the layout of the stock table
            .Attributes.Add("style", "position: absolute;")

            .HorizontalAlign = HorizontalAlign.Center
            .BackColor = m_ImageViewerBackColor
            .BorderStyle = m_ImageViewerBorderStyle
            .BorderWidth = m_ImageViewerBorderWidth
            ' Hidden until a View command arrives. A control with Visible set to False is not
            ' rendered at all.
            .Visible = False
        End With

        'Create a new 100% wide table to hold the image and the close button of the ImageViewer
        Dim imageViewerTable As New HtmlControls.HtmlTable()
        imageViewerTable.Width = "100%"
        Me.ImageViewer.Controls.Add(imageViewerTable)

        'Create a new cell in this table
        Dim imageViewerCell As New HtmlControls.HtmlTableCell()
        imageViewerCell.Align = "center"

        Me.ImageViewerImage = New Image()
        With Me.ImageViewerImage
            'Set width and height to ensure that the BorderWidth of the Image Viewer table is calculated
            .Width = CType(Me.m_ImageViewerWidth, Unit)
            .Height = CType(Me.m_ImageViewerHeight, Unit)
        End With
        imageViewerCell.Controls.Add(Me.ImageViewerImage)

        'Create a row for the stock image
        Dim imageViewerRow As New HtmlControls.HtmlTableRow()

        'Add the row to the table
        imageViewerRow.Cells.Add(imageViewerCell)
        imageViewerTable.Rows.Add(imageViewerRow)

        'Create a new cell in this table
        imageViewerCell = New HtmlControls.HtmlTableCell()
        imageViewerCell.Align = "center"

        'Create a close button
        Me.ImageViewerCloseButton = New Button()
        With Me.ImageViewerCloseButton
            .Text = Me.m_ImageViewerCloseButtonText
            ' Closing the viewer runs no page validators, so invalid input elsewhere on the
            ' page cannot block it.
            .CausesValidation = False
            .SkinID = Me.m_ButtonSkinID
        End With

        'Add the close button to the table
        imageViewerCell.Controls.Add(Me.ImageViewerCloseButton)

        'Create a row for the close button
        imageViewerRow = New HtmlControls.HtmlTableRow()

        'Add the row to the table
        imageViewerRow.Cells.Add(imageViewerCell)
        imageViewerTable.Rows.Add(imageViewerRow)

        'Create a vertically aligned top cell in the stock table in which to display the ImageViewer
        stockCell = New HtmlControls.HtmlTableCell()
        stockCell.VAlign = "top"

        'Add the ImageViewer to this cell
        stockCell.Controls.Add(Me.ImageViewer)

        'Add this cell to the checkout row
        checkoutRow.Cells.Add(stockCell)

        'Add the ImageViewer panel, StockTable HtmlTable and the ObjectDatasource for the stock database to the 
        'controls collection
        Me.Controls.Add(Me.ImageViewer)
        ' Children render in the order they are added, so the viewer panel added just above
        ' comes out ahead of the stock table. A control has only one parent, so that Add also
        ' moved the panel out of the checkout-row cell. The data source renders no markup.
        Me.Controls.Add(Me.StockDataSource)
        Me.Controls.Add(stockTable)
    End Sub

#End Region

#Region "Private"

    Private Sub CheckoutButton_Click(ByVal source As Object, ByVal e As System.EventArgs) Handles CheckoutButton.Click
        ' Nothing happens when the cart is empty or CheckoutUrl is unset; the postback then
        ' simply redisplays the page.
        If Me.ShoppingCart.Count > 0 AndAlso (CheckoutUrl <> String.Empty) Then
            ' Cleared before the redirect because Redirect(url) ends the response by throwing
            ' a ThreadAbortException, so nothing after it runs.
            Me.Page.Session("OrderNumber") = Nothing 'resets the dummy order number
            Me.Page.Response.Redirect(CheckoutUrl)
        End If
    End Sub

    Private Sub PlusButtonClicked(ByVal data As String)     'adds an item to the selected items
        ' The new item's Quantity is compared below as the stock on hand for this ID. Stock is
        ' looked up on every click, so the cap reflects current stock. CType throws an
        ' InvalidCastException if data is not a whole number.
        Dim item As New ShoppingCartItem(Stock.GetStockItem(CType(data, Integer))) 'creates the item to be added to the shopping cart

        If Not Me.ShoppingCart.ContainsKey(CType(data, Integer)) Then 'item does not exist in the shopping cart
            'add item to the shopping cart
            item.Quantity = 1
            ' Keyed by item.ID, while every later lookup uses the parsed data value, so the
            ' two must be the same number.
            Me.ShoppingCart.Add(item.ID, item)
        Else 'item exists in the shopping cart and item is in stock
            ' For example, with 3 in stock and 3 already in the cart the test fails and the
            ' quantity stays at 3, so a fourth click is silently ignored.
            If Me.ShoppingCart.Item(CType(data, Integer)).Quantity < item.Quantity Then 'maximum quantity of item not yet selected
                'increment the quantity of the selected item
                Me.ShoppingCart.Item(CType(data, Integer)).Quantity += 1
            End If
        End If

        'rebind to the datasource
        Me.StockGrid.DataBind()
    End Sub

    ''' <summary>
    ''' A minus click for an item that is not in the cart changes nothing. Removing the entry
    ''' when it reaches zero keeps zero-quantity items out of the cart, so Count in
    ''' CheckoutButton_Click counts only items actually chosen.
    ''' </summary>
    Private Sub MinusButtonClicked(ByVal data As String)    'removes an item from the selected items
        If Me.ShoppingCart.ContainsKey(CType(data, Integer)) Then 'item exists in the shopping cart
            'remove from the quantity
            Me.ShoppingCart.Item(CType(data, Integer)).Quantity -= 1

            'if the item no longer exists remove from the basket tray
            If Me.ShoppingCart.Item(CType(data, Integer)).Quantity = 0 Then
                Me.ShoppingCart.Remove(CType(data, Integer))
            End If
        End If

        'rebind to the datasource
        Me.StockGrid.DataBind()
    End Sub

    ''' <summary>
    ''' Raised for each row as it binds. Rows with no cart entry show "0".
    ''' </summary>
    Private Sub BasketDataBinding(ByVal control As TextBox, ByVal data As String)
        If Me.ShoppingCart.ContainsKey(CType(data, Integer)) Then 'shopping cart contains item
            control.Text = CType(Me.ShoppingCart.Item(CType(data, Integer)).Quantity, String) 'bind the text box
        Else 'shopping cart does not contain item
            control.Text = "0" 'set default quantity
        End If
    End Sub

    Private Sub StockGrid_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles StockGrid.RowCommand
        ' RowCommand also fires for other commands, such as the grid's "Page" command when
        ' paging is on; those are ignored here.
        If e.CommandName = "View" Then
            'displays the image for the selected stock item
            Me.ImageViewerImage.ImageUrl = ImageViewerUrl & "?StockID=" & e.CommandArgument
            Me.ImageViewer.Visible = True
        End If
    End Sub

    Private Sub ImageViewerCloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImageViewerCloseButton.Click
        'closes the Image Viewer
        Me.ImageViewer.Visible = False
    End Sub

    ''' <summary>
    ''' The cart is kept in session state under "MerchandiseShoppingCart", so every StockControl
    ''' in the same session, on any page, shares one cart. Any other code that reads the cart
    ''' must use the same key. The cart is created on first access. If reading session state or
    ''' the cast throws, Nothing is returned instead of the exception.
    ''' </summary>
    Private ReadOnly Property ShoppingCart() As ShoppingCart
        Get
            Dim basket As ShoppingCart 'represents the shopping cart

            Try
                'if shopping cart is null create a new instance of ShoppingCart and add it the session state variables
                If Me.Page.Session("MerchandiseShoppingCart") Is Nothing Then
                    Me.Page.Session("MerchandiseShoppingCart") = New ShoppingCart()
                End If

                'get the shopping cart
                basket = CType(Me.Page.Session("MerchandiseShoppingCart"), ShoppingCart)
            Catch ex As Exception
                basket = Nothing
            End Try

            Return basket 'return the shopping cart
        End Get
    End Property

#End Region

#End Region

End Class
