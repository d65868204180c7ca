Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Drawing
Imports System.Security.Permissions

''' <summary>
''' A composite control that adds stock items from a form, and edits, deletes and views them in a
''' grid. All settings are kept in plain fields rather than view state. Values set from code
''' therefore last only for the current request, while values set in markup are applied again on
''' each request.
''' </summary>
<CLSCompliant(True), _
LicenseProviderAttribute(GetType(Utilities.LicenseProvider)), _
ToolboxData("<{0}:MaintainStockControl runat=""server""> </{0}:MaintainStockControl>"), _
AspNetHostingPermission(SecurityAction.InheritanceDemand, Level:=AspNetHostingPermissionLevel.Minimal), _
AspNetHostingPermission(SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal)> _
Public NotInheritable Class MaintainStockControl
  Inherits CompositeControl

#Region "Properties"

#Region "Behaviour"

  ''' <summary>
  ''' Determines whether or not the song rows are spread 
  ''' across a number of pages.
  ''' </summary>
  ''' <value>
  ''' True if the song rows are spread across a number 
  ''' of pages; otherwise, False.
  ''' </value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue(False), _
  Description("Determines whether or not the song rows are " & _
              "spread across a number of pages.")> _
  Public Property AllowPaging() As Boolean
    Get
      Return m_AllowPaging
    End Get
    Set(ByVal value As Boolean)
      ' Read only when CreateChildControls builds the grid. Setting it after the children exist
      ' has no effect on that request.
      m_AllowPaging = value
    End Set
  End Property

  ''' <summary>
  ''' The number of songs shown on a page when AllowPaging is set to 
  ''' True.
  ''' </summary>
  ''' <value>The number of songs shown on a page.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue(10), _
  Description("The number of songs shown on a page when " & _
              "AllowPaging is set to True.")> _
  Public Property PageSize() As Integer
    Get
      Return m_PageSize
    End Get
    Set(ByVal value As Integer)
      ' It is passed to GridView.PageSize, which throws ArgumentOutOfRangeException for values
      ' below 1.
      m_PageSize = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed when the song database is empty.
  ''' </summary>
  ''' <value>The text that is displayed when the song database is empty.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](True), _
  DefaultValue("No stock to display"), _
  Description("The text that is displayed when the song " & _
              "database is empty.")> _
  Public Property NoStockText() As String
    Get
      Return m_NoStockText
    End Get
    Set(ByVal value As String)
      ' Shown by the grid when GetStock returns no rows.
      m_NoStockText = value
    End Set
  End Property

#End Region

#Region "Appearance"

  ''' <summary>
  ''' The width in pixels of the Title column.
  ''' </summary>
  ''' <value>
  ''' The width in pixels of the Title column.
  ''' </value>
  <Bindable(False), _
  Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(205), _
         Description("The width in pixels of the Title column.")> _
         Public Property DescriptionColumnWidth() As Integer
    Get
      Return m_DescriptionColumnWidth
    End Get
    Set(ByVal value As Integer)
      m_DescriptionColumnWidth = value

      MyBase.Width = Me.Width
    End Set
  End Property


  ''' <summary>
  ''' The width in pixels of the Artist column.
  ''' </summary>
  ''' <value>
  ''' The width in pixels of the Artist column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(150), _
         Description("The width in pixels of the Artist column.")> _
         Public Property ArtistColumnWidth() As Integer
    Get
      Return m_ArtistColumnWidth
    End Get
    Set(ByVal value As Integer)
      m_ArtistColumnWidth = value

      MyBase.Width = Me.Width
    End Set
  End Property

  ''' <summary>
  ''' The width in pixels of the Price column.
  ''' </summary>
  ''' <value>
  ''' The width in pixels of the Price column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(40), _
         Description("The width in pixels of the Price column.")> _
         Public Property PriceColumnWidth() As Integer
    Get
      Return m_PriceColumnWidth
    End Get
    Set(ByVal value As Integer)
      m_PriceColumnWidth = value

      MyBase.Width = Me.Width
    End Set
  End Property

  ''' <summary>
  ''' The width in pixels of the Delivery Cost column.
  ''' </summary>
  ''' <value>
  ''' The width in pixels of the Delivery Cost column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(130), _
         Description("The width in pixels of the Delivery Cost column.")> _
         Public Property DeliveryCostColumnWidth() As Integer
    Get
      Return m_DeliveryCostColumnWidth
    End Get
    Set(ByVal value As Integer)
      m_DeliveryCostColumnWidth = value

      MyBase.Width = Me.Width
    End Set
  End Property

  ''' <summary>
  ''' The width in pixels of the Quantity column.
  ''' </summary>
  ''' <value>
  ''' The width in pixels of the Quantity column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(80), _
         Description("The width in pixels of the Quantity column.")> _
         Public Property QuantityColumnWidth() As Integer
    Get
      Return m_QuantityColumnWidth
    End Get
    Set(ByVal value As Integer)
      m_QuantityColumnWidth = value

      MyBase.Width = Me.Width
    End Set
  End Property

  ''' <summary>
  ''' The width in pixels of the View column.
  ''' </summary>
  ''' <value>
  ''' The width in pixels of the View column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(40), _
         Description("The width in pixels of the View column.")> _
         Public Property ViewColumnWidth() As Integer
    Get
      Return m_ViewColumnWidth
    End Get
    Set(ByVal value As Integer)
      m_ViewColumnWidth = value

      MyBase.Width = Me.Width
    End Set
  End Property


  ''' <summary>
  ''' The width in pixels of the control.
  ''' </summary>
  ''' <value>The width in pixels of the control.</value>
  ''' <remarks>
  ''' This value is fixed by the sum of the widths of the 
  ''' other control columns due to limitations in Firefox's 
  ''' collapsed table borders.
  ''' </remarks>
  Public Shadows ReadOnly Property Width() As Integer
    Get
      ' Unit.Value is a Double and is rounded to an Integer here. If the width was set in a unit
      ' other than pixels, this returns that number unchanged, for example 50 for 50%.
      Return MyBase.Width.Value()
    End Get
  End Property

  ''' <summary>
  ''' The height in pixels of the control.
  ''' </summary>
  ''' <value>The height in pixels of the control.</value>
  ''' <remarks>
  ''' This value is fixed by the sum of the widths of the 
  ''' other control columns due to limitations in Firefox's 
  ''' collapsed table borders.
  ''' </remarks>
  Public Shadows ReadOnly Property Height() As Integer
    Get
      Return MyBase.Height.Value()
    End Get
  End Property

  ''' <summary>
  ''' The SkinId of the gridview control skin that provides the skin of 
  ''' the control gridviews.
  ''' </summary>
  ''' <value>The SkinId of the gridview control skin that provides 
  ''' the skin of the control gridviews.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue(""), _
  Description("The SkinId of the gridview control skin that " & _
              "provides the skin of the control gridviews.")> _
  Public Property GridSkinID() As String
    Get
      Return m_GridSkinID
    End Get
    Set(ByVal value As String)
      m_GridSkinID = value
    End Set
  End Property

  ''' <summary>
  ''' The SkinId of the button control skin that provides the skin of the 
  ''' control buttons.
  ''' </summary>
  ''' <value>The SkinId of the button control skin that provides 
  ''' the skin of the control buttons.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue(""), _
  Description("The SkinId of the button control skin that " & _
              "provides the skin of the control buttons.")> _
  Public Property ButtonSkinID() As String
    Get
      Return m_ButtonSkinID
    End Get
    Set(ByVal value As String)
      m_ButtonSkinID = value
    End Set
  End Property

  ''' <summary>
  ''' The SkinId of the textbox control skin that provides the skin of 
  ''' the control textboxes.
  ''' </summary>
  ''' <value>The SkinId of the textbox control skin that provides the 
  ''' skin of the control textboxes.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue(""), _
  Description("The SkinId of the textbox control skin that " & _
              "provides the skin of the control textboxes.")> _
  Public Property TextBoxSkinID() As String
    Get
      Return m_TextBoxSkinID
    End Get
    Set(ByVal value As String)
      m_TextBoxSkinID = value
    End Set
  End Property

  ''' <summary>
  ''' The location of the image used for the View column buttons.
  ''' </summary>
  ''' <value>
  ''' The location of the image used for the View column buttons.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(""), _
         Description("The location of the image used for the View " & _
                     "column buttons.")> _
         Public Property ViewButtonImageUrl() As String
    Get
      Return m_ViewButtonImageUrl
    End Get
    Set(ByVal value As String)
      m_ViewButtonImageUrl = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed in the header of the Description column.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed in the header of the Description column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("Description"), _
         Description("The text that is displayed in the header of the " & _
         "Description column.")> _
         Public Property DescriptionColumnText() As String
    Get
      Return m_DescriptionColumnText
    End Get
    Set(ByVal value As String)
      m_DescriptionColumnText = value
    End Set
  End Property


  ''' <summary>
  ''' The text that is displayed in the header of the Artist column.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed in the header of the Artist column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("Artist"), _
         Description("The text that is displayed in the header of the " & _
         "Artist column.")> _
         Public Property ArtistColumnText() As String
    Get
      Return m_ArtistColumnText
    End Get
    Set(ByVal value As String)
      m_ArtistColumnText = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed in the header of the Price column.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed in the header of the Price column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("Price"), _
         Description("The text that is displayed in the header of the " & _
                     "Price column.")> _
         Public Property PriceColumnText() As String
    Get
      Return m_PriceColumnText
    End Get
    Set(ByVal value As String)
      m_PriceColumnText = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed in the header of the Delivery Cost column.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed in the header of the Delivery Cost column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("Delivery Cost"), _
         Description("The text that is displayed in the header of the " & _
         "Delivery Cost column.")> _
         Public Property DeliveryCostColumnText() As String
    Get
      Return m_DeliveryCostColumnText
    End Get
    Set(ByVal value As String)
      m_DeliveryCostColumnText = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed in the header of the Quantity column.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed in the header of the Quantity column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("Quantity"), _
         Description("The text that is displayed in the header of the " & _
         "Quantity column.")> _
         Public Property QuantityColumnText() As String
    Get
      Return m_QuantityColumnText
    End Get
    Set(ByVal value As String)
      m_QuantityColumnText = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed in the header of the View column.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed in the header of the View column.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("View"), _
         Description("The text that is displayed in the header of the " & _
         "View column.")> _
         Public Property ViewColumnText() As String
    Get
      Return m_ViewColumnText
    End Get
    Set(ByVal value As String)
      m_ViewColumnText = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed beside the Image File text box.
  ''' </summary>
  ''' <value>The text that is displayed beside the Image File text box.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue("Image File"), _
  Description("The text that is displayed beside the Image " & _
              "File text box.")> _
  Public Property ImageFileText() As String
    Get
      Return m_ImageFileText
    End Get
    Set(ByVal value As String)
      m_ImageFileText = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed on the Add button.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed on the Add button.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("Add"), _
         Description("The text that is displayed on the Add button.")> _
         Public Property ButtonText() As String
    Get
      Return m_ButtonText
    End Get
    Set(ByVal value As String)
      m_ButtonText = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if no Description 
  ''' is entered.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if no 
  ''' Description is entered.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue("You must enter Description."), _
  Description("The text that is displayed by a validation " & _
              "summary if no Description is entered.")> _
  Public Property DescriptionErrorMessage() As String
    Get
      Return m_DescriptionErrorMessage
    End Get
    Set(ByVal value As String)
      m_DescriptionErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if no Artist is 
  ''' entered.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if no 
  ''' Artist is entered.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue("You must enter Artist."), _
  Description("The text that is displayed by a validation " & _
              "summary if no Artist is entered.")> _
  Public Property ArtistErrorMessage() As String
    Get
      Return m_ArtistErrorMessage
    End Get
    Set(ByVal value As String)
      m_ArtistErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if no Price is 
  ''' entered.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if no 
  ''' Price is entered.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue("You must enter Price."), _
  Description("The text that is displayed by a validation " & _
              "summary if no Price is entered.")> _
  Public Property PriceErrorMessage() As String
    Get
      Return m_PriceErrorMessage
    End Get
    Set(ByVal value As String)
      m_PriceErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if the value of 
  ''' Price entered is invalid.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if the 
  ''' value of Price entered is invalid.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue("Entered Price is invalid."), _
  Description("The text that is displayed by a validation " & _
              "summary if the value of Price entered is invalid.")> _
  Public Property InvalidPriceErrorMessage() As String
    Get
      Return m_InvalidPriceErrorMessage
    End Get
    Set(ByVal value As String)
      m_InvalidPriceErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if no Delivery Cost 
  ''' is entered.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if no 
  ''' Delivery Cost is entered.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue("You must enter Delivery Cost."), _
  Description("The text that is displayed by a validation " & _
              "summary if no Delivery Cost is entered.")> _
  Public Property DeliveryCostErrorMessage() As String
    Get
      Return m_DeliveryCostErrorMessage
    End Get
    Set(ByVal value As String)
      m_DeliveryCostErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if the value of 
  ''' Delivery Cost entered is invalid.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if the 
  ''' value of Delivery Cost entered is invalid.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue("Entered Delivery Cost is invalid."), _
  Description("The text that is displayed by a validation " & _
              "summary if the value of Delivery Cost entered " & _
              "is invalid.")> _
  Public Property InvalidDeliveryCostErrorMessage() As String
    Get
      Return m_InvalidDeliveryCostErrorMessage
    End Get
    Set(ByVal value As String)
      m_InvalidDeliveryCostErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if no Quantity is 
  ''' entered.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if no 
  ''' Quantity is entered.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue("You must enter Quantity."), _
  Description("The text that is displayed by a validation " & _
              "summary if no Quantity is entered.")> _
  Public Property QuantityErrorMessage() As String
    Get
      Return m_QuantityErrorMessage
    End Get
    Set(ByVal value As String)
      m_QuantityErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if the value of 
  ''' Quantity entered is invalid.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if the 
  ''' value of Quantity entered is invalid.</value>
  <Bindable(False), _
  Category("Appearance"), _
  [Localizable](False), _
  DefaultValue("Entered Quantity is invalid."), _
  Description("The text that is displayed by a validation " & _
              "summary if the value of Quantity entered is " & _
              "invalid.")> _
  Public Property InvalidQuantityErrorMessage() As String
    Get
      Return m_InvalidQuantityErrorMessage
    End Get
    Set(ByVal value As String)
      m_InvalidQuantityErrorMessage = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed by a validation summary if no Image File 
  ''' is selected.
  ''' </summary>
  ''' <value>The text that is displayed by a validation summary if no 
  ''' Image File is selected.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue("You must select a file."), _
  Description("The text that is displayed by a validation " & _
              "summary if no Image File is selected.")> _
  Public Property ImageFileErrorMessage() As String
    Get
      Return m_ImageFileErrorMessage
    End Get
    Set(ByVal value As String)
      m_ImageFileErrorMessage = value
    End Set
  End Property

#End Region

#Region "Action"

  ''' <summary>
  ''' The folder where the audio files are uploaded to before being 
  ''' stored into the database.
  ''' </summary>
  ''' <value>
  ''' The folder where the audio files are uploaded to before being 
  ''' stored into the database.
  ''' </value>
  <Bindable(False), _
         Category("Action"), _
         [Localizable](False), _
         DefaultValue(""), _
         Description("The folder where the audio files are uploaded to " & _
         "before being stored into the database.")> _
         Public Property UploadFolderUrl() As String
    Get
      Return m_UploadFolderUrl
    End Get
    Set(ByVal value As String)
      m_UploadFolderUrl = value
    End Set
  End Property

  ''' <summary>
  ''' The URL of the page which contains an instance of DisplayImageControl.
  ''' </summary>
  ''' <value>The URL of the page which contains an instance of 
  ''' DisplayImageControl.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue(""), _
  Description("The URL of the page which contains an instance of " & _
              "DisplayImageControl.")> _
  Public Property ImageViewerUrl() As String
    Get
      Return m_ImageViewerUrl
    End Get
    Set(ByVal value As String)
      m_ImageViewerUrl = value
    End Set
  End Property

  ''' <summary>
  ''' The width in pixels of the image that is displayed of a stock item.
  ''' </summary>
  ''' <value>The width in pixels of the image that is displayed of a 
  ''' stock item.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue(300), _
  Description("The width in pixels of the image that is " & _
              "displayed of a stock item.")> _
  Public Property ImageViewerWidth() As Integer
    Get
      Return m_ImageViewerWidth
    End Get
    Set(ByVal value As Integer)
      m_ImageViewerWidth = value
    End Set
  End Property

  ''' <summary>
  ''' The height in pixels of the image that is displayed of a stock item.
  ''' </summary>
  ''' <value>The height in pixels of the image that is displayed of a 
  ''' stock item.</value>
  <Bindable(False), _
  Category("Action"), _
  [Localizable](False), _
  DefaultValue(200), _
  Description("The height in pixels of the image that is " & _
              "displayed of a stock item.")> _
  Public Property ImageViewerHeight() As Integer
    Get
      Return m_ImageViewerHeight
    End Get
    Set(ByVal value As Integer)
      m_ImageViewerHeight = value
    End Set
  End Property

  ''' <summary>
  ''' The style applied to the Image Viewer border.
  ''' </summary>
  ''' <value>
  ''' The style applied to the Image Viewer border.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(GetType(BorderStyle), "Solid"), _
         Description("The style applied to the Image Viewer border.")> _
         Public Property ImageViewerBorderStyle() As BorderStyle
    Get
      Return m_ImageViewerBorderStyle
    End Get
    Set(ByVal value As BorderStyle)
      m_ImageViewerBorderStyle = value
    End Set
  End Property

  ''' <summary>
  ''' The width of the Image Viewer border.
  ''' </summary>
  ''' <value>
  ''' The width of the Image Viewer border.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(GetType(Unit), "2"), _
         Description("The width of the Image Viewer border.")> _
         Public Property ImageViewerBorderWidth() As Unit
    Get
      Return m_ImageViewerBorderWidth
    End Get
    Set(ByVal value As Unit)
      m_ImageViewerBorderWidth = value
    End Set
  End Property

  ''' <summary>
  ''' The background color of the Image Viewer.
  ''' </summary>
  ''' <value>
  ''' The background color of the Image Viewer.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue(GetType(Color), "White"), _
         Description("The background color of the Image Viewer.")> _
         Public Property ImageViewerBackColor() As Color
    Get
      Return m_ImageViewerBackColor
    End Get
    Set(ByVal value As Color)
      m_ImageViewerBackColor = value
    End Set
  End Property

  ''' <summary>
  ''' The text that is displayed on the Image Viewer close button.
  ''' </summary>
  ''' <value>
  ''' The text that is displayed on the Image Viewer close button.
  ''' </value>
  <Bindable(False), _
         Category("Appearance"), _
         [Localizable](False), _
         DefaultValue("Close"), _
         Description("The text that is displayed on the Image " & _
         "Viewer close button.")> _
         Public Property ImageViewerCloseButtonText() As String
    Get
      Return m_ImageViewerCloseButtonText
    End Get
    Set(ByVal value As String)
      m_ImageViewerCloseButtonText = value
    End Set
  End Property

#End Region

#End Region

#Region "Controls"

  Private WithEvents AddButton As Button
  Private m_ButtonSkinID As String

  Private WithEvents StockGrid As GridView
  Private m_AllowPaging As Boolean
  ''' <summary>
  ''' The initial values here must equal the DefaultValue attributes on the matching properties,
  ''' or the designer writes out or drops values wrongly.
  ''' </summary>
  Private m_PageSize As Integer = 10
  Private m_NoStockText As String = "No stock to display"
  Private m_GridSkinID As String

  Private StockDataSource As ObjectDataSource

  Private DescriptionField As TextBox
  Private ArtistField As TextBox
  Private PriceField As TextBox
  Private DeliveryCostField As TextBox
  Private QuantityField As TextBox
  Private m_TextBoxSkinID As String

  Private ImageFileField As FileUpload

  Private DescriptionRequired As RequiredFieldValidator
  Private ArtistRequired As RequiredFieldValidator
  Private PriceRequired As RequiredFieldValidator
  Private PriceInvalid As RangeValidator
  Private DeliveryCostRequired As RequiredFieldValidator
  Private DeliveryCostInvalid As RangeValidator
  Private QuantityRequired As RequiredFieldValidator
  Private QuantityInvalid As RangeValidator
  Private ImageFileRequired As RequiredFieldValidator

  Private m_DescriptionColumnWidth As Integer = 205
  Private m_ArtistColumnWidth As Integer = 150
  Private m_PriceColumnWidth As Integer = 40
  Private m_DeliveryCostColumnWidth As Integer = 130
  Private m_QuantityColumnWidth As Integer = 80

  Private m_ViewColumnWidth As Integer = 40

  Private m_UploadFolderUrl As String
  Private m_ImageViewerUrl As String
  Private m_ImageViewerWidth As Integer = 300
  Private m_ImageViewerHeight As Integer = 200
  Private m_ViewButtonImageUrl As String

  Private m_DescriptionColumnText As String = "Description"
  Private m_ArtistColumnText As String = "Artist"
  Private m_PriceColumnText As String = "Price"
  Private m_DeliveryCostColumnText As String = "Delivery Cost"
  Private m_QuantityColumnText As String = "Quantity"
  Private m_ViewColumnText As String = "View"
  Private m_ButtonText As String = "Add"

  Private m_DescriptionErrorMessage As String = "You must enter Description."
  Private m_ArtistErrorMessage As String = "You must enter Artist."
  Private m_PriceErrorMessage As String = "You must enter Price."
  Private m_InvalidPriceErrorMessage As String = "Entered Price is invalid."
  Private m_DeliveryCostErrorMessage As String = "You must enter Delivery Cost."
  Private m_InvalidDeliveryCostErrorMessage As String = "Entered Delivery Cost is invalid."
  Private m_QuantityErrorMessage As String = "You must enter Quantity."
  Private m_InvalidQuantityErrorMessage As String = "Entered Quantity is invalid."

  Private m_ImageFileText As String = "Image File"
  Private m_ImageFileErrorMessage As String = "You must select a file."

  Private ImageViewer As Panel
  Private ImageViewerImage As System.Web.UI.WebControls.Image
  Private WithEvents ImageViewerCloseButton As Button

  Private m_ImageViewerBorderStyle As BorderStyle = BorderStyle.Solid
  ''' <summary>
  ''' A Unit with no unit suffix is in pixels, so this is 2 pixels.
  ''' </summary>
  Private m_ImageViewerBorderWidth As Unit = Unit.Parse("2")
  Private m_ImageViewerBackColor As Color = Color.White
  Private m_ImageViewerCloseButtonText As String = "Close"

  Private m_ScriptManager As ScriptManager

  Private WithEvents DeleteOrderError As CustomValidator

#End Region

#Region "Methods"

  Public Sub New()
    ' Throws LicenseException on every construction that the license provider refuses.
    LicenseManager.Validate(GetType(MaintainStockControl), Me)
  End Sub

  ''Creates the control layout
  Protected Overrides Sub CreateChildControls()
    ' Clearing first keeps a repeated call from adding a second set of children.
    Me.Controls.Clear()

    ' This may return Nothing; every later use of m_ScriptManager is guarded.
    m_ScriptManager = Utilities.WebTools.GetScriptManager(Me.Page.Controls)

    Dim layout As HtmlTable = New HtmlTable
    With layout
      .CellPadding = 0
      .CellSpacing = 10
    End With

    Dim layoutRow As HtmlTableRow
    Dim layoutCell As HtmlTableCell

    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutRow.Cells.Add(layoutCell)

    'Create Add button which adds the uploaded file to the database
    Me.AddButton = New Button
    With Me.AddButton
      .ID = "AddButton"
      .Text = Me.ButtonText
      .CausesValidation = True
      .SkinID = ButtonSkinID
    End With

    layoutCell.Controls.Add(Me.AddButton)

    layout.Rows.Add(layoutRow)

    ' A FileUpload's contents are not sent in an asynchronous partial postback. Registering the
    ' Add button forces a full postback so the posted image reaches AddButton_Click. On a page
    ' without a ScriptManager this is skipped, and every postback is already a full one.
    If (Not (Me.m_ScriptManager Is Nothing)) Then
      Me.m_ScriptManager.RegisterPostBackControl(Me.AddButton)
    End If

    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutCell.InnerHtml = Me.DescriptionColumnText & ":"
    layoutRow.Cells.Add(layoutCell)

    layoutCell = New HtmlTableCell

    'Create field for user to enter the Description
    Me.DescriptionField = New TextBox
    With Me.DescriptionField
      .ID = "DescriptionField"
      .SkinID = Me.TextBoxSkinID
      ' The string converts to the Integer 250. It must match the 250 given to the Description
      ' edit template so that adding and editing allow the same length.
      .MaxLength = "250"
    End With

    layoutCell.Controls.Add(Me.DescriptionField)

    'Create validators which validate the entered Description
    Me.DescriptionRequired = New RequiredFieldValidator
    With Me.DescriptionRequired
      .ID = "DescriptionRequired"
      .ControlToValidate = "DescriptionField"
      .ErrorMessage = Me.DescriptionErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.DescriptionRequired)
    layoutRow.Cells.Add(layoutCell)
    layout.Rows.Add(layoutRow)

    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutCell.InnerHtml = Me.ArtistColumnText & ":"
    layoutRow.Cells.Add(layoutCell)

    layoutCell = New HtmlTableCell

    'Create field for user to enter the Artist
    Me.ArtistField = New TextBox
    With Me.ArtistField
      .ID = "ArtistField"
      .SkinID = Me.TextBoxSkinID
      ' This must match the 50 given to the Artist edit template.
      .MaxLength = 50
    End With

    layoutCell.Controls.Add(Me.ArtistField)

    'Create validators which validate the entered Artist
    Me.ArtistRequired = New RequiredFieldValidator
    With Me.ArtistRequired
      .ID = "ArtistRequired"
      .ControlToValidate = "ArtistField"
      .ErrorMessage = Me.ArtistErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.ArtistRequired)
    layoutRow.Cells.Add(layoutCell)
    layout.Rows.Add(layoutRow)

    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutCell.InnerHtml = Me.PriceColumnText & ":"
    layoutRow.Cells.Add(layoutCell)

    layoutCell = New HtmlTableCell

    'Create field for user to enter the Price
    Me.PriceField = New TextBox
    With Me.PriceField
      .ID = "PriceField"
      .SkinID = Me.TextBoxSkinID
      .MaxLength = 10
    End With

    layoutCell.Controls.Add(Me.PriceField)

    'Create validators which validate the entered Price
    Me.PriceRequired = New RequiredFieldValidator
    With Me.PriceRequired
      .ID = "PriceRequired"
      .ControlToValidate = "PriceField"
      .ErrorMessage = Me.PriceErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.PriceRequired)

    Me.PriceInvalid = New RangeValidator
    With Me.PriceInvalid
      .ID = "PriceInvalid"
      .ControlToValidate = "PriceField"
      .Type = ValidationDataType.Currency
      ' A RangeValidator passes an empty field, so PriceRequired is what rejects a blank price.
      ' Currency accepts 0 up to 999999 in the current culture's number format.
      .MinimumValue = 0
      .MaximumValue = 999999
      .ErrorMessage = Me.InvalidPriceErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.PriceInvalid)
    layoutRow.Cells.Add(layoutCell)
    layout.Rows.Add(layoutRow)

    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutCell.InnerHtml = Me.DeliveryCostColumnText & ":"
    layoutRow.Cells.Add(layoutCell)

    layoutCell = New HtmlTableCell

    'Create field for user to enter the Delivery Cost
    Me.DeliveryCostField = New TextBox
    With Me.DeliveryCostField
      .ID = "DeliveryCostField"
      .SkinID = Me.TextBoxSkinID
      .MaxLength = 10
    End With

    layoutCell.Controls.Add(Me.DeliveryCostField)

    'Create validators which validate the entered Delivery Cost
    Me.DeliveryCostRequired = New RequiredFieldValidator
    With Me.DeliveryCostRequired
      .ID = "DeliveryCostRequired"
      .ControlToValidate = "DeliveryCostField"
      .ErrorMessage = Me.DeliveryCostErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.DeliveryCostRequired)

    Me.DeliveryCostInvalid = New RangeValidator
    With Me.DeliveryCostInvalid
      .ID = "DeliveryCostInvalid"
      .ControlToValidate = "DeliveryCostField"
      .Type = ValidationDataType.Currency
      .MinimumValue = 0
      .MaximumValue = 999999
      .ErrorMessage = Me.InvalidDeliveryCostErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.DeliveryCostInvalid)
    layoutRow.Cells.Add(layoutCell)
    layout.Rows.Add(layoutRow)

    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutCell.InnerHtml = Me.QuantityColumnText & ":"
    layoutRow.Cells.Add(layoutCell)

    layoutCell = New HtmlTableCell

    'Create field for user to enter the Quantity
    Me.QuantityField = New TextBox
    With Me.QuantityField
      .ID = "QuantityField"
      .SkinID = Me.TextBoxSkinID
      .MaxLength = 10
    End With

    layoutCell.Controls.Add(Me.QuantityField)

    'Create validators which validate the entered Quantity
    Me.QuantityRequired = New RequiredFieldValidator
    With Me.QuantityRequired
      .ID = "QuantityRequired"
      .ControlToValidate = "QuantityField"
      .ErrorMessage = Me.QuantityErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.QuantityRequired)
    ' The cell is already in the row, so adding QuantityInvalid to it afterwards still places
    ' the validator beside the field.
    layoutRow.Cells.Add(layoutCell)

    Me.QuantityInvalid = New RangeValidator
    With Me.QuantityInvalid
      .ID = "QuantityInvalid"
      .ControlToValidate = "QuantityField"
      ' The Integer type rejects decimal quantities such as 2.5, which Currency would accept.
      .Type = ValidationDataType.Integer
      .MinimumValue = 0
      .MaximumValue = 999999
      .ErrorMessage = Me.InvalidQuantityErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.QuantityInvalid)
    layout.Rows.Add(layoutRow)

    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutCell.InnerHtml = Me.ImageFileText & ":"
    layoutRow.Cells.Add(layoutCell)

    layoutCell = New HtmlTableCell

    'Create upload field for the image file
    Me.ImageFileField = New FileUpload
    Me.ImageFileField.ID = "ImageFileField"

    layoutCell.Controls.Add(Me.ImageFileField)

    'Create validators which validate the image file upload
    Me.ImageFileRequired = New RequiredFieldValidator
    With Me.ImageFileRequired
      .ID = "ImageFileRequired"
      ' On a FileUpload, this checks that a file name has been chosen. It cannot check the
      ' file's contents.
      .ControlToValidate = "ImageFileField"
      .ErrorMessage = Me.ImageFileErrorMessage
      .Text = "*"
      .SetFocusOnError = True
    End With

    layoutCell.Controls.Add(Me.ImageFileRequired)
    layoutRow.Cells.Add(layoutCell)
    layout.Rows.Add(layoutRow)

    'Create data source for the control which is used to display
    'the list of songs and handle the editing and deleting
    Me.StockDataSource = New ObjectDataSource
    With Me.StockDataSource
      .ID = "StockDataSource"
      ' The type is found by name at run time. Renaming or moving the Stock class breaks the
      ' grid only when the page runs, not at compile time.
      .TypeName = "MilaTia.MerchandiseVend.Stock"
      .SelectMethod = "GetStock"
      .DeleteMethod = "DeleteStockItem"
      .UpdateMethod = "UpdateStockItem"

      ' ObjectDataSource picks UpdateStockItem by parameter names. These names, together with
      ' the "ID" key, must match that method's parameters. The empty strings are defaults that
      ' the grid replaces with the values from the edited row.
      .UpdateParameters.Add("description", String.Empty)
      .UpdateParameters.Add("artist", String.Empty)
      .UpdateParameters.Add("price", String.Empty)
      .UpdateParameters.Add("deliveryCost", String.Empty)
      .UpdateParameters.Add("quantity", String.Empty)
    End With

    'Create gridview which contains database list of songs for editing
    'and deleting
    layoutRow = New HtmlTableRow
    layoutCell = New HtmlTableCell
    layoutCell.ColSpan = 2
    layoutCell.VAlign = "top"

    layout.Rows.Add(layoutRow)
    layoutRow.Cells.Add(layoutCell)

    Me.StockGrid = New GridView
    layoutCell.Controls.Add(Me.StockGrid)

    With Me.StockGrid
      .ID = "StockGrid"
      .EnableViewState = True 'Needed for updating parameters to stored procedure
      .AutoGenerateColumns = False
      .AllowPaging = Me.AllowPaging
      .PageSize = Me.PageSize
      .EmptyDataText = Me.NoStockText
      ' This must equal the ID given to StockDataSource. The data source is added to the same
      ' naming container at the end of CreateChildControls so that the grid can find it.
      .DataSourceID = "StockDataSource"
      ' "ID" supplies e.Keys in RowDeleting and the key for the delete and update calls.
      .DataKeyNames = New String() {"ID"}
      .SkinID = Me.GridSkinID

    End With

    'Column for Edit and Delete buttons
    Dim EditDeleteButtonsColumn As TemplateField = New TemplateField
    With EditDeleteButtonsColumn
      ' The Edit/Delete column is first, so in edit mode its Update and Cancel buttons replace
      ' Edit and Delete in the same cell.
      .ItemTemplate = New EditButtonTemplate("Edit", "Delete")
      .EditItemTemplate = New UpdateButtonTemplate("Update", "Cancel")
    End With

    Me.StockGrid.Columns.Add(EditDeleteButtonsColumn)

    'Column for song ID
    Dim IDColumn As TemplateField = New TemplateField
    With IDColumn
      .HeaderText = "ID"
      .ItemTemplate = New LabelTemplate("ID")
      .EditItemTemplate = New LabelTemplate("ID")
    End With

    Me.StockGrid.Columns.Add(IDColumn)

    'Column for Description
    Dim DescriptionColumn As TemplateField = New TemplateField
    With DescriptionColumn
      .HeaderText = Me.DescriptionColumnText
      .HeaderStyle.Width = Me.DescriptionColumnWidth
      .HeaderStyle.HorizontalAlign = HorizontalAlign.Left

      .ItemStyle.Width = Me.DescriptionColumnWidth
      .ItemStyle.HorizontalAlign = HorizontalAlign.Left
      .ItemTemplate = New LabelTemplate("Description")

      .EditItemTemplate = New RequiredFieldTemplate("Description", _
                                     Me.DescriptionErrorMessage, _
                                     Me.DescriptionColumnWidth, _
                                     250, _
                                     Me.TextBoxSkinID)
    End With

    Me.StockGrid.Columns.Add(DescriptionColumn)

    'Column for Artist
    Dim ArtistColumn As TemplateField = New TemplateField
    With ArtistColumn
      .HeaderText = Me.ArtistColumnText
      .HeaderStyle.Width = Me.ArtistColumnWidth
      .HeaderStyle.HorizontalAlign = HorizontalAlign.Left

      .ItemStyle.Width = Me.ArtistColumnWidth
      .ItemStyle.HorizontalAlign = HorizontalAlign.Left
      .ItemTemplate = New LabelTemplate("Artist")

      .EditItemTemplate = New RequiredFieldTemplate("Artist", _
                                     Me.ArtistErrorMessage, _
                                     Me.ArtistColumnWidth, _
                                     50, _
                                     Me.TextBoxSkinID)
    End With

    Me.StockGrid.Columns.Add(ArtistColumn)

    'Column for Price
    Dim PriceColumn As TemplateField = New TemplateField
    With PriceColumn
      .HeaderText = Me.PriceColumnText
      .HeaderStyle.Width = Me.PriceColumnWidth
      .HeaderStyle.HorizontalAlign = HorizontalAlign.Center

      .ItemStyle.HorizontalAlign = HorizontalAlign.Right
      .ItemStyle.Width = Me.PriceColumnWidth
      ' "{0:C}" formats with the current culture's currency symbol and decimals.
      .ItemTemplate = New LabelTemplate("Price", "{0:C}")
      .EditItemTemplate = New RequiredNumericFieldTemplate("Price",
                                            Me.PriceErrorMessage,
                                            Me.PriceColumnWidth, _
                                            Me.InvalidPriceErrorMessage, _
                                            0, _
                                            999999, _
                                            ValidationDataType.Currency, _
                                            Me.TextBoxSkinID)
    End With

    Me.StockGrid.Columns.Add(PriceColumn)

    'Column for Delivery Cost
    Dim DeliveryCostColumn As TemplateField = New TemplateField
    With DeliveryCostColumn
      .HeaderText = Me.DeliveryCostColumnText
      .HeaderStyle.Width = Me.DeliveryCostColumnWidth
      .HeaderStyle.HorizontalAlign = HorizontalAlign.Center

      .ItemStyle.HorizontalAlign = HorizontalAlign.Right
      .ItemStyle.Width = Me.DeliveryCostColumnWidth
      .ItemTemplate = New LabelTemplate("DeliveryCost", "{0:C}")
      .EditItemTemplate = New RequiredNumericFieldTemplate("DeliveryCost",
                                        Me.DeliveryCostErrorMessage,
                                        Me.DeliveryCostColumnWidth, _
                                        Me.InvalidDeliveryCostErrorMessage, _
                                        0, _
                                        999999, _
                                        ValidationDataType.Currency, _
                                        Me.TextBoxSkinID)
    End With

    Me.StockGrid.Columns.Add(DeliveryCostColumn)

    'Column for Quantity
    Dim QuantityColumn As TemplateField = New TemplateField
    With QuantityColumn
      .HeaderText = Me.QuantityColumnText
      .HeaderStyle.Width = Me.QuantityColumnWidth
      .HeaderStyle.HorizontalAlign = HorizontalAlign.Center

      .ItemStyle.HorizontalAlign = HorizontalAlign.Right
      .ItemStyle.Width = Me.QuantityColumnWidth
      .ItemTemplate = New LabelTemplate("Quantity")
      .EditItemTemplate = New RequiredNumericFieldTemplate("Quantity",
                                             Me.QuantityErrorMessage,
                                             Me.QuantityColumnWidth, _
                                             Me.InvalidQuantityErrorMessage, _
                                             0, _
                                             999999, _
                                             ValidationDataType.Integer, _
                                             Me.TextBoxSkinID)
    End With

    Me.StockGrid.Columns.Add(QuantityColumn)

    'Column for View button which brings up the image of the song
    'from its card cover
    Dim ViewButtonColumn As TemplateField = New TemplateField
    With ViewButtonColumn
      .HeaderText = Me.ViewColumnText
      .HeaderStyle.Width = Me.ViewColumnWidth
      .HeaderStyle.HorizontalAlign = HorizontalAlign.Center

      .ItemStyle.HorizontalAlign = HorizontalAlign.Center
      .ItemStyle.Width = Me.ViewColumnWidth
      .ItemTemplate = New ImageButtonTemplate("ID",
                                           Me.ViewButtonImageUrl,
                                           "View")

      ' In edit mode the View button is replaced by an upload control, so a new image can be
      ' given during an update.
      .EditItemTemplate = New FileUploadTemplate("ID", "UploadFile")
    End With

    Me.StockGrid.Columns.Add(ViewButtonColumn)

    'Create control which is used to display the image of the stock item
    Me.ImageViewer = New Panel
    With Me.ImageViewer
      ' Absolute positioning floats the viewer over the grid, 30% from the top and left of its
      ' positioned container.
      .Attributes.Add("style", "position: absolute; top: 30%; left: 30%;")
      .HorizontalAlign = HorizontalAlign.Center
      .BackColor = ImageViewerBackColor
      .BorderStyle = ImageViewerBorderStyle
      .BorderWidth = ImageViewerBorderWidth
      .Visible = False
    End With

    Dim viewerTable As HtmlTable = New HtmlTable
    viewerTable.Width = "100%"
    Me.ImageViewer.Controls.Add(viewerTable)

    Dim viewerTableCell As HtmlTableCell = New HtmlTableCell
    viewerTableCell.Align = "center"

    Me.ImageViewerImage = New System.Web.UI.WebControls.Image
    Me.ImageViewerImage.Width = Me.ImageViewerWidth
    Me.ImageViewerImage.Height = Me.ImageViewerHeight

    viewerTableCell.Controls.Add(Me.ImageViewerImage)

    Dim viewerTableRow As HtmlTableRow = New HtmlTableRow
    viewerTableRow.Cells.Add(viewerTableCell)

    viewerTable.Rows.Add(viewerTableRow)

    viewerTableCell = New HtmlTableCell
    viewerTableCell.Align = "center"

    Me.ImageViewerCloseButton = New Button
    With Me.ImageViewerCloseButton
      .Text = Me.ImageViewerCloseButtonText
      ' Closing the viewer must not trigger the add-form validators, which would fail on the
      ' empty fields.
      .CausesValidation = False
      .SkinID = Me.ButtonSkinID
    End With

    viewerTableCell.Controls.Add(Me.ImageViewerCloseButton)

    viewerTableRow = New HtmlTableRow
    viewerTableRow.Cells.Add(viewerTableCell)

    viewerTable.Rows.Add(viewerTableRow)

    ' This validator has no ControlToValidate. It only carries the order-delete message and is
    ' made invalid by RowDeleting.
    Me.DeleteOrderError = New CustomValidator
    With Me.DeleteOrderError
      .ErrorMessage = "Cannot delete a stock item which is currently on " & _
      "an Order."
      ' Hidden, so it renders no text of its own; a validation summary on the page shows its
      ' message.
      .Visible = False
    End With

    ' The viewer is added last, so it renders after the layout and lies over it.
    Me.Controls.Add(Me.StockDataSource)
    Me.Controls.Add(layout)
    Me.Controls.Add(Me.DeleteOrderError)
    Me.Controls.Add(Me.ImageViewer)
  End Sub

#End Region

#Region "Handlers"

  Private Sub AddButton_Click(ByVal source As Object, ByVal e As EventArgs) Handles AddButton.Click
    ' With no posted file, or with fields that fail the validators (checked here again for a
    ' postback where client-side validation did not run), nothing is added and the fields keep
    ' their text.
    If ImageFileField.HasFile AndAlso Me.Page.IsValid Then
      Dim fileData As Byte() = GetImageData(Me.ImageFileField)

      ' The field texts are passed as entered. The range validators are what limit them: prices
      ' up to 999999 and a whole-number quantity.
      Stock.AddStockItem(Me.DescriptionField.Text, Me.ArtistField.Text, Me.PriceField.Text, _
                         Me.DeliveryCostField.Text, Me.QuantityField.Text, fileData)

      'Refresh at database call alternative since a request for variables
      'is sent to server stripping it of received parameters making it
      'unfit for that purpose
      StockGrid.DataBind()

      ' Cleared only after a successful add, so a failed call leaves the entries in place.
      Me.DescriptionField.Text = String.Empty
      Me.ArtistField.Text = String.Empty
      Me.PriceField.Text = String.Empty
      Me.DeliveryCostField.Text = String.Empty
      Me.QuantityField.Text = String.Empty
    End If
  End Sub

  Private Sub StockGrid_RowCancelingEdit(ByVal sender As Object, ByVal e As GridViewCancelEditEventArgs) _
  Handles StockGrid.RowCancelingEdit
    ' This restores the add-form validators that were switched off when the edit began.
    Me.SetValidatorEnablement(True)
  End Sub


  Private Sub StockGrid_RowDeleting(ByVal sender As Object, ByVal e As GridViewDeleteEventArgs) _
  Handles StockGrid.RowDeleting
    ' e.Keys holds the DataKeyNames values of the row, so "ID" here is the stock ID.
    If OrderItems.OrderItemExistsForStockID(CType(e.Keys, IDictionary)("ID")) Then
      ' Cancelling stops the ObjectDataSource from calling DeleteStockItem for an item that is
      ' still on an order.
      e.Cancel = True
      ' Marking the validator invalid makes the page invalid and exposes its ErrorMessage to a
      ' validation summary.
      Me.DeleteOrderError.IsValid = False
    End If
  End Sub

  Private Sub StockGrid_RowEditing(ByVal sender As Object, ByVal e As GridViewEditEventArgs) _
  Handles StockGrid.RowEditing
    ' While a row is in edit mode, the required validators of the empty add form would fail
    ' every Update click. They stay off until the edit is updated or cancelled.
    Me.SetValidatorEnablement(False)
  End Sub

  Private Sub StockGrid_RowUpdating(ByVal sender As Object, ByVal e As GridViewUpdateEventArgs) _
  Handles StockGrid.RowUpdating
    ' The upload control is found by the ID "IDFileUpload". If no control with that ID exists in
    ' the row, FindControl returns Nothing and the HasFile call throws.
    Dim fileUpload As FileUpload = DirectCast(Me.StockGrid.Rows(e.RowIndex).FindControl("IDFileUpload"), FileUpload)
    If fileUpload.HasFile Then
      Dim fileData As Byte() = GetImageData(fileUpload)
      ' This handler runs before the data source's UpdateStockItem call. The image is therefore
      ' stored first, and if storing it throws, the text fields of the row are not updated.
      Stock.UpdateStockItemImage(fileUpload.Attributes("IDFileUpload"), fileData)
    End If

    ' The edit is finished, so the add form's required validators are switched back on.
    Me.SetValidatorEnablement(True)
  End Sub

  ''' <summary>
  ''' Displays the image of the stock item.
  ''' </summary>
  ''' <param name="sender">The sender of the event.</param>
  ''' <param name="e">The event arguments.</param>
  Private Sub StockGrid_RowCommand(ByVal sender As Object, ByVal e As GridViewCommandEventArgs) _
  Handles StockGrid.RowCommand
    ' Only the View command is handled here. Edit, Update, Cancel and Delete are handled by the
    ' grid's own events.
    If e.CommandName = "View" Then
      ' For example, ImageViewerUrl "ShowImage.aspx" with stock ID 7 gives
      ' "ShowImage.aspx?StockID=7". The URL must therefore not already carry a query string. The
      ' command argument is the row's ID, the field given to the View button template.
      Me.ImageViewerImage.ImageUrl = Me.ImageViewerUrl + "?StockID=" + CType(e.CommandArgument, String)
      ' The panel renders only while Visible is True, and it stays shown across postbacks until
      ' Close is clicked.
      Me.ImageViewer.Visible = True
    End If
  End Sub

  ''' <summary>
  ''' Hides the image viewer.
  ''' </summary>
  ''' <param name="sender">The sender of the event.</param>
  ''' <param name="e">The event arguments.</param>
  Private Sub ImageViewerCloseButton_Click(ByVal sender As Object, ByVal e As EventArgs) _
  Handles ImageViewerCloseButton.Click
    Me.ImageViewer.Visible = False
  End Sub

  ''' <summary>
  ''' Registers the row controls with ScriptManager if the control is on an AJAX-enabled page.
  ''' </summary>
  ''' <param name="sender">The sender of the event.</param>
  ''' <param name="e">The event arguments.</param>
  ''' <remarks>
  ''' The ScriptManager must know of the controls to prevent the page from stalling.
  ''' </remarks>
  Private Sub StockGrid_RowCreated(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles StockGrid.RowCreated
    ' m_ScriptManager is Nothing on pages without ASP.NET AJAX, so registration only happens on
    ' AJAX pages.
    If (Not (Me.m_ScriptManager Is Nothing)) Then
      'Register the row updating and deleting controls to ScriptManager if the control is on an AJAX-enabled page
      If (Not (e.Row.DataItem Is Nothing)) Then
        ' DataItem is set only while the grid is binding, so buttons are registered on binding
        ' passes and not on rows rebuilt from view state. RowState is a set of flags: an
        ' alternating row is Alternate, or Edit Or Alternate while it is edited.
        If ((e.Row.RowState And DataControlRowState.Edit) = DataControlRowState.Edit) Then
          ' Update is registered for a full postback so that a file chosen in the edit row's
          ' upload control reaches RowUpdating.
          Me.m_ScriptManager.RegisterPostBackControl(e.Row.FindControl("UpdateButton"))
        ElseIf ((e.Row.RowState And Not DataControlRowState.Alternate) = DataControlRowState.Normal) Then
          Me.m_ScriptManager.RegisterPostBackControl(e.Row.FindControl("DeleteButton"))
        End If
      End If
    End If
  End Sub

#End Region

#Region "Support"

  ''' <summary>
  ''' Enables or disables the input validators of the entry fields.
  ''' </summary>
  ''' <param name="enabled">True to enable them; false otherwise.</param>
  ''' <remarks>
  ''' The validators need to be disabled as the edit button clicking event
  ''' is firing after the validators are processed thus resulting in a validation error when
  ''' editing is activated.
  ''' </remarks>
  Private Sub SetValidatorEnablement(ByVal enabled As Boolean)
    ' Only the required validators are toggled. Range validators pass empty fields, so with an
    ' empty add form they cannot block an edit.
    Me.DescriptionRequired.Enabled = enabled
    Me.ArtistRequired.Enabled = enabled
    Me.PriceRequired.Enabled = enabled
    Me.DeliveryCostRequired.Enabled = enabled
    Me.QuantityRequired.Enabled = enabled
    Me.ImageFileRequired.Enabled = enabled
  End Sub

  ''' <summary>
  ''' Gets image data of the item's card cover.
  ''' </summary>
  ''' <param name="fileUpload">The card cover file control which contains the image file as data.</param>
  ''' <returns>The image data of the image stored in the card cover file control.</returns>
  ''' <remarks>
  ''' The reasoning behind saving then reading the card cover from the server is that 
  ''' OleDB does not natively support uploading data from a file thus this procedure 
  ''' saves the file to the server then reads it off the server as a Byte array in order 
  ''' for it to be posted to SQL Server as binary data. The reason the file is not kept 
  ''' on the server is that the purpose of putting the songs into the database is to 
  ''' reduce the number of files persisted on the server.
  ''' </remarks>
  Private Function GetImageData(ByVal fileUpload As FileUpload) As Byte()
    ' TrimEnd and then appending "/" gives exactly one trailing slash, so "~/Uploads" and
    ' "~/Uploads/" map to the same folder. GetFullPath normalises the result for the prefix
    ' comparison below. If UploadFolderUrl was never set, TrimEnd is called on Nothing and
    ' throws NullReferenceException.
    Dim uploadFolderPath As String = Path.GetFullPath(Me.Page.Server.MapPath(Me.UploadFolderUrl.TrimEnd("/"c) & "/"))
    ' MapPath may return the folder without a trailing separator. Adding one makes the
    ' StartsWith test below compare whole folder names, so "C:\Up\" does not match a file under
    ' "C:\Uploads\".
    If (Not uploadFolderPath.EndsWith(Path.DirectorySeparatorChar.ToString())) Then
      uploadFolderPath &= Path.DirectorySeparatorChar
    End If

    ' Path.GetFileName keeps only the last segment of whatever name the browser sent, dropping
    ' any directory part. GetFullPath then resolves the combined path so that the containment
    ' check below sees the real target.
    Dim savedFilePath As String = Path.GetFullPath(Path.Combine(uploadFolderPath, Path.GetFileName(fileUpload.FileName)))

    ' Rejects any resolved path that lies outside the upload folder, or that equals the folder
    ' itself, which is what an empty file name resolves to. The HttpException (400) is thrown
    ' before anything is saved, so no stock item or image is written for that request.
    If (Not savedFilePath.StartsWith(uploadFolderPath, StringComparison.OrdinalIgnoreCase) OrElse _
        savedFilePath.Length = uploadFolderPath.Length) Then
      Throw New HttpException(400, "Invalid file name.")
    End If

    ' Removes any file of the same name left in the folder, so the bytes read back below are
    ' only those of this upload.
    If (File.Exists(savedFilePath)) Then
      File.Delete(savedFilePath)
    End If

    fileUpload.PostedFile.SaveAs(savedFilePath)

    ' FileMode.Open requires an existing file, which SaveAs has just created.
    Dim coverFileStream As FileStream = New FileStream(savedFilePath, FileMode.Open)
    ' VB array bounds are upper indexes, so the length minus one gives exactly Length elements.
    ' For example, a 1024-byte file gives fileData(1023), which has 1024 elements, and an empty
    ' file gives fileData(-1), an empty array. Length is a Long that is narrowed to Integer
    ' here, so a file larger than Integer.MaxValue bytes throws OverflowException.
    Dim fileData(coverFileStream.Length - 1) As Byte

    coverFileStream.Read(fileData, 0, fileData.Length)
    coverFileStream.Close()

    ' The saved copy is removed once its bytes are in memory. The image is kept only as the
    ' returned array, which the callers pass to Stock.
    File.Delete(savedFilePath)

    Return fileData
  End Function

#End Region

End Class
