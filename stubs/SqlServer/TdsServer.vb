' Stand-in for SQL Server, for the SQL Server branch of FENTEDOR.DataBase: no SQL Server runs on
' these machines. It listens on 127.0.0.1 and speaks only as much of TDS 7.4 (MS-TDS) as
' System.Data.SqlClient needs for what the project sends, and hands each statement to SQLite.
' Usage: SqlServer.exe <port> <database file>
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Public Module TdsServer

    Public Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), args(1))
            Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

End Module

Public Class TdsSession
    Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As UShort = 1, DONE_ERROR As UShort = 2, DONE_COUNT As UShort = &H10
    ' the server's collation: Latin1_General_CI_AS, code page 1252
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _db As SQLiteConnection
    Private _out As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
    Private _transactionId As Long

    Public Sub New(client As TcpClient, file As String)
        _client = client
        _stream = client.GetStream()
        _db = New SQLiteConnection("Data Source=" & file & ";Version=3")
        _db.Open()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
                Try
                    Select Case type
                        Case &H12 ' PRELOGIN: version, then encryption not supported
                            ' Real SQL Server can negotiate TLS encryption during PRELOGIN. This
                            ' stub always answers that encryption is not supported, so every
                            ' session here runs unencrypted.
                            _out.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is taken
                            Token(&HAD, Sub(w)
                                            w.Write(CByte(1))
                                            w.Write(New Byte() {&H74, 0, 0, 4})
                                            WriteBVarchar(w, "SQLite stand-in")
                                            w.Write(New Byte() {16, 0, 0, 0})
                                        End Sub)
                            Token(&HE3, Sub(w)
                                            w.Write(CByte(7))
                                            w.Write(CByte(Collation.Length))
                                            w.Write(Collation)
                                            w.Write(CByte(0))
                                        End Sub)
                            WriteDone(DONE, 0, 0)
                        Case &H1 ' SQL batch
                            SkipHeaders(r)
                            Execute(Encoding.Unicode.GetString(r.ReadBytes(message.Length)), Nothing, DONE)
                        Case &H3 ' RPC
                            SkipHeaders(r)
                            Rpc(r)
                        Case &HE ' transaction manager request
                            SkipHeaders(r)
                            TransactionRequest(r.ReadUInt16())
                        Case &H6 ' attention
                            ' Real SQL Server answers an attention by cancelling the batch that is
                            ' running. This stub reads no new request until the previous one is
                            ' fully answered, so there is never anything to cancel; it only
                            ' returns a DONE token with the attention flag set.
                            WriteDone(DONE, &H20, 0)
                    End Select
                Catch ex As Exception
                    ' a failed statement, or a request that this stand-in can't serve, is answered with its error
                    _out = New BinaryWriter(New MemoryStream(), Encoding.Unicode)
                    WriteError(ex.Message)
                    WriteDone(DONE, DONE_ERROR, 0)
                End Try
                Send()
            Loop
        Catch ex As IOException
            ' the client has gone, or the process is ending
        Finally
            _db.Dispose()
            _client.Close()
        End Try
    End Sub

    ' Reads the packets of one message; Nothing when the client has gone.
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim filled = 0
        While filled < buffer.Length
            Dim n = _stream.Read(buffer, filled, buffer.Length - filled)
            If n = 0 Then Return False
            filled += n
        End While
        Return True
    End Function

    ' Sends what was written as one reply, in packets of at most 4096 bytes.
    Private Sub Send()
        Dim data = CType(_out.BaseStream, MemoryStream).ToArray()
        _out = New BinaryWriter(New MemoryStream(), Encoding.Unicode)
        Dim offset = 0, packetId = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            Dim length = size + 8
            ' The two header bytes after the length carry the session id (SPID). Real SQL Server
            ' fills them in, but this stub always sends zero.
            _stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And 255), 0, 0, CByte(packetId And 255), 0}, 0, 8)
            _stream.Write(data, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = data.Length
    End Sub

    Private Shared Sub SkipHeaders(r As BinaryReader)
        r.ReadBytes(r.ReadInt32() - 4)
    End Sub

    ' sp_executesql: the statement, the parameter declarations, then the parameters.
    Private Sub Rpc(r As BinaryReader)
        Dim nameLength = r.ReadUInt16()
        Dim name = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", ""), New String(r.ReadChars(nameLength)))
        r.ReadUInt16()
        Dim values As New List(Of SQLiteParameter)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim paramName = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            values.Add(New SQLiteParameter(paramName, ReadValue(r)))
        End While
        If Not name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count < 1 Then
            Throw New NotSupportedException("Only sp_executesql is served by this stand-in, not " & name)
        End If
        Execute(CStr(values(0).Value), values.Skip(2), DONEPROC)
    End Sub

    ' Reads a parameter's TYPE_INFO and value.
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                r.ReadByte()
                Dim b = r.ReadBytes(r.ReadByte())
                Select Case True
                    Case b.Length = 0 : Return DBNull.Value
                    Case type = &H68 : Return b(0) <> 0
                    Case type = &H6D AndAlso b.Length = 4 : Return BitConverter.ToSingle(b, 0)
                    Case type = &H6D : Return BitConverter.ToDouble(b, 0)
                    Case b.Length = 1 : Return b(0)
                    Case b.Length = 2 : Return BitConverter.ToInt16(b, 0)
                    Case b.Length = 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &HE7, &HEF, &HA5 ' NVARCHAR, NCHAR, BIGVARBINARY
                Dim maxLength = r.ReadUInt16()
                If type <> &HA5 Then r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim length = r.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                Return If(type = &HA5, CObj(data), Encoding.Unicode.GetString(data))
            Case &H63 ' NTEXT
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length = r.ReadInt32()
                Return If(length = -1, CObj(DBNull.Value), Encoding.Unicode.GetString(r.ReadBytes(length)))
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not served by this stand-in")
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    Private Sub TransactionRequest(request As UShort)
        Dim envType As Byte, sql As String
        Select Case request
            Case 5 : envType = 8 : sql = "BEGIN"
            Case 7 : envType = 9 : sql = "COMMIT"
            Case 8 : envType = 10 : sql = "ROLLBACK"
            Case Else : Throw New NotSupportedException("Transaction request " & request & " is not served by this stand-in")
        End Select
        Using cmd As New SQLiteCommand(sql, _db)
            cmd.ExecuteNonQuery()
        End Using
        If request = 5 Then _transactionId += 1
        Token(&HE3, Sub(w)
                        w.Write(envType)
                        ' a begin gives the new transaction, a commit or rollback the one it ends
                        If request <> 5 Then w.Write(CByte(0))
                        w.Write(CByte(8))
                        w.Write(_transactionId)
                        If request = 5 Then w.Write(CByte(0))
                    End Sub)
        WriteDone(DONE, 0, 0)
    End Sub

    ' Runs a batch or an sp_executesql statement on SQLite and writes its results.
    Private Sub Execute(sql As String, parameters As IEnumerable(Of SQLiteParameter), doneToken As Byte)
        Dim formatOnly = Regex.IsMatch(sql, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        Dim browse = Regex.IsMatch(sql, "SET\s+NO_BROWSETABLE\s+ON", RegexOptions.IgnoreCase)
        ' With SET FMTONLY ON, real SQL Server returns column metadata without running the
        ' statement. This stub strips the SET and still runs the statement on SQLite: any change
        ' the statement makes takes effect, and only the rows are left out of the reply.
        sql = Regex.Replace(sql, "SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase).Trim()
        ' SQL Server's row limit, Select TOP n ..., is SQLite's Limit n
        sql = Regex.Replace(sql, "^Select\s+TOP\s+(\d+)\s+(.*)$", "Select $2 Limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Using cmd As New SQLiteCommand(sql, _db)
            If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters.ToArray())
            Using reader = cmd.ExecuteReader(If(browse, CommandBehavior.KeyInfo, CommandBehavior.Default))
                Do
                    If reader.FieldCount > 0 Then
                        Dim rows = WriteResult(reader, formatOnly, browse)
                        WriteDone(If(doneToken = DONE, DONE, DONEINPROC), DONE_MORE Or DONE_COUNT, rows, &HC1)
                    End If
                Loop While reader.NextResult()
                WriteDone(doneToken, If(reader.RecordsAffected >= 0, DONE_COUNT, 0US), Math.Max(0, reader.RecordsAffected))
            End Using
        End Using
    End Sub

    ' COLMETADATA, in browse mode TABNAME and COLINFO, then the rows; returns how many rows.
    Private Function WriteResult(reader As SQLiteDataReader, formatOnly As Boolean, browse As Boolean) As Integer
        Dim count = reader.FieldCount
        Dim schema = If(browse, reader.GetSchemaTable(), Nothing)
        Dim types(count - 1) As Byte
        _out.Write(CByte(&H81))
        _out.Write(CUShort(count))
        For i = 0 To count - 1
            ' Real SQL Server describes each column by its declared type. This stub widens every
            ' integer or boolean column to an 8-byte INTN and every floating or decimal column to
            ' an 8-byte FLTN. It sends any other column as NVARCHAR(max), or as VARBINARY(max)
            ' when SQLite gives a byte array, so the client sees these types and not the table's
            ' declared ones.
            Select Case Type.GetTypeCode(reader.GetFieldType(i))
                Case TypeCode.Int64, TypeCode.Int32, TypeCode.Int16, TypeCode.Byte, TypeCode.Boolean : types(i) = &H26
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal : types(i) = &H6D
                Case Else : types(i) = If(reader.GetFieldType(i) Is GetType(Byte()), CByte(&HA5), CByte(&HE7))
            End Select
            _out.Write(0UI)
            ' nullable and updatable; an autoincrement column is an identity
            Dim identity = browse AndAlso CBool(schema.Rows(i)("IsAutoIncrement"))
            ' Identity is reported only in browse mode, because the IsAutoIncrement flag comes
            ' from the schema table, which is read only then.
            _out.Write(CUShort(If(identity, &H19, &H9)))
            _out.Write(types(i))
            If types(i) = &H26 OrElse types(i) = &H6D Then
                _out.Write(CByte(8))
            Else
                _out.Write(UShort.MaxValue)
                If types(i) = &HE7 Then _out.Write(Collation)
            End If
            WriteBVarchar(_out, reader.GetName(i))
        Next
        If browse Then WriteBrowseInfo(reader, schema)
        Dim rows = 0
        While Not formatOnly AndAlso reader.Read()
            rows += 1
            _out.Write(CByte(&HD1))
            For i = 0 To count - 1
                WriteValue(types(i), reader.GetValue(i))
            Next
        End While
        Return rows
    End Function

    ' TABNAME lists the base tables, COLINFO gives each column's table, key and hidden flags.
    Private Sub WriteBrowseInfo(reader As SQLiteDataReader, schema As DataTable)
        Dim tables As New List(Of String)
        For Each row As DataRow In schema.Rows
            Dim table = Convert.ToString(row("BaseTableName"))
            If table <> "" AndAlso Not tables.Contains(table) Then tables.Add(table)
        Next
        Token(&HA4, Sub(w)
                        For Each table In tables
                            w.Write(CByte(1))
                            w.Write(CUShort(table.Length))
                            w.Write(table.ToCharArray())
                        Next
                    End Sub)
        Token(&HA5, Sub(w)
                        For i = 0 To schema.Rows.Count - 1
                            Dim row = schema.Rows(i)
                            Dim tableNumber = tables.IndexOf(Convert.ToString(row("BaseTableName"))) + 1
                            Dim baseName = Convert.ToString(row("BaseColumnName"))
                            Dim status = If(tableNumber = 0, 4, 0) Or If(CBool(row("IsKey")), 8, 0) Or
                                         If(i >= reader.VisibleFieldCount, &H10, 0) Or If(baseName <> reader.GetName(i) AndAlso baseName <> "", &H20, 0)
                            w.Write(New Byte() {CByte(i + 1), CByte(tableNumber), CByte(status)})
                            If (status And &H20) <> 0 Then WriteBVarchar(w, baseName)
                        Next
                    End Sub)
    End Sub

    Private Sub WriteValue(type As Byte, value As Object)
        If type = &H26 OrElse type = &H6D Then
            If IsDBNull(value) Then
                _out.Write(CByte(0))
            Else
                _out.Write(CByte(8))
                If type = &H26 Then _out.Write(Convert.ToInt64(value)) Else _out.Write(Convert.ToDouble(value))
            End If
        ElseIf IsDBNull(value) Then
            _out.Write(UInt64.MaxValue)
        Else
            ' PLP: the whole length, one chunk, then the terminator
            Dim data = If(TypeOf value Is Byte(), CType(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value)))
            _out.Write(CULng(data.Length))
            If data.Length > 0 Then
                _out.Write(data.Length)
                _out.Write(data)
            End If
            _out.Write(0)
        End If
    End Sub

    Private Sub WriteError(message As String)
        Token(&HAA, Sub(w)
                        w.Write(50000)
                        w.Write(New Byte() {1, 16})
                        w.Write(CUShort(message.Length))
                        w.Write(message.ToCharArray())
                        WriteBVarchar(w, "")
                        WriteBVarchar(w, "")
                        w.Write(1)
                    End Sub)
    End Sub

    Private Sub WriteDone(token As Byte, status As UShort, count As Long, Optional command As UShort = 0)
        _out.Write(token)
        _out.Write(status)
        _out.Write(command)
        _out.Write(count)
    End Sub

    ' A token with a USHORT length before its body.
    Private Sub Token(type As Byte, body As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream()
        body(New BinaryWriter(buffer, Encoding.Unicode))
        _out.Write(type)
        _out.Write(CUShort(buffer.Length))
        _out.Write(buffer.ToArray())
    End Sub

    Private Shared Sub WriteBVarchar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(text.ToCharArray())
    End Sub
End Class
