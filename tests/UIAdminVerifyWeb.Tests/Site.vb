' Test helpers: starts the site with start.sh on a fresh database, resets its rows from tests/data/seed.sql,
' and drives the pages over HTTP as a browser would (form fields, view state, postbacks).
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Microsoft.Data.Sqlite

Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Five directory levels up from the test output folder, where start.sh and tests/data are
    ''' found.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../.."))
    ''' <summary>
    ''' A fresh file name per fixture instance, so runs never share data; Dispose later deletes
    ''' every temp file starting with this name, which also catches SQLite side files created next
    ''' to it.
    ''' </summary>
    Public ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), "adminverify-test-" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly Host As Process

    Public Sub New()
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, "start.sh")) With {.UseShellExecute = False}
        ' start.sh receives the database path through the DB environment variable.
        info.Environment("DB") = DbFile
        Host = Process.Start(info)
        Using http As New HttpClient
            ' Polls up to 300 times, one second apart, until SignIn.axd answers with success;
            ' refused connections while the site boots surface as AggregateException from .Result
            ' and are ignored. If the site never comes up, the constructor still returns and tests
            ' fail on their first request.
            For i = 1 To 300
                Try
                    If http.GetAsync(Site.BaseUrl & "SignIn.axd").Result.IsSuccessStatusCode Then Exit For
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(1000)
            Next
        End Using
    End Sub

    ' Every table emptied, the seed rows put back, test triggers dropped.
    Public Sub Reset()
        ' The 30-second default timeout lets these writes wait for locks held by the running site
        ' instead of failing at once.
        Using cn As New SqliteConnection("Data Source=" & DbFile & ";Default Timeout=30")
            cn.Open()
            Dim names As New List(Of String)
            Using cm = cn.CreateCommand()
                cm.CommandText = "Select type, name From sqlite_master Where type In ('table', 'trigger')"
                Using rd = cm.ExecuteReader()
                    Do While rd.Read()
                        ' Names are collected first and run later, because the reader must be
                        ' closed before the same command is reused. Tables are emptied rather than
                        ' dropped, so their schema survives.
                        names.Add(If(rd.GetString(0) = "table", "Delete From ", "Drop Trigger ") & rd.GetString(1))
                    Loop
                End Using
                ' Deletes and trigger drops come first, then the seed script, all in one batch, so
                ' the freshly inserted seed rows are not wiped.
                cm.CommandText = String.Join(";", names) & ";" & File.ReadAllText(Path.Combine(Root, "tests/data/seed.sql"))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Query(sql As String) As String
        Using cn As New SqliteConnection("Data Source=" & DbFile)
            cn.Open()
            Using cm = cn.CreateCommand()
                cm.CommandText = sql
                Dim rows As New List(Of String)
                Using rd = cm.ExecuteReader()
                    Do While rd.Read()
                        ' Columns are joined with "|" and NULL becomes empty; e.g. rows (1,'a')
                        ' and (2,NULL) give "1|a;2|".
                        rows.Add(String.Join("|", Enumerable.Range(0, rd.FieldCount).Select(Function(i) If(rd.IsDBNull(i), "", Convert.ToString(rd.GetValue(i))))))
                    Loop
                End Using
                Return String.Join(";", rows)
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The whole process tree is killed because the site runs as a child of bash. The wait
        ' ensures the database file is released before it is deleted.
        Host.Kill(True)
        Host.WaitForExit()
        For Each f In Directory.GetFiles(Path.GetTempPath(), Path.GetFileName(DbFile) & "*")
            File.Delete(f)
        Next
    End Sub
End Class

''' <summary>
''' Every test class in the "Site" collection shares one SiteFixture, so the site starts only once.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

Public Class Site
    Public Const BaseUrl As String = "http://127.0.0.1:8070/"
    ''' <summary>
    ''' The cookie container carries the session cookie from SignIn into every later Get and Post.
    ''' </summary>
    Private ReadOnly Http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromMinutes(5)}
    ''' <summary>
    ''' Url and Page hold the last request and response. Post reads both, so Get or SignIn must run
    ''' first.
    ''' </summary>
    Public Url As String
    Public Page As String

    Public Function [Get](url As String) As String
        Me.Url = url
        Page = Http.GetStringAsync(url).Result
        Return Page
    End Function

    ' Posts the page's own form back with some fields changed (Nothing removes a field, as an unchecked box).
    Public Function Post(changes As Dictionary(Of String, String), Optional target As String = "") As String
        ' Starting from the current page's own fields echoes hidden view state back, as a browser
        ' would.
        Dim form = Fields(Page)
        For Each c In changes
            form(c.Key) = c.Value
        Next
        ' Empty means a plain button submit, with the clicked button passed in changes; otherwise
        ' it names the control raising the postback.
        form("__EVENTTARGET") = target
        Dim content As New FormUrlEncodedContent(form.Where(Function(f) f.Value IsNot Nothing))
        Page = Http.PostAsync(Url, content).Result.Content.ReadAsStringAsync().Result
        Return Page
    End Function

    Public Shared Function Fields(html As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        ' Only name="value" attribute pairs in double quotes are read. A repeated attribute name
        ' would make ToDictionary throw.
        For Each m As Match In Regex.Matches(html, "<input ([^>]*?)/?>")
            Dim a = Regex.Matches(m.Groups(1).Value, "(\w+)=""([^""]*)""").ToDictionary(Function(x) x.Groups(1).Value, Function(x) WebUtility.HtmlDecode(x.Groups(2).Value))
            ' Submit buttons are skipped, so only the button given in changes is sent, matching a
            ' browser that sends just the clicked one.
            If Not a.ContainsKey("name") OrElse a.GetValueOrDefault("type") = "submit" Then Continue For
            If a.GetValueOrDefault("type") = "checkbox" Then
                ' Unchecked and disabled boxes are left out entirely, as a browser omits them.
                If a.ContainsKey("checked") AndAlso Not a.ContainsKey("disabled") Then form(a("name")) = "on"
            Else
                form(a("name")) = a.GetValueOrDefault("value", "")
            End If
        Next
        For Each m As Match In Regex.Matches(html, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' This only matches when selected comes before value. When no option is marked
            ' selected, the first option is used, which is a browser's default.
            Dim s = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not s.Success Then s = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""")
            If s.Success Then form(m.Groups(1).Value) = WebUtility.HtmlDecode(s.Groups(1).Value)
        Next
        Return form
    End Function

    Public Function SignIn(role As String, reject As String, Optional unit As String = "D01") As String
        Url = "SignIn.axd"
        Page = Http.PostAsync(Url, New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"UserNo", "A001"}, {"UserName", "Admin"}, {"UnitNo", unit}, {"Year", "115"}, {"Month", "12"}, {"mod", role}, {"RejectFun", reject}})).Result.Content.ReadAsStringAsync().Result
        Return Page
    End Function

    ' Signs in, opens the search frame, changes the filters and presses 列表; returns the list page of the bottom frame.
    Public Function OpenList(role As String, reject As String, Optional filters As Dictionary(Of String, String) = Nothing, Optional unit As String = "D01") As String
        Dim frameset = SignIn(role, reject, unit)
        ' The Top frame's src is HTML-decoded, so &amp; becomes &.
        [Get](WebUtility.HtmlDecode(Regex.Match(frameset, "name=""Top"" src=""([^""]*)""").Groups(1).Value))
        ' BtnList is appended to the filters; passing BtnList in filters as well would make
        ' ToDictionary throw on the duplicate key.
        Dim script = Post(If(filters, New Dictionary(Of String, String)).Concat({New KeyValuePair(Of String, String)("BtnList", "列表")}).ToDictionary(Function(f) f.Key, Function(f) f.Value))
        ' The search page answers with a script that moves the Bottom frame; that target is
        ' fetched as the list page.
        Return [Get](Regex.Match(script, "parent.frames\['Bottom'\].location='([^']*)'").Groups(1).Value)
    End Function

    ' Word numbers of the rows shown, in order.
    Public Shared Function WordNums(html As String) As String
        Return String.Join(",", Regex.Matches(html, "LBAcmWordNum_\d+"">([^<]*)<").Select(Function(m) m.Groups(1).Value))
    End Function

    ' The check box of a row as rendered: "" hidden, else e.g. "checked disabled".
    Public Shared Function Box(html As String, row As Integer, Optional name As String = "CBdgSelect") As String
        ' Row 0 maps to ctl02 and row 8 to ctl10, padded to two digits. A row with no checkbox,
        ' such as a hidden one, gives "".
        Dim m = Regex.Match(html, "<input id=""DataGrid1_ctl" & (row + 2).ToString("00") & "_" & name & "_\d+"" type=""checkbox"" [^>]*?/>")
        If Not m.Success Then Return ""
        Return Trim(If(m.Value.Contains("checked"), "checked ", "unchecked ") & If(m.Value.Contains("disabled"), "disabled", ""))
    End Function

    Public Shared Function BoxName(row As Integer, Optional name As String = "CBdgSelect") As String
        ' Uses the same numbering with $ separators, giving the posted field name, e.g. row 0 →
        ' DataGrid1$ctl02$CBdgSelect.
        Return "DataGrid1$ctl" & (row + 2).ToString("00") & "$" & name
    End Function

    Public Function Alert() As String
        ' Text of the first alert on the page, or "" if there is none.
        Return Regex.Match(Page, "alert\('(.*?)'\);").Groups(1).Value
    End Function
End Class
