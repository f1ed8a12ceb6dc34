' Stand-in for SQL Server: loopback TDS listener; each database is a SQLite file in the data folder.
' Usage: mono SqlServer.exe [--port N] [--data DIR]   (defaults: 1433, ./data)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module Server
    Public Name As String = "SQLSTANDIN"
    Public DataDir As String = "data"

    Sub Main(ByVal args() As String)
        Dim port As Integer = 1433
        For i As Integer = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--data" Then DataDir = args(i + 1)
        Next
        DataDir = Path.GetFullPath(DataDir)
        Directory.CreateDirectory(DataDir)
        Engine.Init()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        ' Ctrl-C or kill ends the process; every statement is already committed to its SQLite file.
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim c As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(AddressOf New Session(c).Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module

Public Class Session
    Private client As TcpClient
    Private s As Stream
    Private packetSize As Integer = 4096
    Private db As Engine
    Private out As New TdsOut

    Sub New(ByVal c As TcpClient)
        client = c
        c.NoDelay = True
        s = c.GetStream()
    End Sub

    Private Sub ReadFull(ByVal b() As Byte, ByVal off As Integer, ByVal n As Integer)
        Do While n > 0
            Dim k As Integer = s.Read(b, off, n)
            If k <= 0 Then Throw New EndOfStreamException()
            off += k : n -= k
        Loop
    End Sub

    ' Reads one client message (all packets up to end-of-message); returns its type.
    Private Function ReadMessage(ByRef data() As Byte, ByRef reset As Boolean) As Byte
        Dim ms As New MemoryStream
        Dim h(7) As Byte, type As Byte
        reset = False
        Do
            ReadFull(h, 0, 8)
            type = h(0)
            If (h(1) And &H18) <> 0 Then reset = True
            Dim n As Integer = (CInt(h(2)) << 8 Or h(3)) - 8
            Dim b(n - 1) As Byte
            ReadFull(b, 0, n)
            ms.Write(b, 0, n)
        Loop Until (h(1) And 1) <> 0
        data = ms.ToArray()
        Return type
    End Function

    Sub Run()
        Try
            Dim data() As Byte = Nothing, reset As Boolean
            Do
                Dim type As Byte = ReadMessage(data, reset)
                ' A reset-connection flag here only rolls back an open transaction, while SQL
                ' Server also resets the rest of the session state, such as SET options and
                ' temporary tables.
                If reset AndAlso db IsNot Nothing Then db.Rollback()
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : If Not Login(data) Then Exit Do
                    Case &H1
                        Dim skip As Integer = BitConverter.ToInt32(data, 0)
                        db.Batch(Encoding.Unicode.GetString(data, skip, data.Length - skip), out)
                    Case &H3 : Rpc(data)
                    Case &HE : Transaction(data)
                    Case &H6 : out.Done(TdsOut.TokDone, &H20)
                    Case Else : Exit Do
                End Select
                out.Send(s, packetSize)
            Loop
        Catch ex As Exception ' connection closed by the client, or a request this stand-in cannot read
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex.Message)
        Finally
            If db IsNot Nothing Then db.Close()
            client.Close()
        End Try
    End Sub

    Private Sub PreLogin()
        ' VERSION 11.0, ENCRYPTION not supported, INSTOPT ok, THREADID none, MARS off
        out.Raw(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                            11, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Function Login(ByVal d() As Byte) As Boolean
        Dim field As Func(Of Integer, String) = Function(at) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2)
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(d, 8)))
        Dim name As String = field(68)
        If name = "" Then name = "master"
        ' Any SQL login is accepted; with integrated security (OptionFlags2 0x80) the SSPI token is accepted as it is.
        Try
            db = New Engine(name)
        Catch ex As SqlError
            out.Error(4060, ex.Message & " The login failed.", 11)
            out.Done(TdsOut.TokDone, 2)
            out.Send(s, packetSize)
            Return False
        End Try
        out.EnvChange(1, db.Name, "master")
        out.Collate()
        out.LoginAck()
        out.EnvChange(4, packetSize.ToString(), packetSize.ToString())
        out.Done(TdsOut.TokDone, 0)
        Return True
    End Function

    ' RPC request: procedure by name, parameters as NVARCHAR or INT values.
    Private Sub Rpc(ByVal d() As Byte)
        Dim p As Integer = BitConverter.ToInt32(d, 0)
        Dim n As Integer = BitConverter.ToUInt16(d, p) : p += 2
        Dim proc As String
        If n = &HFFFF Then
            proc = "#" & BitConverter.ToUInt16(d, p) : p += 2
        Else
            proc = Encoding.Unicode.GetString(d, p, n * 2) : p += n * 2
        End If
        p += 2
        Dim args As New List(Of KeyValuePair(Of String, Object))
        Do While p < d.Length
            n = d(p) : p += 1
            Dim pname As String = Encoding.Unicode.GetString(d, p, n * 2).TrimStart("@"c).ToLower()
            p += n * 2 + 1
            Dim type As Byte = d(p) : p += 1
            Dim v As Object = DBNull.Value
            Select Case type
                Case &HE7, &HEF, &HA7, &HAF ' N/VARCHAR, N/CHAR: max length, collation, length, text
                    n = BitConverter.ToUInt16(d, p + 7) : p += 9
                    If n <> &HFFFF Then v = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Default).GetString(d, p, n) : p += n
                Case &H26 ' INTN
                    n = d(p + 1) : p += 2
                    If n > 0 Then v = If(n = 8, BitConverter.ToInt64(d, p), If(n = 4, BitConverter.ToInt32(d, p), If(n = 2, BitConverter.ToInt16(d, p), CLng(d(p)))))
                    p += n
                Case Else
                    ' Only character and integer parameters are read here, and any other type ends
                    ' the connection, whereas SQL Server accepts every TDS parameter type.
                    Throw New IOException("unsupported RPC parameter type " & type)
            End Select
            args.Add(New KeyValuePair(Of String, Object)(pname, v))
        Loop
        db.Proc(proc, args, out)
    End Sub

    ' Transaction manager request: begin (5), commit (7), rollback (8).
    Private Sub Transaction(ByVal d() As Byte)
        Dim p As Integer = BitConverter.ToInt32(d, 0)
        Dim desc() As Byte = BitConverter.GetBytes(db.TxId)
        Try
            ' Only begin, commit and rollback take effect. Any other transaction manager request,
            ' such as a savepoint, gets a plain DONE and does nothing. The isolation level and
            ' transaction name in a begin request are ignored.
            Select Case BitConverter.ToUInt16(d, p)
                Case 5
                    db.Begin()
                    out.EnvBytes(8, BitConverter.GetBytes(db.TxId), New Byte() {})
                Case 7
                    db.Commit()
                    out.EnvBytes(9, New Byte() {}, desc)
                Case 8
                    db.Rollback()
                    out.EnvBytes(10, New Byte() {}, desc)
            End Select
            out.Done(TdsOut.TokDone, 0)
        Catch ex As Exception
            out.Error(If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 3902), ex.Message)
            out.Done(TdsOut.TokDone, 2)
        End Try
    End Sub
End Class
