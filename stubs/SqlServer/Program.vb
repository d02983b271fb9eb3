' Stand-in for SQL Server: a small TDS 7.4 server on 127.0.0.1 that runs the T-SQL it is sent on SQLite
' (one SQLite file per database in a data folder). Usage: SqlServer [port=1433] [datafolder=./data]
' Set SQLSTANDIN_DEBUG=1 to print each SQLite statement and each error's stack to stderr.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text

Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Engine.DataFolder = Path.GetFullPath(If(args.Length > 1, args(1), "data"))
        Directory.CreateDirectory(Engine.DataFolder)
        SQLitePCL.Batteries_V2.Init()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", data in " & Engine.DataFolder)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

''' <summary>One client connection: reads TDS messages and answers them.</summary>
Public Class Session
    ReadOnly Client As TcpClient, Net As NetworkStream
    Public Ex As Engine
    Const PacketSize = 4096

    Sub New(c As TcpClient)
        Client = c : Net = c.GetStream() : c.NoDelay = True
    End Sub

    Sub Run()
        Try
            Do
                Dim status As Byte, type As Byte
                Dim data = ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                If (status And 8) <> 0 AndAlso Ex IsNot Nothing Then Ex.Reset()
                Dim reply As Byte()
                Try
                    Select Case type
                        Case &H12 : reply = PreLogin()
                        Case &H10 : reply = Login(data)
                        Case &H1 : reply = Ex.Batch(Encoding.Unicode.GetString(data, SkipHeaders(data), data.Length - SkipHeaders(data)))
                        Case &H3 : reply = Ex.Rpc(data, SkipHeaders(data))
                        Case &HE : reply = Ex.TransactionManager(data, SkipHeaders(data))
                        Case &H6 : Dim w As New TdsWriter : w.Done(TdsWriter.DONE_ATTN, 0, 0) : reply = w.Ms.ToArray()
                        Case Else : Exit Do
                    End Select
                Catch e As Exception
                    Dim w As New TdsWriter : w.Message(50000, 16, e.Message) : w.Done(TdsWriter.DONE_ERROR, 0, 0) : reply = w.Ms.ToArray()
                End Try
                Send(reply)
            Loop
        Catch e As IOException
        Catch e As Exception
            Console.Error.WriteLine(e)
        Finally
            If Ex IsNot Nothing Then Ex.Close()
            Client.Close()
        End Try
    End Sub

    Shared Function SkipHeaders(d As Byte()) As Integer
        Return BitConverter.ToInt32(d, 0)
    End Function

    Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, hdr(7) As Byte
        Do
            If Not ReadFull(hdr) Then Return Nothing
            type = hdr(0) : status = hdr(1)
            Dim body(hdr(2) * 256 + hdr(3) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            ms.Write(body)
            If (status And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Function ReadFull(buf As Byte()) As Boolean
        Dim off = 0
        While off < buf.Length
            Dim n = Net.Read(buf, off, buf.Length - off)
            If n <= 0 Then Return False
            off += n
        End While
        Return True
    End Function

    Sub Send(payload As Byte())
        Dim off = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, payload.Length - off), last = off + n >= payload.Length
            Dim hdr As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}
            Net.Write(hdr) : Net.Write(payload, off, n)
            off += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    Function PreLogin() As Byte()
        Dim opts = New(Byte, Byte())() {(0, New Byte() {15, 0, 7, &HD0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim head As New MemoryStream, body As New MemoryStream, off = opts.Length * 5 + 1
        For Each o In opts
            head.WriteByte(o.Item1) : head.WriteByte(CByte((off + body.Length) >> 8)) : head.WriteByte(CByte((off + body.Length) And 255))
            head.WriteByte(0) : head.WriteByte(CByte(o.Item2.Length)) : body.Write(o.Item2)
        Next
        head.WriteByte(&HFF) : head.Write(body.ToArray())
        Return head.ToArray()
    End Function

    Function Login(d As Byte()) As Byte()
        Dim off = BitConverter.ToUInt16(d, 36 + 4 * 8), len = BitConverter.ToUInt16(d, 38 + 4 * 8)
        Dim db = Encoding.Unicode.GetString(d, off, len * 2)
        If db = "" Then db = "master"
        Ex = New Engine()
        Dim w As New TdsWriter
        Try
            Ex.Use(db, w, True)
        Catch e As SqlError
            w.Message(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
            w.Message(18456, 14, "Login failed for user '" & Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 40), BitConverter.ToUInt16(d, 42) * 2) & "'.")
            w.Done(TdsWriter.DONE_ERROR, 0, 0)
            Return w.Ms.ToArray()
        End Try
        w.EnvChangeBytes(7, New Byte() {9, 4, &HD0, 0, &H34}, New Byte() {})
        w.EnvChange(2, "us_english", "")
        w.LoginAck()
        w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
        w.Done(0, 0, 0)
        Return w.Ms.ToArray()
    End Function
End Class
