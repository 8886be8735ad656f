' Part of the SQL Server stand-in: the T-SQL rewrites made before SQLite runs a statement, and nothing more.
Imports System.Text
Imports System.Text.RegularExpressions

Public Module TSql
    Public Function Rewrite(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\bIsNull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        sql = RewriteConvert(sql)
        sql = RewriteTop(sql)
        Return RewritePlus(sql)
    End Function

    ' Index just past the string literal that starts at i.
    Private Function SkipLiteral(ByVal s As String, ByVal i As Integer) As Integer
        i += 1
        Do While i < s.Length
            If s(i) = "'"c Then
                If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                    i += 2
                    Continue Do
                End If
                Return i + 1
            End If
            i += 1
        Loop
        Return i
    End Function

    ' Index of the parenthesis that closes the level open at start (or s.Length), and of the first comma at that level.
    Private Function FindClose(ByVal s As String, ByVal start As Integer, ByRef comma As Integer) As Integer
        Dim depth = 0
        comma = -1
        Dim i = start
        Do While i < s.Length
            Select Case s(i)
                Case "'"c
                    i = SkipLiteral(s, i)
                    Continue Do
                Case "("c
                    depth += 1
                Case ")"c
                    If depth = 0 Then Return i
                    depth -= 1
                Case ","c
                    If depth = 0 AndAlso comma < 0 Then comma = i
            End Select
            i += 1
        Loop
        Return s.Length
    End Function

    ' Convert(varchar, x) -> CAST(x AS TEXT)
    Private Function RewriteConvert(ByVal sql As String) As String
        Dim m = Regex.Match(sql, "\bConvert\s*\(\s*varchar\s*,", RegexOptions.IgnoreCase)
        Do While m.Success
            Dim comma As Integer
            Dim close = FindClose(sql, m.Index + m.Length, comma)
            sql = sql.Substring(0, m.Index) & "CAST(" & sql.Substring(m.Index + m.Length, close - m.Index - m.Length) & " AS TEXT)" & sql.Substring(Math.Min(close + 1, sql.Length))
            m = Regex.Match(sql, "\bConvert\s*\(\s*varchar\s*,", RegexOptions.IgnoreCase)
        Loop
        Return sql
    End Function

    ' Select Top N ... -> Select ... LIMIT N, at the end of that select
    Private Function RewriteTop(ByVal sql As String) As String
        Dim m = Regex.Match(sql, "\bSelect\s+Top\s+(\d+)\s", RegexOptions.IgnoreCase)
        Do While m.Success
            Dim comma As Integer
            Dim close = FindClose(sql, m.Index + m.Length, comma)
            Dim head = sql.Substring(0, m.Index) & "Select " & sql.Substring(m.Index + m.Length, close - m.Index - m.Length)
            sql = head & " LIMIT " & m.Groups(1).Value & " " & sql.Substring(close)
            m = Regex.Match(sql, "\bSelect\s+Top\s+(\d+)\s", RegexOptions.IgnoreCase)
        Loop
        Return sql
    End Function

    ' a + with a string literal on either side -> ||
    Private Function RewritePlus(ByVal sql As String) As String
        Dim sb As New StringBuilder
        Dim i = 0
        Do While i < sql.Length
            If sql(i) = "'"c Then
                Dim e = SkipLiteral(sql, i)
                sb.Append(sql, i, e - i)
                i = e
                Continue Do
            End If
            If sql(i) = "+"c AndAlso (sb.ToString().TrimEnd().EndsWith("'") OrElse sql.Substring(i + 1).TrimStart().StartsWith("'")) Then
                sb.Append("||")
            Else
                sb.Append(sql(i))
            End If
            i += 1
        Loop
        Return sb.ToString()
    End Function
End Module
