' Stand-in for SQL Server, for tests and the example only: it answers the server side of TDS 7.4 on
' 127.0.0.1 for what LibDBCommon's SqlClient calls send (login, SQL batches, stored procedures and
' sp_executesql) and hands every statement to MariaDB through MySqlConnector. No TLS, no MARS.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main()
        Dim port As Integer = Integer.Parse(ConfigurationManager.AppSettings("Port"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(AddressOf New TdsSession(client).Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module

''' <summary>A column or parameter type as TDS describes it (TYPE_INFO).</summary>
Class TdsType
    Public Code As Byte
    Public Size As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte() = TdsSession.Latin1Collation
End Class

''' <summary>One client connection, with its own MariaDB connection.</summary>
Class TdsSession

    Public Shared ReadOnly Latin1Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const INTN As Byte = &H26, FLTN As Byte = &H6D, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C, BITN As Byte = &H68
    Private Const TEXT As Byte = &H23, BIGVARCHR As Byte = &HA7, BIGCHAR As Byte = &HAF, NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF, XML As Byte = &HF1
    Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As Short = &H1, DONE_ERROR As Short = &H2, DONE_COUNT As Short = &H10, DONE_ATTN As Short = &H20
    Private Const SELECT_CMD As Short = &HC1
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private Db As MySqlConnection
    Private PacketSize As Integer = 4096

    Public Sub New(client As TcpClient)
        Me.Client = client
        Net = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Dim w As New BinaryWriter(New MemoryStream)
                Dim loginPacketSize As Integer = -1
                Select Case type
                    Case &H12 : Prelogin(w)
                    Case &H10 : loginPacketSize = Login(New BinaryReader(New MemoryStream(message)), w)
                    Case &H1 : Batch(message, w)
                    Case &H3 : Rpc(New BinaryReader(New MemoryStream(message)), w)
                    ' SQL Server aborts the running request on an attention. This stub only
                    ' acknowledges it with a DONE carrying the attention bit. Messages are handled
                    ' one at a time, so the targeted request has already finished by then.
                    Case &H6 : WriteDone(w, DONE, DONE_ATTN, 0, 0)
                    ' SqlClient sends a transaction manager request for BeginTransaction. It lands
                    ' here and gets error 50000, so SqlTransaction does not work against this
                    ' stub, whereas SQL Server starts the transaction.
                    Case Else : WriteError(w, 50000, "TDS packet type " & type & " is not supported by the stand-in") : WriteDone(w, DONE, DONE_ERROR, 0, 0)
                End Select
                Send(w)
                If loginPacketSize = 0 Then Exit Do
                If loginPacketSize > 0 Then PacketSize = loginPacketSize
            Loop
        Catch ex As IOException
        Finally
            If Db IsNot Nothing Then Db.Dispose()
            Client.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the end of one message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            message.Write(ReadExactly(header(2) * 256 + header(3) - 8), 0, header(2) * 256 + header(3) - 8)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = Net.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends the tokens written to w as one tabular-result message, split into packets.</summary>
    Private Sub Send(w As BinaryWriter)
        Dim data As Byte() = CType(w.BaseStream, MemoryStream).ToArray()
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + n = data.Length
            Dim packet(n + 7) As Byte
            packet(0) = &H4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = id
            Array.Copy(data, offset, packet, 8, n)
            Net.Write(packet, 0, packet.Length)
            offset += n
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub Prelogin(w As BinaryWriter)
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID and MARS, then their data.
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            w.Write(CByte(i))
            w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And &HFF))
            w.Write(CByte(0)) : w.Write(CByte(lengths(i)))
            offset += lengths(i)
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {15, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    ''' <summary>Writes the login's answer; returns the packet size the client asked for, or 0 when MariaDB refused.</summary>
    Private Function Login(r As BinaryReader, w As BinaryWriter) As Integer
        r.BaseStream.Position = 8
        ' Only the packet size and the database name are read from the login. The user name and
        ' password the client sent are ignored, and MariaDB is reached with the account in the
        ' MariaDb setting, so logins that SQL Server would check and possibly refuse succeed here.
        Dim requestedSize As Integer = r.ReadInt32()
        Dim database As String = ReadLoginString(r, 68)
        Dim settings As New MySqlConnectionStringBuilder(ConfigurationManager.AppSettings("MariaDb"))
        If database <> "" Then settings.Database = database
        Try
            Db = New MySqlConnection(settings.ConnectionString)
            Db.Open()
        Catch ex As MySqlException
            WriteError(w, 18456, "Login failed: " & ex.Message)
            WriteDone(w, DONE, DONE_ERROR, 0, 0)
            Return 0
        End Try
        WriteToken(w, &HE3, Sub(b)
                                b.Write(CByte(1)) : WriteBVarChar(b, settings.Database) : WriteBVarChar(b, "")
                            End Sub)
        WriteToken(w, &HE3, Sub(b)
                                b.Write(CByte(7)) : b.Write(CByte(5)) : b.Write(Latin1Collation) : b.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HE3, Sub(b)
                                b.Write(CByte(4)) : WriteBVarChar(b, requestedSize.ToString()) : WriteBVarChar(b, PacketSize.ToString())
                            End Sub)
        WriteToken(w, &HAD, Sub(b)
                                b.Write(CByte(1)) : b.Write(New Byte() {&H74, 0, 0, 4})
                                WriteBVarChar(b, "SQL Server stand-in") : b.Write(New Byte() {15, 0, 0, 0})
                            End Sub)
        WriteDone(w, DONE, 0, 0, 0)
        Return requestedSize
    End Function

    Private Shared Function ReadLoginString(r As BinaryReader, at As Integer) As String
        r.BaseStream.Position = at
        Dim offset As Integer = r.ReadUInt16()
        Dim length As Integer = r.ReadUInt16()
        r.BaseStream.Position = offset
        Return Encoding.Unicode.GetString(r.ReadBytes(length * 2))
    End Function

    Private Sub Batch(message As Byte(), w As BinaryWriter)
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        Dim cmd As New MySqlCommand(Encoding.Unicode.GetString(message, headers, message.Length - headers), Db)
        Dim affected As Integer
        If Execute(cmd, w, DONE, affected) Then
            WriteDone(w, DONE, If(affected >= 0, DONE_COUNT, 0S), 0, affected)
        End If
    End Sub

    ''' <summary>A stored procedure by name, or sp_executesql (proc id 10) with its statement and parameters.</summary>
    Private Sub Rpc(r As BinaryReader, w As BinaryWriter)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procId As Integer = 0
        Dim procName As String = Nothing
        If nameLength = &HFFFF Then procId = r.ReadUInt16() Else procName = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        r.ReadUInt16()
        Dim cmd As New MySqlCommand With {.Connection = Db}
        Dim outputs As New List(Of Tuple(Of Integer, MySqlParameter, TdsType))
        Dim ordinal As Integer = 0
        Try
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                Dim isOutput As Boolean = (r.ReadByte() And 1) = 1
                Dim type As TdsType = ReadTypeInfo(r)
                Dim value As Object = ReadValue(r, type)
                If procId = 10 AndAlso ordinal = 0 Then
                    cmd.CommandText = CStr(value)
                ElseIf procId <> 10 OrElse ordinal > 1 Then
                    Dim param As MySqlParameter = cmd.Parameters.AddWithValue(name, value)
                    If isOutput Then
                        param.Direction = ParameterDirection.InputOutput
                        outputs.Add(Tuple.Create(ordinal, param, type))
                    End If
                End If
                ordinal += 1
            End While
            If procId = 0 Then
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = procName
            ElseIf procId <> 10 Then
                ' Any numbered system procedure other than sp_executesql is refused with error
                ' 50000, where SQL Server would run it.
                Throw New NotSupportedException("RPC proc id " & procId & " is not supported by the stand-in")
            End If
        Catch ex As NotSupportedException
            WriteError(w, 50000, ex.Message)
            WriteDone(w, DONEPROC, DONE_ERROR, 0, 0)
            Return
        End Try
        Dim affected As Integer
        If Not Execute(cmd, w, DONEINPROC, affected) Then Return
        If affected >= 0 Then WriteDone(w, DONEINPROC, DONE_MORE Or DONE_COUNT, 0, affected)
        w.Write(CByte(&H79)) : w.Write(0)
        For Each output As Tuple(Of Integer, MySqlParameter, TdsType) In outputs
            w.Write(CByte(&HAC)) : w.Write(CShort(output.Item1)) : WriteBVarChar(w, output.Item2.ParameterName)
            w.Write(CByte(1)) : w.Write(0) : w.Write(0S)
            WriteTypeInfo(w, output.Item3)
            WriteValue(w, output.Item3, output.Item2.Value)
        Next
        WriteDone(w, DONEPROC, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Runs cmd on MariaDB and writes each result set, ended by doneToken; a MariaDB error replaces
    ''' all that was written with an ERROR token, and returns False.
    ''' </summary>
    Private Function Execute(cmd As MySqlCommand, w As BinaryWriter, doneToken As Byte, ByRef affected As Integer) As Boolean
        Try
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then WriteResult(reader, w, doneToken)
                Loop While reader.NextResult()
                affected = reader.RecordsAffected
            End Using
            Return True
        Catch ex As MySqlException
            ' SQL Server still sends the result sets of statements that ran before a failing one.
            ' This stub discards everything already written for the request, so the client sees
            ' only the error.
            w.BaseStream.SetLength(0)
            WriteError(w, ex.Number, ex.Message)
            WriteDone(w, If(doneToken = DONE, DONE, DONEPROC), DONE_ERROR, 0, 0)
            Return False
        End Try
    End Function

    Private Sub WriteResult(reader As MySqlDataReader, w As BinaryWriter, doneToken As Byte)
        Dim schema As DataTable = reader.GetSchemaTable()
        Dim types(reader.FieldCount - 1) As TdsType
        w.Write(CByte(&H81)) : w.Write(CShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Select Case Type.GetTypeCode(reader.GetFieldType(i))
                ' Small integer types all go out as a 4-byte int and UInt32 as bigint. The client
                ' therefore reads Int32 where SQL Server would give Byte or Int16 for tinyint and
                ' smallint.
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    types(i) = New TdsType With {.Code = INTN, .Size = 4}
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    types(i) = New TdsType With {.Code = INTN, .Size = 8}
                Case TypeCode.Single, TypeCode.Double
                    types(i) = New TdsType With {.Code = FLTN, .Size = 8}
                Case TypeCode.Decimal
                    ' Precision is always declared as 38, not the column's own precision as SQL
                    ' Server reports it.
                    types(i) = New TdsType With {.Code = DECIMALN, .Size = 17, .Precision = 38, .Scale = CByte(schema.Rows(i)("NumericScale"))}
                Case Else
                    ' Dates, booleans, binary data and strings all go out as nvarchar(max) text
                    ' made by Convert.ToString, where SQL Server would send each column's own
                    ' type.
                    types(i) = New TdsType With {.Code = NVARCHAR, .Size = &HFFFF}
            End Select
            w.Write(0) : w.Write(CShort(1))
            WriteTypeInfo(w, types(i))
            WriteBVarChar(w, reader.GetName(i))
        Next
        Dim rows As Integer = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                WriteValue(w, types(i), reader.GetValue(i))
            Next
            rows += 1
        End While
        WriteDone(w, doneToken, DONE_MORE Or DONE_COUNT, SELECT_CMD, rows)
    End Sub

    Private Shared Function ReadTypeInfo(r As BinaryReader) As TdsType
        Dim type As New TdsType With {.Code = r.ReadByte()}
        Select Case type.Code
            Case INTN, FLTN, BITN
                type.Size = r.ReadByte()
            Case DECIMALN, NUMERICN
                type.Size = r.ReadByte() : type.Precision = r.ReadByte() : type.Scale = r.ReadByte()
            Case BIGVARCHR, BIGCHAR, NVARCHAR, NCHAR
                type.Size = r.ReadUInt16() : type.Collation = r.ReadBytes(5)
            Case TEXT
                type.Size = r.ReadInt32() : type.Collation = r.ReadBytes(5)
            Case XML
                If r.ReadByte() <> 0 Then Throw New NotSupportedException("XML schema collections are not supported by the stand-in")
            Case Else
                ' Parameters of other types, such as datetime, money, uniqueidentifier or
                ' varbinary, end the RPC with error 50000 through Rpc's catch, while SQL Server
                ' accepts them.
                Throw New NotSupportedException("TDS type 0x" & type.Code.ToString("X2") & " is not supported by the stand-in")
        End Select
        Return type
    End Function

    Private Shared Function ReadValue(r As BinaryReader, type As TdsType) As Object
        Select Case type.Code
            Case INTN, FLTN, BITN
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return r.ReadByte()
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return If(type.Code = FLTN, CObj(r.ReadSingle()), r.ReadInt32())
                    Case Else : Return If(type.Code = FLTN, CObj(r.ReadDouble()), r.ReadInt64())
                End Select
            Case DECIMALN, NUMERICN
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim bits(15) As Byte
                r.Read(bits, 0, length - 1)
                Return New Decimal(BitConverter.ToInt32(bits, 0), BitConverter.ToInt32(bits, 4), BitConverter.ToInt32(bits, 8), Not positive, type.Scale)
            Case Else
                Dim bytes As Byte()
                If type.Code = XML OrElse type.Size = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim plp As New MemoryStream
                    Dim chunk As Integer = r.ReadInt32()
                    While chunk > 0
                        plp.Write(r.ReadBytes(chunk), 0, chunk)
                        chunk = r.ReadInt32()
                    End While
                    bytes = plp.ToArray()
                ElseIf type.Code = TEXT Then
                    Dim length As Integer = r.ReadInt32()
                    If length = -1 Then Return DBNull.Value
                    bytes = r.ReadBytes(length)
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    bytes = r.ReadBytes(length)
                End If
                If type.Code = BIGVARCHR OrElse type.Code = BIGCHAR OrElse type.Code = TEXT Then Return Ansi.GetString(bytes)
                Return Encoding.Unicode.GetString(bytes).TrimStart(ChrW(&HFEFF))
        End Select
    End Function

    Private Shared Sub WriteTypeInfo(w As BinaryWriter, type As TdsType)
        w.Write(type.Code)
        Select Case type.Code
            Case INTN, FLTN, BITN
                w.Write(CByte(type.Size))
            Case DECIMALN, NUMERICN
                w.Write(CByte(type.Size)) : w.Write(type.Precision) : w.Write(type.Scale)
            Case XML
                w.Write(CByte(0))
            Case Else
                w.Write(CUShort(type.Size)) : w.Write(type.Collation)
        End Select
    End Sub

    Private Shared Sub WriteValue(w As BinaryWriter, type As TdsType, value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case type.Code
            Case INTN, FLTN, BITN
                w.Write(CByte(If(isNull, 0, type.Size)))
                If isNull Then Return
                Select Case type.Size
                    Case 1 : w.Write(Convert.ToByte(value))
                    Case 2 : w.Write(Convert.ToInt16(value))
                    Case 4 : If type.Code = FLTN Then w.Write(Convert.ToSingle(value)) Else w.Write(Convert.ToInt32(value))
                    Case Else : If type.Code = FLTN Then w.Write(Convert.ToDouble(value)) Else w.Write(Convert.ToInt64(value))
                End Select
            Case DECIMALN, NUMERICN
                If isNull Then w.Write(CByte(0)) : Return
                Dim scaled As Decimal = Decimal.Round(Convert.ToDecimal(value), type.Scale)
                For i As Integer = 1 To type.Scale
                    scaled *= 10D
                Next
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(scaled))
                Dim length As Integer = type.Size
                Dim bytes(15) As Byte
                For i As Integer = 0 To 2
                    BitConverter.GetBytes(bits(i)).CopyTo(bytes, i * 4)
                Next
                w.Write(CByte(length)) : w.Write(CByte(If(scaled < 0, 0, 1))) : w.Write(bytes, 0, length - 1)
            Case Else
                Dim text As String = If(isNull, Nothing, Convert.ToString(value))
                Dim bytes As Byte() = Nothing
                If Not isNull Then bytes = If(type.Code = BIGVARCHR OrElse type.Code = BIGCHAR, Ansi.GetBytes(text), Encoding.Unicode.GetBytes(text))
                If type.Code = XML OrElse type.Size = &HFFFF Then
                    If isNull Then w.Write(ULong.MaxValue) : Return
                    w.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                    w.Write(0)
                ElseIf isNull Then
                    w.Write(UShort.MaxValue)
                Else
                    w.Write(CUShort(bytes.Length)) : w.Write(bytes)
                End If
        End Select
    End Sub

    Private Shared Sub WriteToken(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim b As New BinaryWriter(New MemoryStream)
        body(b)
        w.Write(token) : w.Write(CUShort(b.BaseStream.Length))
        w.Write(CType(b.BaseStream, MemoryStream).ToArray())
    End Sub

    Private Shared Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, number As Integer, message As String)
        WriteToken(w, &HAA, Sub(b)
                                ' Every error goes out with state 1, class 16 and a fixed server
                                ' name, and statement errors carry MariaDB's error number. SQL
                                ' Server sends its own numbers and severities.
                                b.Write(number) : b.Write(CByte(1)) : b.Write(CByte(16))
                                b.Write(CUShort(message.Length)) : b.Write(Encoding.Unicode.GetBytes(message))
                                WriteBVarChar(b, "stand-in") : WriteBVarChar(b, "") : b.Write(1)
                            End Sub)
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, token As Byte, status As Short, curCmd As Short, count As Long)
        w.Write(token) : w.Write(status) : w.Write(curCmd) : w.Write(count)
    End Sub

End Class
