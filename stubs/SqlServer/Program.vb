' Stand-in for Microsoft SQL Server, which can't be had on these machines.
' Args: port, database file, then the scripts to run when that file is new.
' Listens on 127.0.0.1 only and speaks enough TDS (7.2) for Mono's System.Data.SqlClient: PRELOGIN, LOGIN7,
' SQL batches, RPC sp_executesql, transaction begin/commit/rollback; each statement runs on SQLite after the
' rewrites in TSql.vb. It knows no table of the program: the schema is the program's own script.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private DbFile As String

    Sub Main(args As String())
        DbFile = Path.GetFullPath(args(1))
        If Not File.Exists(DbFile) Then
            Using cn = OpenDb()
                For Each script In args.Skip(2)
                    Using cm = cn.CreateCommand()
                        cm.CommandText = File.ReadAllText(script)
                        cm.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & " with " & DbFile)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Function OpenDb() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & DbFile & ";Default Timeout=30")
        cn.Open()
        cn.CreateFunction("RIGHT", Function(s As Object, n As Long) If(s Is Nothing, Nothing, CStr(s).Substring(Math.Max(0, CStr(s).Length - CInt(n)))))
        cn.CreateFunction("STR", Function(n As Object) If(n Is Nothing, Nothing, Convert.ToString(n, Globalization.CultureInfo.InvariantCulture).PadLeft(10)))
        Using cm = cn.CreateCommand()
            cm.CommandText = "PRAGMA journal_mode=WAL"
            cm.ExecuteNonQuery()
        End Using
        Return cn
    End Function

    Private Sub Serve(client As TcpClient)
        Dim stream = client.GetStream()
        Dim db As SqliteConnection = Nothing
        Dim inTran = False
        Try
            Do
                Dim status As Byte
                Dim type As Byte
                Dim msg = ReadMessage(stream, type, status)
                If msg Is Nothing Then Exit Do
                Dim w As New TdsWriter
                Try
                    If (status And &H18) <> 0 AndAlso inTran Then  ' reset connection: drop an open transaction
                        inTran = False
                        Exec(db, "ROLLBACK")
                    End If
                    Select Case type
                        Case &H12
                            w.PreLogin()
                        Case &H10
                            ' Any LOGIN7 is acknowledged without reading its user name or
                            ' password, unlike SQL Server, which checks the login and can refuse
                            ' it.
                            db = OpenDb()
                            w.LoginAck()
                        Case &H1
                            RunStatement(db, Encoding.Unicode.GetString(msg, SkipHeaders(msg), msg.Length - SkipHeaders(msg)), New List(Of SqliteParameter), w, False)
                        Case &H3
                            Dim rd As New TdsReader(msg, SkipHeaders(msg))
                            Dim sql As String = Nothing
                            Dim pars = rd.ReadRpc(sql)
                            RunStatement(db, sql, pars, w, True)
                        Case &HE
                            Dim kind = BitConverter.ToUInt16(msg, SkipHeaders(msg))
                            ' Only kinds 5, 7 and 8 act on SQLite; any other transaction request
                            ' is acknowledged with no effect, whereas SQL Server carries it out or
                            ' rejects it.
                            Select Case kind
                                Case 5
                                    Exec(db, "BEGIN")
                                    inTran = True
                                Case 7
                                    Exec(db, "COMMIT")
                                    inTran = False
                                Case 8
                                    Exec(db, "ROLLBACK")
                                    inTran = False
                            End Select
                            w.Transaction(kind)
                        Case &H6
                            ' An attention packet gets an attention DONE at once. Requests here
                            ' run one after another, so nothing is cancelled as SQL Server would
                            ' cancel a running request.
                            w.Done(&H20, 0, False)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException  ' a message it can't read or run: answered as an error
                    w = New TdsWriter
                    w.ErrorToken(ex.Message)
                    w.Done(&H2, 0, False)
                End Try
                w.Send(stream)
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    Private Sub Exec(db As SqliteConnection, sql As String)
        Using cm = db.CreateCommand()
            cm.CommandText = sql
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Function SkipHeaders(msg As Byte()) As Integer
        Return CInt(BitConverter.ToUInt32(msg, 0))
    End Function

    Private Function ReadMessage(stream As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadFull(stream, header, 8) Then Return Nothing
            If first Then status = header(1)
            first = False
            type = header(0)
            Dim len = header(2) * 256 + header(3) - 8
            Dim data(len - 1) As Byte
            If Not ReadFull(stream, data, len) Then Return Nothing
            body.Write(data, 0, len)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(stream As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        Do While got < count
            Dim n = stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        Loop
        Return True
    End Function

    Private Sub RunStatement(db As SqliteConnection, sql As String, pars As List(Of SqliteParameter), w As TdsWriter, isRpc As Boolean)
        Try
            Using cm = db.CreateCommand()
                cm.CommandText = TSql.Rewrite(sql)
                cm.Parameters.AddRange(pars)
                Dim rows As New List(Of Object())
                Dim names As New List(Of String)
                Dim affected As Integer
                Using rd = cm.ExecuteReader()
                    For i = 0 To rd.FieldCount - 1
                        names.Add(rd.GetName(i))
                    Next
                    Do While rd.Read()
                        Dim values(rd.FieldCount - 1) As Object
                        rd.GetValues(values)
                        rows.Add(values)
                    Loop
                    ' Result sets after the first are skipped, so a batch returns at most one set
                    ' of rows, whereas SQL Server returns every result set.
                    Do While rd.NextResult()
                    Loop
                    affected = rd.RecordsAffected
                End Using
                If names.Count > 0 Then
                    w.Rows(names, rows)
                    affected = rows.Count
                End If
                w.Done(&H10, affected, isRpc)
            End Using
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Done(&H2, 0, isRpc)
        End Try
    End Sub
End Module
