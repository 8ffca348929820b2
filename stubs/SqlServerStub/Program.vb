'Stand-in for SQL Server, for trying the site where no SQL Server can be had: listens on 127.0.0.1:1433,
'speaks as much TDS as System.Data.SqlClient needs (pre-login without encryption, a login that takes any user,
'SQL batches, errors as TDS errors) and runs each batch on an in-memory SQLite database, after rewriting the
'T-SQL that the page's queries use (Top N, IsNull). At start it runs src/App_Data/schema.sql and stubs/sample-data.sql.
'Argument: the repository's root.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Module Program
    Private ReadOnly db As New SqliteConnection("Data Source=:memory:")

    Sub Main(args As String())
        db.Open()
        For Each file In {"src/App_Data/schema.sql", "stubs/sample-data.sql"}
            Using cmd As New SqliteCommand(IO.File.ReadAllText(Path.Combine(args(0), file)), db)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using stream = client.GetStream()
            Do
                Dim message As New MemoryStream, header(7) As Byte
                Do
                    If Not ReadFull(stream, header) Then Return
                    Dim body((header(2) * 256 + header(3)) - 9) As Byte
                    If Not ReadFull(stream, body) Then Return
                    message.Write(body, 0, body.Length)
                Loop Until (header(1) And 1) = 1
                Dim data = message.ToArray(), reply As New BinaryWriter(New MemoryStream)
                Select Case header(0)
                    Case &H12 'PRELOGIN: ENCRYPTION = not supported
                        reply.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
                    Case &H10 'LOGIN7
                        Dim name = Encoding.Unicode.GetBytes("SqlServerStub")
                        reply.Write(CByte(&HAD))
                        reply.Write(CUShort(10 + name.Length))
                        reply.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
                        reply.Write(name)
                        reply.Write(New Byte() {1, 0, 0, 0})
                        WriteDone(reply, 0, 0)
                    Case &H1 'SQL batch, after its ALL_HEADERS
                        Dim skip = BitConverter.ToInt32(data, 0)
                        RunBatch(Encoding.Unicode.GetString(data, skip, data.Length - skip), reply)
                    Case Else
                        ' Packet types other than pre-login, login and SQL batch get no reply
                        ' here. SQL Server does answer RPC requests, which SqlClient sends for any
                        ' command that has parameters. It also answers attention packets, so a
                        ' client that sends either of these waits here with no answer.
                        Continue Do
                End Select
                Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
            Loop
        End Using
    End Sub

    Private Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0, id As Byte = 1
        Do
            Dim size = Math.Min(4088, payload.Length - offset), length = size + 8
            Dim last As Byte = If(offset + size = payload.Length, 1, 0)
            stream.Write(New Byte() {4, last, CByte(length >> 8), CByte(length And 255), 0, 0, id, 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size : id = CByte((id + 1) And 255)
        Loop While offset < payload.Length
    End Sub

    'Rewrites the T-SQL that SQLite lacks: Select Top N ... becomes Select ... LIMIT N, IsNull( becomes IfNull(
    Private Function ToSqlite(sql As String) As String
        sql = Regex.Replace(sql, "\bIsNull\(", "IfNull(", RegexOptions.IgnoreCase)
        Dim top = Regex.Match(sql, "^\s*Select\s+Top\s+(\d+)\s", RegexOptions.IgnoreCase)
        If top.Success Then sql = "Select " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        Return sql
    End Function

    Private Sub RunBatch(sql As String, reply As BinaryWriter)
        Dim rows As New List(Of Object()), names As New List(Of String)
        Try
            SyncLock db
                Using cmd As New SqliteCommand(ToSqlite(sql), db), reader = cmd.ExecuteReader()
                    For i = 0 To reader.FieldCount - 1
                        names.Add(reader.GetName(i))
                    Next
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End SyncLock
        Catch ex As SqliteException
            Dim message = Encoding.Unicode.GetBytes(ex.Message)
            reply.Write(CByte(&HAA))
            reply.Write(CUShort(14 + message.Length))
            ' Every SQLite error is reported as error number 50000, class 16, state 1. SQL Server
            ' sends each error's own number and severity.
            reply.Write(50000)
            reply.Write(New Byte() {1, 16})
            reply.Write(CUShort(message.Length \ 2))
            reply.Write(message)
            reply.Write(New Byte() {0, 0, 1, 0, 0, 0})
            WriteDone(reply, 2, 0)
            Return
        End Try
        'A column whose values are all whole numbers goes as a bigint, any other as nvarchar
        Dim numeric = Enumerable.Range(0, names.Count).Select(Function(i) rows.All(Function(r) TypeOf r(i) Is Long OrElse TypeOf r(i) Is DBNull)).ToArray()
        If names.Count > 0 Then
            reply.Write(CByte(&H81))
            reply.Write(CUShort(names.Count))
            For i = 0 To names.Count - 1
                reply.Write(0)
                reply.Write(CUShort(9))
                reply.Write(If(numeric(i), New Byte() {&H26, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
                reply.Write(CByte(names(i).Length))
                reply.Write(Encoding.Unicode.GetBytes(names(i)))
            Next
        End If
        For Each row In rows
            reply.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                If numeric(i) Then
                    If TypeOf row(i) Is DBNull Then reply.Write(CByte(0)) Else reply.Write(CByte(8)) : reply.Write(CLng(row(i)))
                ElseIf TypeOf row(i) Is DBNull Then
                    reply.Write(&HFFFFUS)
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(row(i)))
                    reply.Write(CUShort(text.Length))
                    reply.Write(text)
                End If
            Next
        Next
        ' The count is the number of rows read, so statements that return no rows report 0. SQL
        ' Server reports the rows that an INSERT, UPDATE or DELETE affected, which ExecuteNonQuery
        ' returns.
        WriteDone(reply, &H10, rows.Count)
    End Sub

    Private Sub WriteDone(reply As BinaryWriter, status As UShort, count As Long)
        reply.Write(CByte(&HFD))
        reply.Write(status)
        reply.Write(CUShort(0))
        reply.Write(count)
    End Sub
End Module
