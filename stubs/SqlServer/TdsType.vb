' Part of the SQL Server stand-in (see Program.vb): the TDS data types that it reads from
' SqlClient's stored-procedure parameters and writes for result columns and output values.
Imports System.Data.SqlTypes

''' <summary>A TDS TYPE_INFO, with the reading and writing of values of that type.</summary>
Public Class TdsType
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, DATETIMN As Byte = &H6F
    Public Const DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C
    Public Const BIGVARBIN As Byte = &HA5, BIGVARCHR As Byte = &HA7, NVARCHAR As Byte = &HE7
    ''' <summary>SQL_Latin1_General_CP1_CI_AS, code page 1252.</summary>
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)
    Private Const PlpLength As Integer = &HFFFF

    Public Token As Byte
    Public MaxLen As Integer
    Public Precision, Scale As Byte
    Public Collation As Byte()

    ''' <summary>The type that a column of this .NET type (as MySql.Data reads it) is sent as.</summary>
    Public Shared Function ForColumn(ByVal FieldType As Type, ByVal DataTypeName As String, ByVal Schema As DataRow) As TdsType
        Select Case Type.GetTypeCode(FieldType)
            Case TypeCode.Boolean
                Return New TdsType With {.Token = BITN, .MaxLen = 1}
            Case TypeCode.Byte
                Return New TdsType With {.Token = INTN, .MaxLen = 1}
            Case TypeCode.SByte, TypeCode.Int16
                Return New TdsType With {.Token = INTN, .MaxLen = 2}
            Case TypeCode.UInt16, TypeCode.Int32
                Return New TdsType With {.Token = INTN, .MaxLen = 4}
            Case TypeCode.UInt64
                ' MySql.Data reads BIT(n) as UInt64: BIT(1) is a bit.
                If CInt(Schema("ColumnSize")) = 1 AndAlso DataTypeName = "BIT" Then Return New TdsType With {.Token = BITN, .MaxLen = 1}
                Return New TdsType With {.Token = INTN, .MaxLen = 8}
            Case TypeCode.UInt32, TypeCode.Int64
                Return New TdsType With {.Token = INTN, .MaxLen = 8}
            Case TypeCode.Single
                Return New TdsType With {.Token = FLTN, .MaxLen = 4}
            Case TypeCode.Double
                Return New TdsType With {.Token = FLTN, .MaxLen = 8}
            Case TypeCode.Decimal
                ' The precision is always 38 here, whatever the column declares, unlike SQL
                ' Server, which sends a decimal column's own precision and scale.
                Return New TdsType With {.Token = DECIMALN, .MaxLen = 17, .Precision = 38, .Scale = CByte(Math.Min(38, CInt(Schema("NumericScale"))))}
            Case TypeCode.DateTime
                ' Every DateTime column goes out as datetime here. SQL Server sends date and
                ' datetime2 columns as their own types.
                Return New TdsType With {.Token = DATETIMN, .MaxLen = 8}
        End Select
        If FieldType Is GetType(Byte()) Then Return New TdsType With {.Token = BIGVARBIN, .MaxLen = PlpLength}
        ' Any text column, such as a VARCHAR(20), goes out here as nvarchar(max) with the default
        ' collation. SQL Server sends the column's declared type and length instead.
        Return New TdsType With {.Token = NVARCHAR, .MaxLen = PlpLength, .Collation = DefaultCollation}
    End Function

    Private ReadOnly Property HasShortLength As Boolean
        Get
            Return Token = BIGVARBIN OrElse Token = BIGVARCHR OrElse Token = NVARCHAR
        End Get
    End Property

    Public Shared Function ReadInfo(ByVal r As BinaryReader) As TdsType
        Dim t As New TdsType With {.Token = r.ReadByte()}
        Select Case t.Token
            Case INTN, BITN, FLTN, DATETIMN
                t.MaxLen = r.ReadByte()
            Case DECIMALN, NUMERICN
                t.MaxLen = r.ReadByte()
                t.Precision = r.ReadByte()
                t.Scale = r.ReadByte()
            Case BIGVARBIN
                t.MaxLen = r.ReadUInt16()
            Case BIGVARCHR, NVARCHAR
                t.MaxLen = r.ReadUInt16()
                t.Collation = r.ReadBytes(5)
            Case Else
                ' Only the types above are accepted in an RPC parameter. SQL Server also accepts
                ' others, such as datetime2 or uniqueidentifier, which here throw
                ' NotSupportedException.
                Throw New NotSupportedException(String.Format("TDS type 0x{0:X2} is not supported by the SQL Server stand-in.", t.Token))
        End Select
        Return t
    End Function

    Public Sub WriteInfo(ByVal w As BinaryWriter)
        w.Write(Token)
        If HasShortLength Then w.Write(CUShort(MaxLen)) Else w.Write(CByte(MaxLen))
        If Token = DECIMALN OrElse Token = NUMERICN Then
            w.Write(Precision)
            w.Write(Scale)
        End If
        If Collation IsNot Nothing Then w.Write(Collation)
    End Sub

    Private Function TextEncoding() As Encoding
        Return If(Token = NVARCHAR, Encoding.Unicode, Encoding.GetEncoding(1252))
    End Function

    ''' <summary>Bytes of the integer part of a decimal of this precision.</summary>
    Private Function DecimalBytes() As Integer
        Return If(Precision <= 9, 4, If(Precision <= 19, 8, If(Precision <= 28, 12, 16)))
    End Function

    Public Function ReadValue(ByVal r As BinaryReader) As Object
        If HasShortLength Then
            Dim data As Byte() = If(MaxLen = PlpLength, ReadPlp(r), ReadShortData(r))
            If data Is Nothing Then Return DBNull.Value
            If Token = BIGVARBIN Then Return data
            Return TextEncoding().GetString(data)
        End If
        Dim length As Integer = r.ReadByte()
        If length = 0 Then Return DBNull.Value
        Select Case Token
            Case INTN
                Select Case length
                    Case 1 : Return r.ReadByte()
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case BITN
                Return r.ReadByte() <> 0
            Case FLTN
                If length = 4 Then Return r.ReadSingle()
                Return r.ReadDouble()
            Case DATETIMN
                Return BaseDate.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
            Case Else
                Dim positive As Boolean = r.ReadByte() = 1
                Dim data(15) As Byte
                r.Read(data, 0, length - 1)
                Dim ints(3) As Integer
                Buffer.BlockCopy(data, 0, ints, 0, 16)
                Return New SqlDecimal(Precision, Scale, positive, ints).Value
        End Select
    End Function

    Public Sub WriteValue(ByVal w As BinaryWriter, ByVal Value As Object)
        Dim isNull As Boolean = Value Is Nothing OrElse Convert.IsDBNull(Value)
        If HasShortLength Then
            Dim data As Byte() = Nothing
            If Not isNull Then data = If(Token = BIGVARBIN, CType(Value, Byte()), TextEncoding().GetBytes(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)))
            If MaxLen = PlpLength Then
                WritePlp(w, data)
            ElseIf data Is Nothing Then
                w.Write(UShort.MaxValue)
            Else
                w.Write(CUShort(data.Length))
                w.Write(data)
            End If
            Return
        End If
        If isNull Then
            w.Write(CByte(0))
            Return
        End If
        Select Case Token
            Case INTN
                w.Write(CByte(MaxLen))
                Select Case MaxLen
                    Case 1 : w.Write(Convert.ToByte(Value))
                    Case 2 : w.Write(Convert.ToInt16(Value))
                    Case 4 : w.Write(Convert.ToInt32(Value))
                    Case Else : w.Write(Convert.ToInt64(Value))
                End Select
            Case BITN
                w.Write(CByte(1))
                w.Write(Convert.ToBoolean(Value))
            Case FLTN
                w.Write(CByte(MaxLen))
                If MaxLen = 4 Then w.Write(Convert.ToSingle(Value)) Else w.Write(Convert.ToDouble(Value))
            Case DATETIMN
                Dim d As Date = Convert.ToDateTime(Value)
                ' Days since 1900-01-01, then three-hundredths of a second since midnight.
                w.Write(CByte(8))
                w.Write((d.Date - BaseDate).Days)
                w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else
                Dim sd As SqlDecimal = SqlDecimal.ConvertToPrecScale(New SqlDecimal(Convert.ToDecimal(Value)), Precision, Scale)
                Dim data(15) As Byte
                Buffer.BlockCopy(sd.Data, 0, data, 0, 16)
                w.Write(CByte(DecimalBytes() + 1))
                w.Write(CByte(If(sd.IsPositive, 1, 0)))
                w.Write(data, 0, DecimalBytes())
        End Select
    End Sub

    Private Shared Function ReadShortData(ByVal r As BinaryReader) As Byte()
        Dim length As Integer = r.ReadUInt16()
        If length = UShort.MaxValue Then Return Nothing
        Return r.ReadBytes(length)
    End Function

    ''' <summary>Partially length-prefixed data: a total length, then chunks until an empty one.</summary>
    Private Shared Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Dim chunk As Integer = r.ReadInt32()
        While chunk > 0
            data.Write(r.ReadBytes(chunk))
            chunk = r.ReadInt32()
        End While
        Return data.ToArray()
    End Function

    Private Shared Sub WritePlp(ByVal w As BinaryWriter, ByVal data As Byte())
        If data Is Nothing Then
            w.Write(ULong.MaxValue)
            Return
        End If
        w.Write(CULng(data.Length))
        If data.Length > 0 Then
            w.Write(data.Length)
            w.Write(data)
        End If
        w.Write(0)
    End Sub
End Class
