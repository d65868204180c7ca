''' <summary>
''' Typed DataSet for the shop's Stock, Orders and OrderItems tables. The columns are the ones the
''' data classes select; the grids bind the others by name.
''' </summary>
<Serializable(), CLSCompliant(True)> _
Partial Public Class SalesDataSet
    Inherits DataSet

    ''' <summary>
    ''' The three tables are added in this order and are reached by their TableName. No relations or
    ''' constraints link them here.
    ''' </summary>
    Public Sub New()
        DataSetName = "SalesDataSet"
        Tables.Add(New StockDataTable)
        Tables.Add(New OrdersDataTable)
        Tables.Add(New OrderItemsDataTable)
    End Sub

    ''' <summary>
    ''' Base for the three typed tables: a typed indexer and Count over the rows.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class SalesDataTable(Of TRow As DataRow)
        Inherits TypedTableBase(Of TRow)

        ''' <summary>
        ''' Columns come as flat name/type pairs: "ID", GetType(Integer), "Description",
        ''' GetType(String) adds ID and then Description. An odd count reads past the array at
        ''' columns(i + 1), and a second item that is not a Type fails the CType.
        ''' </summary>
        Protected Sub New(ByVal tableName As String, ByVal ParamArray columns As Object())
            Me.TableName = tableName
            For i As Integer = 0 To columns.Length - 1 Step 2
                Me.Columns.Add(CStr(columns(i)), CType(columns(i + 1), Type))
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As TRow
            Get
                ' The cast holds because each subclass's NewRowFromBuilder builds a TRow for every
                ' row the table creates.
                Return CType(Rows(index), TRow)
            End Get
        End Property

        Protected Overrides Function GetRowType() As Type
            ' Tells the DataTable which row class it holds, matching the NewRowFromBuilder
            ' override in each subclass.
            Return GetType(TRow)
        End Function
    End Class

    <Serializable()> _
    Public Class StockDataTable
        Inherits SalesDataTable(Of StockRow)

        Public Sub New()
            ' Seven Stock columns. ImageData is the only one that has a null check on the row.
            MyBase.New("Stock", "ID", GetType(Integer), "Description", GetType(String), "Artist", GetType(String), _
                       "Price", GetType(Single), "DeliveryCost", GetType(Single), "Quantity", GetType(Integer), _
                       "ImageData", GetType(Byte()))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New StockRow(builder)
        End Function
    End Class

    <Serializable()> _
    Public Class OrdersDataTable
        Inherits SalesDataTable(Of OrdersRow)

        Public Sub New()
            ' Order IDs are strings, unlike Stock's integer ID, and OrderItems.OrderID is a String
            ' to hold them.
            MyBase.New("Orders", "ID", GetType(String), "EmailAddress", GetType(String), "OrderDate", GetType(Date), _
                       "FirstName", GetType(String), "Surname", GetType(String), "Address1", GetType(String), _
                       "Address2", GetType(String), "Address3", GetType(String), "City", GetType(String), _
                       "PostCode", GetType(String), "Country", GetType(String), "PaymentConfirmed", GetType(Boolean), _
                       "TaxPercent", GetType(Single), "Tax", GetType(Single), "Value", GetType(Single))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New OrdersRow(builder)
        End Function
    End Class

    <Serializable()> _
    Public Class OrderItemsDataTable
        Inherits SalesDataTable(Of OrderItemsRow)

        Public Sub New()
            ' OrderID and StockID hold Orders and Stock IDs by value only; nothing here ties them
            ' to those tables.
            MyBase.New("OrderItems", "ID", GetType(Integer), "OrderID", GetType(String), "StockID", GetType(Integer), _
                       "Description", GetType(String), "Artist", GetType(String), "Price", GetType(Single), _
                       "DeliveryCost", GetType(Single), "Quantity", GetType(Integer))
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New OrderItemsRow(builder)
        End Function
    End Class

    Public Class StockRow
        Inherits DataRow

        ''' <summary>
        ''' Rows are made only by the tables' NewRowFromBuilder, whether through NewRow or a Fill,
        ''' never by outside callers.
        ''' </summary>
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property ID() As Integer
            Get
                ' Each getter casts the stored value directly, so a DBNull in that column throws
                ' InvalidCastException.
                Return CType(Me("ID"), Integer)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return CType(Me("Description"), String)
            End Get
        End Property

        Public ReadOnly Property Artist() As String
            Get
                Return CType(Me("Artist"), String)
            End Get
        End Property

        Public ReadOnly Property Price() As Single
            Get
                Return CType(Me("Price"), Single)
            End Get
        End Property

        Public ReadOnly Property DeliveryCost() As Single
            Get
                Return CType(Me("DeliveryCost"), Single)
            End Get
        End Property

        Public ReadOnly Property Quantity() As Integer
            Get
                Return CType(Me("Quantity"), Integer)
            End Get
        End Property

        Public ReadOnly Property ImageData() As Byte()
            Get
                ' Call IsImageDataNull first, because a stock row without an image holds DBNull
                ' here.
                Return CType(Me("ImageData"), Byte())
            End Get
        End Property

        Public Function IsImageDataNull() As Boolean
            Return IsNull("ImageData")
        End Function
    End Class

    Public Class OrdersRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' Only ID and Value are typed. The other Orders columns are read by name.
        ''' </summary>
        Public ReadOnly Property ID() As String
            Get
                Return CType(Me("ID"), String)
            End Get
        End Property

        Public ReadOnly Property Value() As Single
            Get
                Return CType(Me("Value"), Single)
            End Get
        End Property
    End Class

    Public Class OrderItemsRow
        Inherits DataRow

        ''' <summary>
        ''' This row has no typed getters, so all of its columns are read by name.
        ''' </summary>
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

End Class
