' Stand-in for the System.Data.OleDb package and the Jet/ACE OLE DB engine, which only work on
' Windows: the members that JalreLor's OleDBArc calls, handing the real work on to SQLite
' (Microsoft.Data.Sqlite). "Data Source" in the connection string is the database file; Provider
' and the other OLE DB keys are accepted and ignored.

''' <summary>A connection to the file named by "Data Source".</summary>
Public Class OleDbConnection
    Inherits SqliteConnection

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return MyBase.ConnectionString
        End Get
        Set(ByVal value As String)
            Dim oleDb As New DbConnectionStringBuilder() With {.ConnectionString = value}
            MyBase.ConnectionString = New SqliteConnectionStringBuilder() With {.DataSource = CStr(oleDb("Data Source"))}.ConnectionString
        End Set
    End Property
End Class

''' <summary>A command whose "?" placeholders are bound by position, as OLE DB binds them.</summary>
Public Class OleDbCommand
    Inherits SqliteCommand

    Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
        MyBase.New(Numbered(cmdText), connection)
    End Sub

    ''' <summary>Numbers each "?" outside quoted text in order: ?1, ?2, ...</summary>
    Private Shared Function Numbered(ByVal cmdText As String) As String
        Dim n As Integer = 0
        Return Regex.Replace(cmdText, "'[^']*'|\?", Function(m) If(m.Value = "?", "?" & Threading.Interlocked.Increment(n), m.Value))
    End Function

    Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
        Get
            Return New OleDbParameterCollection(MyBase.Parameters)
        End Get
    End Property

    ''' <summary>With CommandBehavior.CloseConnection the connection closes when the reader closes.</summary>
    Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
        Return New OleDbDataReader(MyBase.ExecuteReader(behavior))
    End Function
End Class

''' <summary>The parameters of an OleDbCommand, matched to its "?" placeholders by position.</summary>
Public Class OleDbParameterCollection
    Private ReadOnly Parameters As SqliteParameterCollection

    Friend Sub New(ByVal parameters As SqliteParameterCollection)
        Me.Parameters = parameters
    End Sub

    ''' <summary>The name is not used for matching: the n-th parameter fills the n-th "?".</summary>
    Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqliteParameter
        Return Parameters.AddWithValue("?" & (Parameters.Count + 1), value)
    End Function
End Class

''' <summary>Fills a DataTable from a query.</summary>
Public Class OleDbDataAdapter
    Inherits DbDataAdapter

    Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
        SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
    End Sub
End Class
