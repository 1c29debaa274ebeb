' Part of the SQL Server stand-in (see Program.vb): one client connection, spoken to in TDS and
' handed on to its own MariaDB connection.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>Serves one SqlClient connection: prelogin, login, SQL batches and stored-procedure calls.</summary>
Public Class TdsSession
    ' Message types
    Private Const SqlBatch As Byte = &H1, Rpc As Byte = &H3, Reply As Byte = &H4, Attention As Byte = &H6, Login7 As Byte = &H10, PreLogin As Byte = &H12
    ' Tokens
    Private Const ColMetadata As Byte = &H81, ErrorToken As Byte = &HAA, ReturnValue As Byte = &HAC, LoginAck As Byte = &HAD
    Private Const RowToken As Byte = &HD1, EnvChange As Byte = &HE3, Done As Byte = &HFD, DoneProc As Byte = &HFE, DoneInProc As Byte = &HFF
    ' DONE status bits, and the command that a result set comes from
    Private Const DoneMore As UShort = &H1, DoneError As UShort = &H2, DoneCount As UShort = &H10, DoneAttention As UShort = &H20
    Private Const SelectCommand As UShort = &HC1
    Private Const PacketSize As Integer = 4096

    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private ReadOnly MariaDbServer As String
    Private Db As MySqlConnection

    Public Sub New(ByVal Client As TcpClient, ByVal MariaDbServer As String)
        Me.Client = Client
        Me.Stream = Client.GetStream()
        Me.MariaDbServer = MariaDbServer
    End Sub

    Public Sub Run()
        Try
            Do
                Dim messageType As Byte
                Dim message As Byte() = ReadMessage(messageType)
                Dim reply As New MemoryStream()
                Dim w As New BinaryWriter(reply)
                Try
                    Select Case messageType
                        Case PreLogin
                            ' Version 16.0.1000, encryption not supported (so the login comes in the
                            ' clear), no instance check, no MARS.
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, &H3, &HE8, 0, 0, 2, 0, 0})
                        Case Login7
                            Login(message, w)
                        Case SqlBatch
                            RunBatch(message, w)
                        Case Rpc
                            RunProcedure(message, w)
                        Case Attention
                            WriteDone(w, Done, DoneAttention, 0, 0)
                        Case Else
                            Throw New NotSupportedException(String.Format("TDS message type 0x{0:X2} is not supported by the SQL Server stand-in.", messageType))
                    End Select
                Catch ex As Exception
                    reply.SetLength(0)
                    WriteError(w, If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000), ex.Message, 16)
                    WriteDone(w, Done, DoneError, 0, 0)
                End Try
                Send(reply.ToArray())
            Loop
        Catch ex As Exception
            ' The client closed the connection.
        Finally
            If Db IsNot Nothing Then Db.Dispose()
            Client.Dispose()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end of message.</summary>
    Private Function ReadMessage(ByRef MessageType As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            Stream.ReadExactly(header, 0, 8)
            MessageType = header(0)
            Dim body(header(2) * 256 + header(3) - 8 - 1) As Byte
            Stream.ReadExactly(body, 0, body.Length)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(ByVal Data As Byte())
        Dim offset As Integer = 0, packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, Data.Length - offset)
            Dim last As Boolean = offset + size = Data.Length
            Stream.Write(New Byte() {Reply, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, CByte(packetId Mod 256), 0})
            Stream.Write(Data, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = Data.Length
    End Sub

    ''' <summary>Opens the MariaDB connection with the login's user, password and database.</summary>
    Private Sub Login(ByVal m As Byte(), ByVal w As BinaryWriter)
        Dim user As String = LoginField(m, 40), database As String = LoginField(m, 68)
        ' The protocol sends the password with each byte's halves swapped and XORed with 0xA5.
        Dim password As Byte() = LoginBytes(m, 44).Select(Function(b) CByte((((b Xor &HA5) << 4) Or ((b Xor &HA5) >> 4)) And &HFF)).ToArray()
        ' Procedures' parameters are read afresh on each call, since a procedure may be recreated.
        Try
            Db = New MySqlConnection(New MySqlConnectionStringBuilder With {.Server = MariaDbServer, .Database = database, .UserID = user, .Password = Encoding.Unicode.GetString(password), .ProcedureCacheSize = 0}.ConnectionString)
            Db.Open()
        Catch ex As Exception
            Db = Nothing
            WriteError(w, 18456, String.Format("Login failed for user '{0}'. {1}", user, ex.Message), 14)
            WriteDone(w, Done, DoneError, 0, 0)
            Return
        End Try
        WriteToken(w, LoginAck, Sub(b)
                                    b.Write(New Byte() {1, &H74, 0, 0, 4})
                                    WriteBVarchar(b, "SQL Server stand-in")
                                    b.Write(New Byte() {16, 0, &H3, &HE8})
                                End Sub)
        WriteToken(w, EnvChange, Sub(b)
                                     b.Write(CByte(1))
                                     WriteBVarchar(b, database)
                                     WriteBVarchar(b, "")
                                 End Sub)
        ' SqlClient needs a default collation to send varchar parameters.
        WriteToken(w, EnvChange, Sub(b)
                                     b.Write(New Byte() {7, 5})
                                     b.Write(TdsType.DefaultCollation)
                                     b.Write(CByte(0))
                                 End Sub)
        WriteDone(w, Done, 0, 0, 0)
    End Sub

    Private Shared Function LoginBytes(ByVal m As Byte(), ByVal At As Integer) As Byte()
        Return m.Skip(BitConverter.ToUInt16(m, At)).Take(BitConverter.ToUInt16(m, At + 2) * 2).ToArray()
    End Function

    Private Shared Function LoginField(ByVal m As Byte(), ByVal At As Integer) As String
        Return Encoding.Unicode.GetString(LoginBytes(m, At))
    End Function

    ''' <summary>Runs the batch's text on MariaDB and sends back its result sets and row count.</summary>
    Private Sub RunBatch(ByVal m As Byte(), ByVal w As BinaryWriter)
        ' The text follows the ALL_HEADERS block, whose first four bytes give its length.
        Dim text As String = Encoding.Unicode.GetString(m, BitConverter.ToInt32(m, 0), m.Length - BitConverter.ToInt32(m, 0))
        ' SqlClient wraps FillSchema's query in SET FMTONLY and SET NO_BROWSETABLE, which MariaDB
        ' lacks: they are taken out, and FMTONLY ON sends the columns without rows.
        Dim schemaOnly As Boolean = Regex.IsMatch(text, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "\s*SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", " ", RegexOptions.IgnoreCase)
        Dim affected As Integer = -1
        If text.Trim().Length > 0 Then
            Using cmd As New MySqlCommand(text, Db), reader As MySqlDataReader = cmd.ExecuteReader()
                WriteResults(w, reader, schemaOnly, Done)
                reader.Close()
                affected = reader.RecordsAffected
            End Using
        End If
        WriteDone(w, Done, If(affected >= 0, DoneCount, 0US), 0, affected)
    End Sub

    ''' <summary>Calls the MariaDB procedure of the RPC's name and sends back its results and output values.</summary>
    Private Sub RunProcedure(ByVal m As Byte(), ByVal w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(m))
        r.BaseStream.Position = BitConverter.ToInt32(m, 0)
        Dim nameLength As Integer = r.ReadUInt16()
        If nameLength = &HFFFF Then Throw New NotSupportedException("Procedures called by number, such as sp_executesql, are not supported by the SQL Server stand-in.")
        Dim names As New List(Of String), types As New List(Of TdsType), affected As Integer
        Using cmd As New MySqlCommand(Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)), Db) With {.CommandType = CommandType.StoredProcedure}
            r.ReadUInt16() ' option flags
            While r.BaseStream.Position < m.Length
                names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
                Dim output As Boolean = (r.ReadByte() And 1) = 1
                types.Add(TdsType.ReadInfo(r))
                cmd.Parameters.Add(New MySqlParameter(names.Last().TrimStart("@"c), types.Last().ReadValue(r)) With {.Direction = If(output, ParameterDirection.Output, ParameterDirection.Input)})
            End While
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                WriteResults(w, reader, False, DoneInProc)
                reader.Close()
                affected = reader.RecordsAffected
            End Using
            For i As Integer = 0 To names.Count - 1
                If cmd.Parameters(i).Direction <> ParameterDirection.Output Then Continue For
                w.Write(ReturnValue)
                w.Write(CUShort(i))
                WriteBVarchar(w, names(i))
                w.Write(CByte(1)) ' output
                w.Write(0) ' user type
                w.Write(CUShort(1)) ' flags: nullable
                types(i).WriteInfo(w)
                types(i).WriteValue(w, cmd.Parameters(i).Value)
            Next
        End Using
        WriteDone(w, DoneProc, If(affected >= 0, DoneCount, 0US), 0, affected)
    End Sub

    ''' <summary>Each result set as COLMETADATA, its ROWs and a DONE token with its row count.</summary>
    Private Shared Sub WriteResults(ByVal w As BinaryWriter, ByVal reader As MySqlDataReader, ByVal SchemaOnly As Boolean, ByVal DoneToken As Byte)
        Do
            If reader.FieldCount = 0 Then Continue Do
            Dim schema As DataTable = reader.GetSchemaTable()
            Dim types(reader.FieldCount - 1) As TdsType
            w.Write(ColMetadata)
            w.Write(CUShort(types.Length))
            For i As Integer = 0 To types.Length - 1
                types(i) = TdsType.ForColumn(reader.GetFieldType(i), reader.GetDataTypeName(i), schema.Rows(i))
                w.Write(0) ' user type
                w.Write(CUShort(1)) ' flags: nullable
                types(i).WriteInfo(w)
                WriteBVarchar(w, reader.GetName(i))
            Next
            Dim rows As Long = 0
            While Not SchemaOnly AndAlso reader.Read()
                w.Write(RowToken)
                For i As Integer = 0 To types.Length - 1
                    types(i).WriteValue(w, reader.GetValue(i))
                Next
                rows += 1
            End While
            WriteDone(w, DoneToken, DoneMore Or DoneCount, SelectCommand, rows)
        Loop While reader.NextResult()
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal Token As Byte, ByVal Status As UShort, ByVal CurrentCommand As UShort, ByVal RowCount As Long)
        w.Write(Token)
        w.Write(Status)
        w.Write(CurrentCommand)
        w.Write(RowCount)
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal Number As Integer, ByVal Message As String, ByVal Severity As Byte)
        WriteToken(w, ErrorToken, Sub(b)
                                      b.Write(Number)
                                      b.Write(CByte(1)) ' state
                                      b.Write(Severity)
                                      b.Write(CUShort(Message.Length))
                                      b.Write(Encoding.Unicode.GetBytes(Message))
                                      WriteBVarchar(b, "SQL Server stand-in")
                                      WriteBVarchar(b, "")
                                      b.Write(0) ' line number
                                  End Sub)
    End Sub

    ''' <summary>A token whose body is preceded by its length.</summary>
    Private Shared Sub WriteToken(ByVal w As BinaryWriter, ByVal Token As Byte, ByVal WriteBody As Action(Of BinaryWriter))
        Dim body As New MemoryStream()
        WriteBody(New BinaryWriter(body))
        w.Write(Token)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    Private Shared Sub WriteBVarchar(ByVal w As BinaryWriter, ByVal Text As String)
        w.Write(CByte(Text.Length))
        w.Write(Encoding.Unicode.GetBytes(Text))
    End Sub
End Class
