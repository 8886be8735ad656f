' Part of the SQL Server stand-in: reading RPC parameters and writing the TDS tokens of an answer.
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

Public Class TdsReader
    Private ReadOnly b As Byte()
    Private p As Integer

    Public Sub New(data As Byte(), start As Integer)
        b = data
        p = start
    End Sub

    Private Function U8() As Integer
        p += 1
        Return b(p - 1)
    End Function
    Private Function U16() As Integer
        p += 2
        Return BitConverter.ToUInt16(b, p - 2)
    End Function
    Private Function Bytes(n As Integer) As Byte()
        Dim r = b.Skip(p).Take(n).ToArray()
        p += n
        Return r
    End Function
    Private Function Text(n As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(n))
    End Function

    ' sp_executesql: the statement, the declarations, then the named parameters.
    Public Function ReadRpc(ByRef sql As String) As List(Of SqliteParameter)
        Dim nameLen = U16()
        ' Any procedure name or id is read past, and every RPC is read as sp_executesql: the
        ' statement first, the declarations second and dropped, then the parameters. SQL Server
        ' runs the procedure the request names.
        If nameLen = &HFFFF Then U16() Else Text(nameLen * 2)
        U16()
        Dim pars As New List(Of SqliteParameter)
        Dim index = 0
        Do While p < b.Length
            Dim name = Text(U8() * 2)
            U8()
            Dim value = ReadValue()
            Select Case index
                Case 0
                    sql = CStr(value)
                Case 1
                Case Else
                    pars.Add(New SqliteParameter(name, If(value, DBNull.Value)))
            End Select
            index += 1
        Loop
        Return pars
    End Function

    Private Function ReadValue() As Object
        Dim type = U8()
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F
                U8()
                Dim len = U8()
                If len = 0 Then Return Nothing
                Dim v = Bytes(len)
                Select Case type
                    Case &H26
                        Return If(len = 1, CLng(v(0)), If(len = 2, CLng(BitConverter.ToInt16(v, 0)), If(len = 4, CLng(BitConverter.ToInt32(v, 0)), BitConverter.ToInt64(v, 0))))
                    Case &H68
                        Return CLng(v(0))
                    Case &H6D
                        Return If(len = 4, CDbl(BitConverter.ToSingle(v, 0)), BitConverter.ToDouble(v, 0))
                    Case &H6E
                        Dim raw = If(len = 4, CLng(BitConverter.ToInt32(v, 0)), (CLng(BitConverter.ToInt32(v, 0)) << 32) Or BitConverter.ToUInt32(v, 4))
                        Return raw / 10000.0
                    Case Else
                        Dim d = If(len = 4, New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2)),
                                            New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(BitConverter.ToUInt32(v, 4) * 10 / 3))
                        ' Datetime parameters reach SQLite as text in the form yyyy/MM/dd
                        ' HH:mm:ss, where SQL Server keeps them as datetime values.
                        Return d.ToString("yyyy/MM/dd HH:mm:ss")
                End Select
            Case &H6A, &H6C
                U8() : U8()
                Dim scale = U8()
                Dim len = U8()
                If len = 0 Then Return Nothing
                Dim sign = U8()
                Dim mag As New System.Numerics.BigInteger(Bytes(len - 1).Concat({CByte(0)}).ToArray())
                Return CDbl(mag) / Math.Pow(10, scale) * If(sign = 1, 1, -1)
            Case &HE7, &HEF, &HA7, &HAF
                Dim maxLen = U16()
                Bytes(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    Dim total = BitConverter.ToUInt64(b, p)
                    p += 8
                    If total = ULong.MaxValue Then Return Nothing
                    Dim ms As New MemoryStream
                    Do
                        Dim chunk = CInt(BitConverter.ToUInt32(b, p))
                        p += 4
                        If chunk = 0 Then Exit Do
                        ms.Write(Bytes(chunk), 0, chunk)
                    Loop
                    data = ms.ToArray()
                Else
                    Dim len = U16()
                    If len = &HFFFF Then Return Nothing
                    data = Bytes(len)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.UTF8.GetString(data))
            Case &H63, &H23
                p += 4
                Bytes(5)
                Dim len = BitConverter.ToInt32(b, p)
                p += 4
                If len = -1 Then Return Nothing
                Dim data = Bytes(len)
                Return If(type = &H63, Encoding.Unicode.GetString(data), Encoding.UTF8.GetString(data))
        End Select
        ' Any parameter type not listed above, such as uniqueidentifier, throws here, although SQL
        ' Server accepts it.
        Throw New NotSupportedException("TDS type " & type)
    End Function
End Class

Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream
    Private ReadOnly bw As New BinaryWriter(ms)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Sub BVarChar(s As String)
        bw.Write(CByte(s.Length))
        bw.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub UsVarChar(s As String)
        bw.Write(CUShort(s.Length))
        bw.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token with a USHORT length before its body.
    Private Sub Token(id As Byte, body As Action)
        bw.Write(id)
        Dim at = ms.Position
        bw.Write(CUShort(0))
        body()
        Dim [end] = ms.Position
        ms.Position = at
        bw.Write(CUShort([end] - at - 2))
        ms.Position = [end]
    End Sub

    Public Sub PreLogin()
        Dim options As Byte()() = {
            New Byte() {0, 15, 0, 0, 0, 0},
            New Byte() {2},
            New Byte() {0},
            New Byte() {0, 0, 0, 0},
            New Byte() {0}}
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            bw.Write(CByte(i))
            bw.Write(New Byte() {CByte(offset >> 8), CByte(offset And 255), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        bw.Write(CByte(&HFF))
        For Each o In options
            bw.Write(o)
        Next
    End Sub

    Public Sub LoginAck()
        ' The login answer is fixed: database master, packet size 4096 and one collation, whatever
        ' the client asked for. SQL Server reports the database and packet size the login settles
        ' on.
        Token(&HE3, Sub()
                        bw.Write(CByte(1))
                        BVarChar("master")
                        BVarChar("master")
                    End Sub)
        Token(&HE3, Sub()
                        bw.Write(CByte(4))
                        BVarChar("4096")
                        BVarChar("4096")
                    End Sub)
        Token(&HE3, Sub()
                        bw.Write(CByte(7))
                        bw.Write(CByte(5)) : bw.Write(Collation) : bw.Write(CByte(0))
                    End Sub)
        Token(&HAD, Sub()
                        bw.Write(CByte(1))
                        bw.Write(New Byte() {&H72, &H9, &H0, &H2})
                        BVarChar("SqlServer stand-in")
                        bw.Write(New Byte() {15, 0, 0, 0})
                    End Sub)
        Done(0, 0, False)
    End Sub

    Public Sub Transaction(kind As Integer)
        ' Every transaction gets descriptor 1, where SQL Server gives each transaction its own
        ' descriptor.
        Dim descriptor = BitConverter.GetBytes(1L)
        Token(&HE3, Sub()
                        bw.Write(CByte(If(kind = 5, 8, If(kind = 7, 9, 10))))
                        If kind = 5 Then
                            bw.Write(CByte(8)) : bw.Write(descriptor) : bw.Write(CByte(0))
                        Else
                            bw.Write(CByte(0)) : bw.Write(CByte(8)) : bw.Write(descriptor)
                        End If
                    End Sub)
        Done(0, 0, False)
    End Sub

    ' Each column is typed from its values: all integers INTN 8, numbers FLTN 8, else NVARCHAR.
    Public Sub Rows(names As List(Of String), rows As List(Of Object()))
        ' Column types come only from the values in the result: INTN 8, FLTN 8 or NVARCHAR(4000).
        ' SQL Server sends each column's declared type instead. Text longer than 4000 characters
        ' is cut below.
        Dim types(names.Count - 1) As Byte
        For c = 0 To names.Count - 1
            Dim values = rows.Select(Function(r) r(c)).Where(Function(v) v IsNot DBNull.Value).ToList()
            types(c) = If(values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long), &H26,
                       If(values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), &H6D, &HE7))
        Next
        bw.Write(CByte(&H81))
        bw.Write(CUShort(names.Count))
        For c = 0 To names.Count - 1
            bw.Write(0UI)
            bw.Write(CUShort(1))
            bw.Write(types(c))
            If types(c) = &HE7 Then
                bw.Write(CUShort(8000))
                bw.Write(Collation)
            Else
                bw.Write(CByte(8))
            End If
            BVarChar(names(c))
        Next
        For Each r In rows
            bw.Write(CByte(&HD1))
            For c = 0 To names.Count - 1
                If r(c) Is DBNull.Value Then
                    If types(c) = &HE7 Then bw.Write(UShort.MaxValue) Else bw.Write(CByte(0))
                ElseIf types(c) = &H26 Then
                    bw.Write(CByte(8)) : bw.Write(CLng(r(c)))
                ElseIf types(c) = &H6D Then
                    bw.Write(CByte(8)) : bw.Write(Convert.ToDouble(r(c)))
                Else
                    Dim s = If(TypeOf r(c) Is Byte(), Encoding.UTF8.GetString(CType(r(c), Byte())), Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture))
                    Dim data = Encoding.Unicode.GetBytes(If(s.Length > 4000, s.Substring(0, 4000), s))
                    bw.Write(CUShort(data.Length)) : bw.Write(data)
                End If
            Next
        Next
    End Sub

    Public Sub ErrorToken(message As String)
        Token(&HAA, Sub()
                        bw.Write(50000)
                        bw.Write(CByte(1))
                        bw.Write(CByte(16))
                        UsVarChar(message)
                        BVarChar("SqlServer stand-in")
                        BVarChar("")
                        bw.Write(1)
                    End Sub)
    End Sub

    Public Sub Done(status As Integer, count As Long, isRpc As Boolean)
        If isRpc Then
            bw.Write(CByte(&H79)) : bw.Write(0)
        End If
        bw.Write(CByte(If(isRpc, &HFE, &HFD)))
        bw.Write(CUShort(status))
        bw.Write(CUShort(&HC1))
        bw.Write(count)
    End Sub

    ' The answer as packets of type 0x04, the last one marked end of message.
    Public Sub Send(stream As Stream)
        Dim data = ms.ToArray()
        Dim offset = 0
        Dim id = 1
        Do
            ' Packets are always 4096 bytes at most (4088 of data plus the 8-byte header),
            ' whatever packet size the login settled on.
            Dim n = Math.Min(4088, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, n)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub
End Class
