' STAND-IN for System.Data.OleDb (OleDbConnection, OleDbCommand, OleDbParameter(Collection),
' OleDbDataAdapter, OleDbTransaction), compiled into MilaTia.MerchandiseVend when not building on
' Windows: Mono's OLE DB provider throws as a connection is made and Linux has no Jet engine.
' Only the members Stock.vb, Orders.vb and OrderItems.vb call. Each call is handed on to SQLite
' through Mono.Data.Sqlite: the connection string's Data Source names the SQLite file
' (|DataDirectory| resolved from the AppDomain's DataDirectory data, else the app base), ? place-
' holders are bound by position, the parameter names are ignored (as OLE DB does) and each value
' is converted to its OleDbType first. OleDbType itself is the framework's.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim settings As New DbConnectionStringBuilder()
            settings.ConnectionString = connectionString
            Dim file As String = CStr(settings("Data Source"))
            If file.StartsWith("|DataDirectory|", StringComparison.OrdinalIgnoreCase) Then
                Dim folder As String = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                If String.IsNullOrEmpty(folder) Then folder = AppDomain.CurrentDomain.BaseDirectory
                file = IO.Path.Combine(folder, file.Substring("|DataDirectory|".Length).TrimStart("\"c, "/"c))
            End If
            Dim sqlite As New SqliteConnectionStringBuilder()
            sqlite.DataSource = file.Replace("\"c, IO.Path.DirectorySeparatorChar)
            sqlite.FailIfMissing = True
            Connection = New SqliteConnection(sqlite.ConnectionString)
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(Connection.CreateCommand())
        End Function

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Connection.BeginTransaction())
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Transaction As SqliteTransaction

        Friend Sub New(ByVal transaction As SqliteTransaction)
            Me.Transaction = transaction
        End Sub

        Public Sub Commit()
            Transaction.Commit()
        End Sub

        Public Sub Rollback()
            Transaction.Rollback()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly m_Command As SqliteCommand
        Private ReadOnly m_Parameters As New OleDbParameterCollection()

        Friend Sub New(ByVal command As SqliteCommand)
            m_Command = command
        End Sub

        Public Property CommandType() As CommandType
            Get
                Return m_Command.CommandType
            End Get
            Set(ByVal value As CommandType)
                m_Command.CommandType = value
            End Set
        End Property

        Public Property CommandText() As String
            Get
                Return m_Command.CommandText
            End Get
            Set(ByVal value As String)
                m_Command.CommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return m_Parameters
            End Get
        End Property

        Public Property Transaction() As OleDbTransaction

        ''' <summary>The SQLite command with the parameters bound, unnamed, in the order they were added.</summary>
        Friend Function Bound() As SqliteCommand
            m_Command.Parameters.Clear()
            For Each parameter As OleDbParameter In m_Parameters
                m_Command.Parameters.Add(New SqliteParameter() With {.Value = parameter.ConvertedValue()})
            Next
            If Transaction IsNot Nothing Then m_Command.Transaction = Transaction.Transaction
            Return m_Command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Bound().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Bound().ExecuteScalar()
        End Function
    End Class

    Public Class OleDbParameterCollection
        Inherits Collections.ObjectModel.Collection(Of OleDbParameter)

        Public Overloads Function Add(ByVal name As String, ByVal type As OleDbType) As OleDbParameter
            Dim parameter As New OleDbParameter(name, type)
            Add(parameter)
            Return parameter
        End Function
    End Class

    Public Class OleDbParameter
        Public Sub New(ByVal name As String, ByVal type As OleDbType)
            ParameterName = name
            OleDbType = type
        End Sub

        Public Property ParameterName() As String
        Public Property OleDbType() As OleDbType
        Public Property Value() As Object

        ''' <summary>The value converted to the parameter's OleDbType, as the provider does before the engine sees it.</summary>
        Friend Function ConvertedValue() As Object
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return DBNull.Value
            Select Case OleDbType
                Case OleDbType.VarChar
                    Return Convert.ToString(Value)
                Case OleDbType.Integer
                    Return Convert.ToInt32(Value)
                Case OleDbType.Numeric
                    ' Numeric is decimal in OLE DB (a Single 9.99 stays 9.99); SQLite keeps it as REAL.
                    Return Convert.ToDouble(Convert.ToDecimal(Value))
                Case OleDbType.Date
                    Return Convert.ToDateTime(Value)
                Case Else
                    Return Value
            End Select
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly m_Command As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            m_Command = selectCommand
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using adapter As New SqliteDataAdapter(m_Command.Bound())
                Return adapter.Fill(dataTable)
            End Using
        End Function
    End Class

End Namespace
