' The TDS 7.4 side of the SQL Server stand-in: one TdsSession per client connection. It answers
' PRELOGIN (no encryption), LOGIN7 (any login), SQL batches, sp_executesql RPCs, transaction
' manager requests and attentions, and writes results as SQL Server's tokens.
Public Class TdsSession
    ' SQL_Latin1_General_CP1_CI_AS: varchar parameters arrive in code page 1252
    Shared ReadOnly Coll As Byte() = {9, 4, &HD0, 0, &H34}
    Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Shared ReadOnly Uni As Encoding = Encoding.Unicode
    Private ReadOnly cli As TcpClient, net As NetworkStream, dbFile As String
    Private ReadOnly o As New MemoryStream, w As BinaryWriter
    Private eng As Engine
    Private pkt As Integer = 4096
    Private tranId As Long

    Public Sub New(c As TcpClient, file As String)
        cli = c
        net = c.GetStream()
        dbFile = file
        w = New BinaryWriter(o)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type, status As Integer
                Dim m = ReadMessage(type, status)
                If m Is Nothing Then Exit Do
                Try
                    ' RESETCONNECTION: a pooled connection is reused; drop what the last user left open
                    If (status And 8) <> 0 AndAlso eng IsNot Nothing AndAlso eng.InTran Then eng.Tran("ROLLBACK")
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(m)
                        Case 1 : Results(eng.Run(Uni.GetString(m, Hdr(m), m.Length - Hdr(m)), Nothing), False)
                        Case 3 : Rpc(m)
                        Case 14 : Tm(m)
                        Case 6 : Done(&HFD, &H20, 0, 0)  ' attention: the request already ended
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    o.SetLength(0)
                    ' Every failure goes back as error 50000 at severity 16, whatever its cause,
                    ' whereas SQL Server reports each error under its own number and severity.
                    ErrorTok(50000, ex.Message)
                    Done(&HFD, 2, 0, 0)
                End Try
                Send()
            Loop
        Catch ex As Exception  ' the client went away
        Finally
            If eng IsNot Nothing Then eng.Db.Close()
            cli.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the one marked end-of-message; status gathers their flags.</summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        status = 0
        Do
            If Not ReadFull(h) Then Return Nothing
            type = h(0)
            status = status Or h(1)
            Dim body(h(2) * 256 + h(3) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (h(1) And 1) <> 0
        Return ms.ToArray()
    End Function

    Private Function ReadFull(b As Byte()) As Boolean
        Dim got = 0
        While got < b.Length
            Dim n = net.Read(b, got, b.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends what was written as type-4 packets no longer than the packet size.</summary>
    Private Sub Send()
        Dim data = o.ToArray(), pos = 0, id = 1
        o.SetLength(0)
        If data.Length = 0 Then Return
        Do
            Dim n = Math.Min(pkt - 8, data.Length - pos)
            Dim p(n + 7) As Byte
            p(0) = 4
            p(1) = If(pos + n >= data.Length, 1, 0)
            p(2) = (n + 8) >> 8
            p(3) = (n + 8) And 255
            p(5) = 51
            p(6) = id And 255
            Array.Copy(data, pos, p, 8, n)
            net.Write(p, 0, p.Length)
            pos += n
            id += 1
        Loop Until pos >= data.Length
    End Sub

    ' ALL_HEADERS (first in batches, RPCs and transaction requests) is skipped whole.
    Private Shared Function Hdr(m As Byte()) As Integer
        Return BitConverter.ToInt32(m, 0)
    End Function

    Private Sub PreLogin()
        ' VERSION 15.0.2000, ENCRYPTION = NOT_SUP (the client then keeps to plain TCP), INSTOPT, MARS off
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(m As Byte())
        Dim size = BitConverter.ToInt32(m, 8)
        pkt = If(size < 512, 4096, Math.Min(size, 32767))
        Dim db = Uni.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        ' The one database file is opened whatever user name and password the client sent; SQL
        ' Server checks the login and fails a bad one with error 18456.
        eng = New Engine(dbFile)
        ' The requested database is only echoed back in the ENVCHANGE and never opened; SQL Server
        ' switches to it, or fails the login with error 4060 when it cannot be opened.
        EnvStr(1, If(db = "", "master", db), "master")
        Env(7, Coll, New Byte() {})
        EnvStr(2, "us_english", "")
        Dim name = Uni.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + name.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4, 20})  ' interface T-SQL, TDS 7.4, name length
        w.Write(name)
        w.Write(New Byte() {15, 0, 7, &HD0})
        EnvStr(4, pkt.ToString(CultureInfo.InvariantCulture), "4096")
        Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>RPC: only sp_executesql (statement, declarations, then the named parameters).</summary>
    Private Sub Rpc(m As Byte())
        Dim p = Hdr(m), proc As String
        Dim len = BitConverter.ToUInt16(m, p)
        If len = &HFFFF Then
            proc = If(BitConverter.ToUInt16(m, p + 2) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(m, p + 2))
            p += 4
        Else
            proc = Uni.GetString(m, p + 2, len * 2)
            p += 2 + len * 2
        End If
        p += 2  ' option flags
        Dim args As New List(Of KeyValuePair(Of String, Object))
        While p < m.Length
            Dim n = Uni.GetString(m, p + 1, m(p) * 2)
            p += 2 + m(p) * 2  ' name, status flags
            args.Add(New KeyValuePair(Of String, Object)(n, ReadValue(m, p)))
        End While
        If Not proc.ToLower().EndsWith("sp_executesql") OrElse args.Count = 0 Then
            ' Every procedure other than sp_executesql gets error 2812 here, which SQL Server
            ' raises only for a procedure that does not exist.
            Results(New List(Of Result) From {New Result With {.ErrNum = 2812, .ErrMsg = "Could not find stored procedure '" & proc & "'."}}, True)
            Return
        End If
        Dim prm As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 2 To args.Count - 1
            prm(args(i).Key) = args(i).Value
        Next
        Results(eng.Run(CStr(args(0).Value), prm), True)
    End Sub

    ''' <summary>Reads one parameter's TYPE_INFO and value as sent by SqlClient.</summary>
    Private Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p), at, l As Integer
        p += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6F  ' INTN BITN FLTN DATETIMN
                l = m(p + 1)
                at = p + 2
                p = at + l
                If l = 0 Then Return DBNull.Value
                Select Case t
                    Case &H26 : Return If(l = 8, BitConverter.ToInt64(m, at), If(l = 4, BitConverter.ToInt32(m, at), If(l = 2, BitConverter.ToInt16(m, at), m(at))))
                    Case &H68 : Return m(at) <> 0
                    Case &H6D : Return If(l = 8, BitConverter.ToDouble(m, at), BitConverter.ToSingle(m, at))
                    Case Else : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3))
                End Select
            Case &H6A, &H6C  ' DECIMALN NUMERICN: sign, then the unscaled value little-endian
                Dim scale = m(p + 2)
                l = m(p + 3)
                at = p + 4
                p = at + l
                If l = 0 Then Return DBNull.Value
                Dim g(15) As Byte
                Array.Copy(m, at + 1, g, 0, l - 1)
                Return New Decimal(BitConverter.ToInt32(g, 0), BitConverter.ToInt32(g, 4), BitConverter.ToInt32(g, 8), m(at) = 0, scale)
            Case &H28, &H2A  ' DATE, DATETIME2: time in 10^-scale s units, then days since 0001-01-01
                Dim scale = If(t = &H28, 7, m(p))
                If t = &H2A Then p += 1
                l = m(p)
                at = p + 1
                p = at + l
                If l = 0 Then Return DBNull.Value
                Dim g(7) As Byte, dg(3) As Byte
                Array.Copy(m, at, g, 0, l - 3)
                Array.Copy(m, at + l - 3, dg, 0, 3)
                Return New DateTime(1, 1, 1).AddDays(BitConverter.ToInt32(dg, 0)).AddTicks(BitConverter.ToInt64(g, 0) * CLng(10 ^ (7 - scale)))
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD  ' (N)VARCHAR (N)CHAR VARBINARY BINARY
                Dim max = BitConverter.ToUInt16(m, p)
                p += If(t = &HA5 OrElse t = &HAD, 2, 7)
                Dim b As Byte()
                If max = &HFFFF Then  ' PLP: total length, then chunks up to a zero-length one
                    If BitConverter.ToUInt64(m, p) = ULong.MaxValue Then p += 8 : Return DBNull.Value
                    p += 8
                    Dim ms As New MemoryStream
                    Do
                        l = BitConverter.ToInt32(m, p)
                        p += 4
                        ms.Write(m, p, l)
                        p += l
                    Loop Until l = 0
                    b = ms.ToArray()
                Else
                    l = BitConverter.ToUInt16(m, p)
                    p += 2
                    If l = &HFFFF Then Return DBNull.Value
                    b = New Byte(l - 1) {}
                    Array.Copy(m, p, b, 0, l)
                    p += l
                End If
                If t = &HE7 OrElse t = &HEF Then Return Uni.GetString(b)
                If t = &HA7 OrElse t = &HAF Then Return Ansi.GetString(b)
                Return b
            Case Else
                ' Parameter types outside this list, such as money, uniqueidentifier, time or
                ' datetimeoffset, fail here, while SQL Server accepts them.
                Throw New NotSupportedException("Parameter type 0x" & Hex(t) & " is not supported by this server.")
        End Select
    End Function

    ''' <summary>Transaction manager: begin (5), commit (7), rollback (8).</summary>
    Private Sub Tm(m As Byte())
        Dim old = BitConverter.GetBytes(tranId)
        Select Case BitConverter.ToUInt16(m, Hdr(m))
            Case 5
                ' The isolation level carried in the begin request is ignored and the descriptor
                ' is just a running counter; SQL Server starts the transaction at the requested
                ' isolation level.
                eng.Tran("BEGIN IMMEDIATE")
                tranId += 1
                Env(8, BitConverter.GetBytes(tranId), New Byte() {})
            Case 7
                eng.Tran("COMMIT")
                Env(9, New Byte() {}, old)
            Case 8
                eng.Tran("ROLLBACK")
                Env(10, New Byte() {}, old)
        End Select
        Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>Each statement's rows and DONE (DONEINPROC inside sp_executesql, then DONEPROC).</summary>
    Private Sub Results(rs As List(Of Result), inProc As Boolean)
        Dim tok As Byte = If(inProc, &HFF, &HFD), failed = False
        For i = 0 To rs.Count - 1
            Dim r = rs(i), more = If(inProc OrElse i < rs.Count - 1, 1, 0)
            If r.ErrMsg IsNot Nothing Then
                ErrorTok(r.ErrNum, r.ErrMsg)
                Done(tok, more Or 2, 0, 0)
                failed = True
                Continue For
            End If
            If r.Cols IsNot Nothing Then Table(r)
            Done(tok, more Or If(r.Count >= 0, &H10, 0), r.Cmd, Math.Max(r.Count, 0))
        Next
        If inProc Then
            w.Write(CByte(&H79))  ' RETURNSTATUS
            w.Write(0)
            Done(&HFE, If(failed, 2, 0), 0, 0)
        ElseIf rs.Count = 0 Then
            Done(&HFD, 0, 0, 0)
        End If
    End Sub

    Private Sub Table(r As Result)
        w.Write(CByte(&H81))
        w.Write(CUShort(r.Cols.Count))
        For Each c In r.Cols
            w.Write(0)  ' user type
            w.Write(CUShort(1))  ' nullable
            Select Case c.Kind
                Case "int" : w.Write(New Byte() {&H26, 4})
                Case "bigint" : w.Write(New Byte() {&H26, 8})
                Case "bit" : w.Write(New Byte() {&H68, 1})
                Case "float" : w.Write(New Byte() {&H6D, 8})
                Case "date" : w.Write(New Byte() {&H6F, 8})
                Case "dec" : w.Write(New Byte() {&H6A, 17, c.Prec, c.Scale})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(If(c.Size < 0, &HFFFF, c.Size * 2)))
                    w.Write(Coll)
            End Select
            w.Write(CByte(c.Name.Length))
            w.Write(Uni.GetBytes(c.Name))
        Next
        For Each row In r.Rows
            w.Write(CByte(&HD1))
            For i = 0 To r.Cols.Count - 1
                Value(r.Cols(i), row(i))
            Next
        Next
    End Sub

    Private Sub Value(c As Col, v As Object)
        Dim isNull = IsDBNull(v)
        If c.Kind = "str" Then
            Dim b = If(isNull, Nothing, Uni.GetBytes(CStr(v)))
            If c.Size >= 0 Then
                w.Write(If(isNull, UShort.MaxValue, CUShort(b.Length)))
                If Not isNull Then w.Write(b)
            ElseIf isNull Then
                w.Write(ULong.MaxValue)
            Else  ' PLP: total length, one chunk, terminator
                w.Write(CLng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
            End If
            Return
        End If
        If isNull Then w.Write(CByte(0)) : Return
        Select Case c.Kind
            Case "int" : w.Write(CByte(4)) : w.Write(CInt(v))
            Case "bigint" : w.Write(CByte(8)) : w.Write(CLng(v))
            Case "bit" : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case "float" : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case "date"
                Dim d As DateTime = v
                w.Write(CByte(8))
                w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).Days))
                w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case "dec"
                Dim d As Decimal = v
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ c.Scale)))
                w.Write(CByte(17))
                w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
        End Select
    End Sub

    Private Sub Done(tok As Byte, status As Integer, cmd As Integer, count As Long)
        w.Write(tok)
        w.Write(CUShort(status))
        w.Write(CUShort(cmd))
        w.Write(count)
    End Sub

    Private Sub ErrorTok(num As Integer, msg As String)
        If msg.Length > 2000 Then msg = msg.Substring(0, 2000)
        Dim a = Uni.GetBytes(msg), srv = Uni.GetBytes("SqlServer")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + a.Length + 1 + srv.Length + 1 + 4))
        w.Write(num)
        w.Write(CByte(1))  ' state
        w.Write(CByte(16))  ' class: a user error, raised by the client as SqlException
        w.Write(CUShort(msg.Length))
        w.Write(a)
        w.Write(CByte(9))
        w.Write(srv)
        w.Write(CByte(0))  ' procedure
        w.Write(1)  ' line
    End Sub

    Private Sub EnvStr(type As Byte, nv As String, ov As String)
        Dim a = Uni.GetBytes(nv), b = Uni.GetBytes(ov)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + a.Length + b.Length))
        w.Write(type)
        w.Write(CByte(nv.Length)) : w.Write(a)
        w.Write(CByte(ov.Length)) : w.Write(b)
    End Sub

    Private Sub Env(type As Byte, nv As Byte(), ov As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + nv.Length + ov.Length))
        w.Write(type)
        w.Write(CByte(nv.Length)) : w.Write(nv)
        w.Write(CByte(ov.Length)) : w.Write(ov)
    End Sub
End Class
