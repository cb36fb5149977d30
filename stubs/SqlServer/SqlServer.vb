' Stand-in for SQL Server (none can be had here): a small TDS 7.4 server that answers prelogin, login
' and SQL batches, running each batch's SQL on an in-memory SQLite database that it fills at start
' from a script. Result sets go back as NVARCHAR columns; a SQLite error goes back as a TDS error.
' Usage: mono SqlServer.exe <port> <script.sql>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServer
    Private mDb As SqliteConnection

    Sub Main(args As String())
        mDb = New SqliteConnection("Data Source=:memory:")
        mDb.Open()
        Using cmd As New SqliteCommand(File.ReadAllText(args(1)), mDb)
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on port " & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    '接続ごとにメッセージを処理する（クライアントが閉じるまで）
    Private Sub Serve(client As TcpClient)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Dim msgType As Byte
            Dim msg As Byte() = ReadMessage(s, msgType)
            Do While msg IsNot Nothing
                ' Only prelogin, login and SQL batch messages are answered; any other type, such
                ' as an RPC call for a parameterized query, gets no reply, unlike SQL Server,
                ' which answers it.
                Select Case msgType
                    Case &H12 'PRELOGIN: VERSION, ENCRYPTION (not supported)
                        Send(s, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2})
                    Case &H10 'LOGIN7
                        ' Every login is acknowledged without checking the user or password,
                        ' unlike SQL Server, which rejects bad credentials.
                        Send(s, LoginAck())
                    Case &H1 'SQL batch, after ALL_HEADERS
                        Dim headersLength As Integer = BitConverter.ToInt32(msg, 0)
                        Send(s, Batch(Encoding.Unicode.GetString(msg, headersLength, msg.Length - headersLength)))
                End Select
                msg = ReadMessage(s, msgType)
            Loop
        End Using
    End Sub

    Private Function ReadMessage(s As Stream, ByRef msgType As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(s, header) Then Return Nothing
            msgType = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(s, data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Function ReadFull(s As Stream, buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        Do While offset < buffer.Length
            Dim n As Integer = s.Read(buffer, offset, buffer.Length - offset)
            If n = 0 Then Return False
            offset += n
        Loop
        Return True
    End Function

    '応答（種別0x04）をパケットに分けて送る
    Private Sub Send(s As Stream, payload As Byte())
        Const MAX_DATA As Integer = 4088
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(MAX_DATA, payload.Length - offset)
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(offset + n = payload.Length, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(payload, offset, packet, 8, n)
            s.Write(packet, 0, packet.Length)
            offset += n
            packetId += 1
        Loop While offset < payload.Length
    End Sub

    Private Function LoginAck() As Byte()
        Const PROGRAM As String = "SqlServer stand-in"
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + PROGRAM.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(w, PROGRAM)
        w.Write(New Byte() {1, 0, 0, 0})
        WriteDone(w, 0, 0)
        Return ms.ToArray()
    End Function

    Private Function Batch(sql As String) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        SyncLock mDb
            Try
                ' The SQL runs on SQLite, so it follows SQLite's dialect and error messages rather
                ' than SQL Server's.
                Using cmd As New SqliteCommand(sql, mDb), r As SqliteDataReader = cmd.ExecuteReader()
                    Dim rows As Long = r.RecordsAffected
                    If r.FieldCount > 0 Then
                        rows = 0
                        w.Write(CByte(&H81))
                        w.Write(CUShort(r.FieldCount))
                        For i As Integer = 0 To r.FieldCount - 1
                            w.Write(0)
                            w.Write(CUShort(1))
                            ' Every column is described as NVARCHAR(4000) and every value is sent
                            ' as text, unlike SQL Server, which sends each column's own type.
                            w.Write(CByte(&HE7))
                            w.Write(CUShort(8000))
                            w.Write(New Byte() {9, 4, &HD0, 0, &H34})
                            WriteBVarChar(w, r.GetName(i))
                        Next
                        Do While r.Read()
                            rows += 1
                            w.Write(CByte(&HD1))
                            For i As Integer = 0 To r.FieldCount - 1
                                If r.IsDBNull(i) Then
                                    w.Write(CUShort(&HFFFF))
                                Else
                                    Dim value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(r.GetValue(i)))
                                    w.Write(CUShort(value.Length))
                                    w.Write(value)
                                End If
                            Next
                        Loop
                    End If
                    WriteDone(w, &H10, rows)
                End Using
            Catch ex As Exception
                ms = New MemoryStream()
                w = New BinaryWriter(ms)
                Dim message As String = ex.Message
                w.Write(CByte(&HAA))
                w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4))
                ' Every error carries number 50000 and severity 16, unlike SQL Server, which sends
                ' the actual error number.
                w.Write(50000)
                w.Write(CByte(1))
                w.Write(CByte(16))
                w.Write(CUShort(message.Length))
                w.Write(Encoding.Unicode.GetBytes(message))
                w.Write(CByte(0))
                w.Write(CByte(0))
                w.Write(0)
                WriteDone(w, 2, 0)
            End Try
        End SyncLock
        Return ms.ToArray()
    End Function

    Private Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteDone(w As BinaryWriter, status As Integer, rows As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(&HC1))
        w.Write(rows)
    End Sub
End Module
