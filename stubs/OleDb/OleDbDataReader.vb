' Stand-in for System.Data.OleDb's OleDbDataReader (see OleDb.vb): reads the rows of a SQLite
' reader, which it hands every call on to.

''' <summary>A forward-only reader over the rows that a command returned.</summary>
Public Class OleDbDataReader
    Inherits DbDataReader

    Private ReadOnly Reader As SqliteDataReader

    Friend Sub New(ByVal reader As SqliteDataReader)
        Me.Reader = reader
    End Sub

    Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
        Get
            Return Reader(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return Reader(name)
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return Reader.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return Reader.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return Reader.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return Reader.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return Reader.RecordsAffected
        End Get
    End Property

    ''' <summary>Closes the reader and, under CommandBehavior.CloseConnection, its connection.</summary>
    Public Overrides Sub Close()
        Reader.Close()
    End Sub

    Public Overrides Function Read() As Boolean
        Return Reader.Read()
    End Function

    Public Overrides Function NextResult() As Boolean
        Return Reader.NextResult()
    End Function

    Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
        Return Reader.GetBoolean(ordinal)
    End Function

    Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
        Return Reader.GetByte(ordinal)
    End Function

    Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return Reader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
        Return Reader.GetChar(ordinal)
    End Function

    Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return Reader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    ''' <summary>
    ''' This gives the column's SQLite type name, such as INTEGER, unlike OleDbDataReader, which
    ''' gives an OLE DB type name such as DBTYPE_I4.
    ''' </summary>
    Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
        Return Reader.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
        Return Reader.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
        Return Reader.GetDecimal(ordinal)
    End Function

    Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
        Return Reader.GetDouble(ordinal)
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return Reader.GetEnumerator()
    End Function

    ''' <summary>
    ''' Field types are SQLite's, so an INTEGER column reads as Int64 here, where the Jet engine's
    ''' INTEGER column gives Int32.
    ''' </summary>
    Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
        Return Reader.GetFieldType(ordinal)
    End Function

    Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
        Return Reader.GetFloat(ordinal)
    End Function

    Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
        Return Reader.GetGuid(ordinal)
    End Function

    Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
        Return Reader.GetInt16(ordinal)
    End Function

    Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
        Return Reader.GetInt32(ordinal)
    End Function

    Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
        Return Reader.GetInt64(ordinal)
    End Function

    Public Overrides Function GetName(ByVal ordinal As Integer) As String
        Return Reader.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return Reader.GetOrdinal(name)
    End Function

    Public Overrides Function GetString(ByVal ordinal As Integer) As String
        Return Reader.GetString(ordinal)
    End Function

    Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
        Return Reader.GetValue(ordinal)
    End Function

    Public Overrides Function GetValues(ByVal values() As Object) As Integer
        Return Reader.GetValues(values)
    End Function

    Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
        Return Reader.IsDBNull(ordinal)
    End Function
End Class
