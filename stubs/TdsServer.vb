' Stand-in for the point-of-sale's SQL Server, for tests and the example only: it speaks enough
' TDS for System.Data.SqlClient with Encrypt=False (no TLS) and runs each SQL batch on one
' in-memory SQLite database, rewriting the T-SQL that the library sends (TOP n, ISNULL, N'').
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Any login is accepted without looking at the user or password, unlike SQL Server, which checks
''' them. The reply carries only LOGINACK and DONE, without the ENVCHANGE tokens for database,
''' packet size and collation that SQL Server sends after a login.
''' </summary>
Public Class TdsServer

    Private ReadOnly _db As SqliteConnection
    Private ReadOnly _dbLock As New Object()
    Private ReadOnly _listener As TcpListener

    Public Sub New(port As Integer, ParamArray scriptFiles As String())
        _db = New SqliteConnection("Data Source=:memory:")
        _db.Open()
        For Each f In scriptFiles
            Using cmd = _db.CreateCommand()
                cmd.CommandText = File.ReadAllText(f)
                cmd.ExecuteNonQuery()
            End Using
        Next
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Sub Start()
        _listener.Start()
        Task.Run(AddressOf AcceptLoop)
    End Sub

    Private Async Function AcceptLoop() As Task
        Do
            Dim client = Await _listener.AcceptTcpClientAsync()
            Dim t = Task.Run(Sub() Serve(client))
        Loop
    End Function

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim payload = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Select Case type
                        ' The prelogin reply is fixed and ignores the options the client sent,
                        ' where SQL Server answers according to what the client asked for.
                        Case &H12 : Send(stream, PreloginReply())
                        Case &H10 : Send(stream, LoginReply())
                        Case &H1 : Send(stream, RunBatch(BatchText(payload)))
                        Case &H6 : Send(stream, Done(&H20, 0, 0))
                        ' Only SQL batches run here. Other request types get an error reply,
                        ' including the RPC requests that SqlClient sends for a command with
                        ' parameters or a stored procedure, which SQL Server would run.
                        Case Else : Send(stream, ErrorReply("Desteklenmeyen istek tipi " & type))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Joins the packets of one message; Nothing at end of stream.
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(stream, header) Then Return Nothing
            type = header(0)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim data(length - 9) As Byte
            If Not ReadExactly(stream, data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(stream As Stream, buffer As Byte()) As Boolean
        Dim read = 0
        While read < buffer.Length
            Dim n = stream.Read(buffer, read, buffer.Length - read)
            If n = 0 Then Return False
            read += n
        End While
        Return True
    End Function

    ' Every reply is of type 4, cut into packets of at most 4096 bytes.
    Private Shared Sub Send(stream As Stream, payload As Byte())
        Const Size = 4096 - 8
        Dim offset = 0
        Dim id As Byte = 1
        Do
            Dim count = Math.Min(Size, payload.Length - offset)
            Dim last = offset + count >= payload.Length
            Dim length = count + 8
            Dim packet As New List(Of Byte) From {4, If(last, CByte(1), CByte(0)), CByte(length >> 8), CByte(length And &HFF), 0, 0, id, 0}
            packet.AddRange(payload.Skip(offset).Take(count))
            stream.Write(packet.ToArray(), 0, packet.Count)
            offset += count
            id = CByte((id + 1) Mod 256)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    Private Shared Function PreloginReply() As Byte()
        ' VERSION at 11 (6 bytes), ENCRYPTION at 17 (1 byte): 2, encryption not supported.
        Return {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 10, 0, 0, 0, 0, 0, 2}
    End Function

    Private Shared Function LoginReply() As Byte()
        Dim name = Encoding.Unicode.GetBytes("Stub SQL")
        Dim ack As New List(Of Byte) From {1, &H74, 0, 0, 4, CByte(name.Length \ 2)}
        ack.AddRange(name)
        ack.AddRange({10, 0, 0, 0})
        Dim token As New List(Of Byte) From {&HAD}
        token.AddRange(BitConverter.GetBytes(CUShort(ack.Count)))
        token.AddRange(ack)
        token.AddRange(Done(0, 0, 0))
        Return token.ToArray()
    End Function

    Private Shared Function BatchText(payload As Byte()) As String
        Dim headers = BitConverter.ToInt32(payload, 0)
        Return Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
    End Function

    Private Shared Function Done(status As UShort, curCmd As UShort, rows As Long) As Byte()
        Dim token As New List(Of Byte) From {&HFD}
        token.AddRange(BitConverter.GetBytes(status))
        token.AddRange(BitConverter.GetBytes(curCmd))
        token.AddRange(BitConverter.GetBytes(rows))
        Return token.ToArray()
    End Function

    Private Shared Function ErrorReply(message As String) As Byte()
        Dim body As New List(Of Byte)
        body.AddRange(BitConverter.GetBytes(50000))
        body.Add(1)
        body.Add(16)
        body.AddRange(BitConverter.GetBytes(CUShort(message.Length)))
        body.AddRange(Encoding.Unicode.GetBytes(message))
        body.AddRange(BVarchar("stub"))
        body.AddRange(BVarchar(""))
        body.AddRange(BitConverter.GetBytes(1))
        Dim token As New List(Of Byte) From {&HAA}
        token.AddRange(BitConverter.GetBytes(CUShort(body.Count)))
        token.AddRange(body)
        token.AddRange(Done(2, 0, 0))
        Return token.ToArray()
    End Function

    Private Shared Function BVarchar(text As String) As Byte()
        Dim bytes As New List(Of Byte) From {CByte(text.Length)}
        bytes.AddRange(Encoding.Unicode.GetBytes(text))
        Return bytes.ToArray()
    End Function

    ' T-SQL that the library sends, in SQLite's words.
    Public Shared Function ToSqlite(sql As String) As String
        Dim limit = Regex.Match(sql, "\bTOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If limit.Success Then
            sql = sql.Remove(limit.Index, limit.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & limit.Groups(1).Value
        End If
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\bN'", "'")
    End Function

    Private Function RunBatch(sql As String) As Byte()
        Try
            SyncLock _dbLock
                Using cmd = _db.CreateCommand()
                    cmd.CommandText = ToSqlite(sql)
                    Using reader = cmd.ExecuteReader()
                        If reader.FieldCount = 0 Then
                            Return Done(&H10, &HC3, Math.Max(reader.RecordsAffected, 0))
                        End If
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim values(reader.FieldCount - 1) As Object
                            reader.GetValues(values)
                            rows.Add(values)
                        End While
                        Return ResultSet(reader, rows)
                    End Using
                End Using
            End SyncLock
        Catch ex As SqliteException
            ' Every SQLite failure goes out as error number 50000, class 16, state 1, with
            ' SQLite's message, where SQL Server sends its own number and text for that fault.
            Return ErrorReply(ex.Message)
        End Try
    End Function

    ' SQLite gives no column types: a column whose values are all integers goes as INTN(8), any
    ' other as NVARCHAR.
    Private Shared Function ResultSet(reader As SqliteDataReader, rows As List(Of Object())) As Byte()
        Dim count = reader.FieldCount
        Dim isInt(count - 1) As Boolean
        Dim token As New List(Of Byte) From {&H81}
        token.AddRange(BitConverter.GetBytes(CUShort(count)))
        For c = 0 To count - 1
            Dim col = c
            isInt(c) = rows.All(Function(r) TypeOf r(col) Is Long OrElse TypeOf r(col) Is DBNull)
            token.AddRange({0, 0, 0, 0, 1, 0})
            If isInt(c) Then
                token.AddRange({&H26, 8})
            Else
                token.AddRange({&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            token.AddRange(BVarchar(reader.GetName(c)))
        Next
        For Each r In rows
            token.Add(&HD1)
            For c = 0 To count - 1
                If TypeOf r(c) Is DBNull Then
                    token.AddRange(If(isInt(c), {CByte(0)}, {CByte(&HFF), CByte(&HFF)}))
                ElseIf isInt(c) Then
                    token.Add(8)
                    token.AddRange(BitConverter.GetBytes(CLng(r(c))))
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture))
                    token.AddRange(BitConverter.GetBytes(CUShort(text.Length)))
                    token.AddRange(text)
                End If
            Next
        Next
        token.AddRange(Done(&H10, &HC1, rows.Count))
        Return token.ToArray()
    End Function

End Class
