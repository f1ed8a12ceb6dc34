' Stand-in for SQL Server: TDS 7.4 message building (tokens, packets) for the loopback server.
Imports System.IO
Imports System.Text

' One result set: column names, kinds and rows. Kinds: I int, L bigint, F float, D decimal(P,S), B bit, S nvarchar.
Public Class ResultSet
    ''' <summary>
    ''' Every nvarchar column and the collation ENVCHANGE carry this one fixed collation, while a
    ''' real SQL Server reports the collation each column actually has.
    ''' </summary>
    Public Names As New List(Of String)
    Public Kinds As New List(Of Char)
    Public Prec As New List(Of Integer)
    Public Scale As New List(Of Integer)
    Public Rows As New List(Of Object())

    Public Sub AddCol(ByVal name As String, ByVal kind As Char, Optional ByVal p As Integer = 18, Optional ByVal s As Integer = 0)
        Names.Add(name) : Kinds.Add(kind) : Prec.Add(p) : Scale.Add(s)
    End Sub
End Class

' A failing statement: goes back as an ERROR token.
Public Class SqlError
    Inherits Exception
    Public Number As Integer
    Public Sub New(ByVal number As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class TdsOut
    Public Const TokDone As Byte = &HFD, TokDoneProc As Byte = &HFE, TokDoneInProc As Byte = &HFF
    Private ms As New MemoryStream
    Private w As New BinaryWriter(ms, Encoding.Unicode)
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS

    Sub BVarChar(ByVal s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub UsVarChar(ByVal s As String)
        w.Write(CUShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Writes a token whose body is built by fill, with its 2-byte length in front.
    Private Sub Sized(ByVal token As Byte, ByVal fill As Action)
        w.Write(token)
        Dim at As Long = ms.Position
        w.Write(CUShort(0))
        fill()
        Dim e As Long = ms.Position
        ms.Position = at : w.Write(CUShort(e - at - 2)) : ms.Position = e
    End Sub

    Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Sized(&HE3, Sub()
                        w.Write(type) : BVarChar(newValue) : BVarChar(oldValue)
                    End Sub)
    End Sub

    Sub EnvBytes(ByVal type As Byte, ByVal newValue() As Byte, ByVal oldValue() As Byte)
        Sized(&HE3, Sub()
                        w.Write(type)
                        w.Write(CByte(newValue.Length)) : w.Write(newValue)
                        w.Write(CByte(oldValue.Length)) : w.Write(oldValue)
                    End Sub)
    End Sub

    Sub Collate()
        EnvBytes(7, Collation, New Byte() {})
    End Sub

    Sub LoginAck()
        ' The LOGINACK always names the same program with fixed version bytes, whatever a real
        ' server would report about itself.
        Sized(&HAD, Sub()
                        w.Write(CByte(1))
                        w.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4, network order
                        BVarChar("Microsoft SQL Server")
                        w.Write(New Byte() {11, 0, 0, 0})
                    End Sub)
    End Sub

    Sub [Error](ByVal number As Integer, ByVal message As String, Optional ByVal cls As Byte = 16)
        Sized(&HAA, Sub()
                        ' The state is always 1, the procedure name empty and the line number 1,
                        ' whereas a real SQL Server fills these from the failing batch.
                        w.Write(number) : w.Write(CByte(1)) : w.Write(cls)
                        UsVarChar(message) : BVarChar(Server.Name) : BVarChar("")
                        w.Write(1)
                    End Sub)
    End Sub

    ' DONE/DONEPROC/DONEINPROC; count >= 0 sets DONE_COUNT; cmd: C1 select, C3 insert, C4 delete, C5 update.
    Sub Done(ByVal token As Byte, ByVal status As Integer, Optional ByVal count As Long = -1, Optional ByVal cmd As Integer = 0)
        w.Write(token)
        w.Write(CUShort(status Or If(count >= 0, &H10, 0)))
        w.Write(CUShort(cmd))
        w.Write(Math.Max(count, 0L))
    End Sub

    Sub ReturnStatus(ByVal value As Integer)
        w.Write(CByte(&H79)) : w.Write(value)
    End Sub

    Sub Result(ByVal rs As ResultSet)
        Dim n As Integer = rs.Names.Count
        Dim isMax(n - 1) As Boolean
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i As Integer = 0 To n - 1
            w.Write(0) : w.Write(CUShort(1))
            Select Case rs.Kinds(i)
                Case "I"c, "L"c : w.Write(CByte(&H26)) : w.Write(CByte(If(rs.Kinds(i) = "I"c, 4, 8)))
                Case "F"c : w.Write(CByte(&H6D)) : w.Write(CByte(8))
                Case "B"c : w.Write(CByte(&H68)) : w.Write(CByte(1))
                ' Every decimal column is declared as 17 bytes, while a real SQL Server picks 5,
                ' 9, 13 or 17 bytes from the precision.
                Case "D"c : w.Write(CByte(&H6A)) : w.Write(CByte(17)) : w.Write(CByte(rs.Prec(i))) : w.Write(CByte(rs.Scale(i)))
                Case Else
                    For Each r As Object() In rs.Rows
                        If TypeOf r(i) Is String AndAlso r(i).Length > 4000 Then isMax(i) = True
                    Next
                    ' Strings of 4000 characters or fewer are always declared as 8000-byte
                    ' nvarchar, whatever size the column has, unlike a real server, which sends
                    ' the declared size.
                    w.Write(CByte(&HE7)) : w.Write(CUShort(If(isMax(i), &HFFFF, 8000))) : w.Write(Collation)
            End Select
            BVarChar(rs.Names(i))
        Next
        For Each r As Object() In rs.Rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To n - 1
                Value(rs.Kinds(i), rs.Scale(i), isMax(i), r(i))
            Next
        Next
    End Sub

    Private Sub Value(ByVal kind As Char, ByVal scale As Integer, ByVal isMax As Boolean, ByVal v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case kind
            Case "S"c
                If isNull Then
                    If isMax Then w.Write(ULong.MaxValue) Else w.Write(UShort.MaxValue)
                    Return
                End If
                Dim b() As Byte = Encoding.Unicode.GetBytes(CStr(v))
                If isMax Then
                    w.Write(CULng(b.Length))
                    If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                    w.Write(0)
                Else
                    w.Write(CUShort(b.Length)) : w.Write(b)
                End If
            Case Else
                If isNull Then w.Write(CByte(0)) : Return
                Select Case kind
                    Case "I"c : w.Write(CByte(4)) : w.Write(CInt(v))
                    Case "L"c : w.Write(CByte(8)) : w.Write(CLng(v))
                    Case "F"c : w.Write(CByte(8)) : w.Write(CDbl(v))
                    Case "B"c : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
                    Case "D"c
                        Dim d As Decimal = Math.Round(CDec(v) * CDec(Math.Pow(10, scale)))
                        Dim bits() As Integer = Decimal.GetBits(Math.Abs(d))
                        w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                        w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                End Select
        End Select
    End Sub

    ' Sends the buffered tokens as one response message (type 4), split into packets.
    Sub Send(ByVal s As Stream, ByVal packetSize As Integer)
        Dim data() As Byte = ms.ToArray()
        Dim pos As Integer = 0, id As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim last As Boolean = pos + n >= data.Length
            ' SPID and window bytes are always zero here, while a real SQL Server puts the
            ' session's SPID in bytes 4 and 5.
            Dim h() As Byte = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}
            s.Write(h, 0, 8) : s.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        s.Flush()
        ms.SetLength(0)
    End Sub

    ' Raw bytes (PRELOGIN reply).
    Sub Raw(ByVal b() As Byte)
        w.Write(b)
    End Sub
End Class
