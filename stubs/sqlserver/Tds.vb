Imports System.Net.Sockets
Imports System.Numerics

''' <summary>
''' One client connection, spoken to in TDS 7.4 as SQL Server 2008 would: pre-login without
''' encryption, login of sa with the stand-in's password, then SQL batches.
''' </summary>
Public Class TdsConnection
    Private ReadOnly stream As NetworkStream
    Private ReadOnly socketPath As String
    Private ReadOnly password As String
    Private session As Session
    Private packetId As Byte = 1

    Public Sub New(ByVal client As TcpClient, ByVal socketPath As String, ByVal password As String)
        stream = client.GetStream()
        Me.socketPath = socketPath
        Me.password = password
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg As Byte() = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreLogin())
                    Case &H10
                        If Not Login(msg) Then Exit Do
                    Case &H1 : Send(Batch(msg))
                    Case &H6 : Send(Done(&H20, 0, 0))
                    ' SQL Server also serves RPC, bulk load and transaction manager requests, but
                    ' this stub answers any message type other than these four with error 50000
                    ' and a DONE of status 2, and keeps the connection open.
                    Case Else
                        Dim w As New TdsWriter
                        w.ErrorToken(50000, 16, "Only SQL batches are served by this stand-in.")
                        w.Raw(Done(2, 0, 0))
                        Send(w.ToArray)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            If session IsNot Nothing Then session.Dispose()
            stream.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(header, 8) Then Return Nothing
            type = header(0)
            Dim len As Integer = header(2) * 256 + header(3) - 8
            Dim body(len - 1) As Byte
            If len > 0 AndAlso Not ReadFull(body, len) Then Return Nothing
            ms.Write(body, 0, len)
            If (header(1) And 1) = 1 Then Return ms.ToArray
        Loop
    End Function

    Private Function ReadFull(ByVal buf As Byte(), ByVal count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub Send(ByVal data As Byte())
        Const size As Integer = 4096
        Dim pos As Integer = 0
        Do
            Dim n As Integer = Math.Min(size - 8, data.Length - pos)
            Dim last As Boolean = pos + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = CByte(If(last, 1, 0))
            pkt(2) = CByte((n + 8) >> 8)
            pkt(3) = CByte((n + 8) And 255)
            pkt(6) = packetId
            packetId = CByte((packetId + 1) Mod 256)
            Array.Copy(data, pos, pkt, 8, n)
            stream.Write(pkt, 0, pkt.Length)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    ' Version 10.0.1600 (SQL Server 2008), encryption not supported.
    Private Function PreLogin() As Byte()
        Dim data As New List(Of Byte())
        data.Add(New Byte() {10, 0, 6, 64, 0, 0})
        data.Add(New Byte() {2})
        data.Add(New Byte() {0})
        data.Add(New Byte() {})
        data.Add(New Byte() {0})
        Dim res As New List(Of Byte)
        Dim offset As Integer = data.Count * 5 + 1
        For k As Integer = 0 To data.Count - 1
            res.AddRange(New Byte() {CByte(k), CByte(offset >> 8), CByte(offset And 255), 0, CByte(data(k).Length)})
            offset += data(k).Length
        Next
        res.Add(&HFF)
        For Each d As Byte() In data : res.AddRange(d) : Next
        Return res.ToArray
    End Function

    Private Function Login(ByVal msg As Byte()) As Boolean
        Dim user As String = LoginText(msg, 40, False)
        Dim pwd As String = LoginText(msg, 44, True)
        Dim db As String = LoginText(msg, 68, False)
        If db = "" Then db = "master"
        Dim w As New TdsWriter
        ' Only sa is accepted, matched without regard to case, and only with the one password
        ' given to the constructor, while SQL Server checks the name against its own logins.
        If Not String.Equals(user, "sa", StringComparison.OrdinalIgnoreCase) OrElse pwd <> password Then
            w.ErrorToken(18456, 14, "Login failed for user '" & user & "'.")
            w.Raw(Done(2, 0, 0))
            Send(w.ToArray)
            Return False
        End If
        Try
            session = New Session(socketPath, If(db.ToLowerInvariant = "master", "", db))
        Catch ex As MySqlException
            w.ErrorToken(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
            w.Raw(Done(2, 0, 0))
            Send(w.ToArray)
            Return False
        End Try
        w.EnvChange(1, db, "master")
        w.Byte1(&HE3)
        w.Word2(8)
        w.Byte1(7)
        w.Byte1(5)
        w.Raw(New Byte() {9, 4, &HD0, 0, &H34})
        w.Byte1(0)
        w.EnvChange(4, "4096", "4096")
        Dim prog As String = "Microsoft SQL Server"
        w.Byte1(&HAD)
        w.Word2(1 + 4 + 1 + prog.Length * 2 + 4)
        w.Byte1(1)
        w.Raw(New Byte() {&H74, 0, 0, 4})
        w.BVarChar(prog)
        w.Raw(New Byte() {10, 0, 6, 64})
        w.Raw(Done(0, 0, 0))
        Send(w.ToArray)
        Return True
    End Function

    ' A LOGIN7 text field from its offset and length at pos; the password is scrambled.
    Private Function LoginText(ByVal msg As Byte(), ByVal pos As Integer, ByVal scrambled As Boolean) As String
        Dim off As Integer = msg(pos) + msg(pos + 1) * 256
        Dim len As Integer = (msg(pos + 2) + msg(pos + 3) * 256) * 2
        Dim b(len - 1) As Byte
        Array.Copy(msg, off, b, 0, len)
        If scrambled Then
            For k As Integer = 0 To len - 1
                Dim x As Integer = b(k) Xor &HA5
                b(k) = CByte(((x And 15) << 4) Or (x >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    Private Function Batch(ByVal msg As Byte()) As Byte()
        Dim skip As Integer = BitConverter.ToInt32(msg, 0)
        Dim text As String = Encoding.Unicode.GetString(msg, skip, msg.Length - skip)
        Dim results As List(Of Result) = session.Run(text)
        Dim w As New TdsWriter
        If results.Count = 0 Then w.Raw(Done(0, 0, 0))
        For k As Integer = 0 To results.Count - 1
            Dim more As Integer = If(k < results.Count - 1, 1, 0)
            Dim r As Result = results(k)
            If r.ErrorText IsNot Nothing Then
                w.ErrorToken(r.ErrorNumber, 16, r.ErrorText)
                w.Raw(Done(2 Or more, 0, 0))
            ElseIf r.IsSet Then
                w.ResultSet(r)
                w.Raw(Done(&H10 Or more, &HC1, r.Rows.Count))
            Else
                w.Raw(Done(If(r.Affected >= 0, &H10, 0) Or more, 0, Math.Max(r.Affected, 0)))
            End If
        Next
        Return w.ToArray
    End Function

    Private Function Done(ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long) As Byte()
        Dim w As New TdsWriter
        w.Byte1(&HFD)
        w.Word2(status)
        w.Word2(curCmd)
        w.Raw(BitConverter.GetBytes(count))
        Return w.ToArray
    End Function
End Class

''' <summary>Writes TDS tokens.</summary>
Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream
    Private Shared ReadOnly collation As Byte() = {9, 4, &HD0, 0, &H34}

    Public Sub Byte1(ByVal b As Integer)
        ms.WriteByte(CByte(b))
    End Sub

    Public Sub Word2(ByVal v As Integer)
        ms.WriteByte(CByte(v And 255))
        ms.WriteByte(CByte((v >> 8) And 255))
    End Sub

    Public Sub Raw(ByVal b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub BVarChar(ByVal s As String)
        Byte1(s.Length)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(ByVal type As Integer, ByVal newValue As String, ByVal oldValue As String)
        Byte1(&HE3)
        Word2(3 + (newValue.Length + oldValue.Length) * 2)
        Byte1(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub ErrorToken(ByVal number As Integer, ByVal severity As Integer, ByVal text As String)
        ' Error text is cut to 4000 characters here.
        If text.Length > 4000 Then text = text.Substring(0, 4000)
        ' The server name in every error is fixed, where SQL Server sends its own instance name,
        ' and the line number written last is always 1 rather than the line of the batch that
        ' failed.
        Dim server As String = "SQLSTUB"
        Byte1(&HAA)
        Word2(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        Raw(BitConverter.GetBytes(number))
        Byte1(1)
        Byte1(severity)
        Word2(text.Length)
        Raw(Encoding.Unicode.GetBytes(text))
        BVarChar(server)
        Byte1(0)
        Raw(BitConverter.GetBytes(1))
    End Sub

    ' COLMETADATA and the rows: whole numbers as INTN, float as FLTN, decimals as DECIMALN with
    ' their scale, dates as DATETIMEN and everything else as NVARCHAR.
    Public Sub ResultSet(ByVal r As Result)
        Byte1(&H81)
        Word2(r.Names.Count)
        For c As Integer = 0 To r.Names.Count - 1
            Raw(BitConverter.GetBytes(0))
            Word2(1)
            Select Case Code(r.Types(c))
                Case 1, 2, 4, 8
                    Byte1(&H26)
                    Byte1(Code(r.Types(c)))
                Case 9
                    Byte1(&H6D)
                    Byte1(8)
                Case 10
                    Byte1(&H6A)
                    Byte1(17)
                    Byte1(38)
                    Byte1(Math.Min(r.Scales(c), 38))
                Case 11
                    Byte1(&H6F)
                    Byte1(8)
                Case Else
                    Byte1(&HE7)
                    Word2(8000)
                    Raw(collation)
            End Select
            BVarChar(r.Names(c))
        Next
        For Each row As Object() In r.Rows
            Byte1(&HD1)
            For c As Integer = 0 To row.Length - 1
                Value(Code(r.Types(c)), row(c), r.Scales(c))
            Next
        Next
    End Sub

    Private Shared Function Code(ByVal t As Type) As Integer
        ' Boolean values go out as a one-byte INTN, as tinyint would, where SQL Server sends bit
        ' columns as BITN.
        If t Is GetType(Byte) OrElse t Is GetType(Boolean) Then Return 1
        If t Is GetType(SByte) OrElse t Is GetType(Short) Then Return 2
        If t Is GetType(Integer) OrElse t Is GetType(UShort) Then Return 4
        If t Is GetType(Long) OrElse t Is GetType(UInteger) OrElse t Is GetType(ULong) Then Return 8
        If t Is GetType(Double) OrElse t Is GetType(Single) Then Return 9
        If t Is GetType(Decimal) Then Return 10
        If t Is GetType(DateTime) Then Return 11
        Return 0
    End Function

    Private Sub Value(ByVal code As Integer, ByVal v As Object, ByVal scale As Integer)
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If code = 0 Then Word2(&HFFFF) Else Byte1(0)
            Return
        End If
        Select Case code
            Case 1
                Byte1(1)
                Byte1(Convert.ToByte(v))
            Case 2
                Byte1(2)
                Raw(BitConverter.GetBytes(Convert.ToInt16(v)))
            Case 4
                Byte1(4)
                Raw(BitConverter.GetBytes(Convert.ToInt32(v)))
            Case 8
                Byte1(8)
                Raw(BitConverter.GetBytes(Convert.ToInt64(v)))
            Case 9
                Byte1(8)
                Raw(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case 10
                Dim d As Decimal = Convert.ToDecimal(v)
                Dim digits As String = Decimal.Round(Math.Abs(d), scale).ToString("F" & scale, Globalization.CultureInfo.InvariantCulture).Replace(".", "")
                Dim b As Byte() = BigInteger.Parse(digits).ToByteArray()
                Byte1(17)
                Byte1(If(d < 0, 0, 1))
                Dim mag(15) As Byte
                Array.Copy(b, mag, Math.Min(b.Length, 16))
                Raw(mag)
            Case 11
                Dim t As DateTime = CType(v, DateTime)
                Byte1(8)
                Raw(BitConverter.GetBytes(CInt((t.Date - New DateTime(1900, 1, 1)).TotalDays)))
                Raw(BitConverter.GetBytes(CUInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))))
            Case Else
                Dim s As String = If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                ' Strings longer than 4000 characters are cut to 4000, where SQL Server returns
                ' nvarchar(max) values whole.
                If s.Length > 4000 Then s = s.Substring(0, 4000)
                Word2(s.Length * 2)
                Raw(Encoding.Unicode.GetBytes(s))
        End Select
    End Sub

    Public Function ToArray() As Byte()
        Return ms.ToArray
    End Function
End Class
