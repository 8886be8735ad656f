Imports System.Configuration

Namespace Global.ToolsFun

    Public Module WebDDListFun
        ' 以資料表的 Code、Name 欄位建立下拉選單
        Public Sub SetItems(ByVal parDDL As DropDownList, ByVal parDT As DataTable, _
                            Optional ByVal _MustSelect As String = Nothing, Optional ByVal _SelectedValue As String = Nothing, _
                            Optional ByVal _AutoSetIndex As Boolean = False, Optional ByVal _RemainItems As Boolean = False)
            ' The current value is read before Clear so it can be looked up again in the rebuilt
            ' list.
            Dim strOldValue As String = parDDL.SelectedValue
            parDDL.Items.Clear()
            ' A non-empty _MustSelect becomes a first item whose value is "".
            If _MustSelect <> Nothing Then parDDL.Items.Add(New ListItem(_MustSelect, ""))
            For Each MyRow As DataRow In parDT.Rows
                ' Concatenating with "" turns DBNull into an empty string, so a row with a null
                ' Name or Code still adds an item.
                parDDL.Items.Add(New ListItem(MyRow("Name") & "", MyRow("Code") & ""))
            Next
            Dim intIdx As Integer = FindIdx(parDDL.Items, strOldValue, False)
            ' The old selection is restored only when _RemainItems is True and the same value is
            ' still in the list; otherwise the control's default selection applies.
            If _RemainItems AndAlso intIdx > -1 Then parDDL.SelectedIndex = intIdx
        End Sub

        Public Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parByText As Boolean) As Integer
            For i As Integer = 0 To parItems.Count - 1
                If IIf(parByText, parItems(i).Text, parItems(i).Value) = parValue Then Return i
            Next
            Return -1
        End Function
    End Module

    Public Class WebDateFun
        ' 民國或西元日期文字 → yyyy/MM/dd；不是日期時傳回 ""
        Public Shared Function StrToDate(ByVal parText As String, ByVal parKind As Integer) As String
            ' Accepts "/", "-" or "." as separators, even mixed in one string; anything other than
            ' three parts made only of digits returns "".
            Dim aryPart() As String = Trim(parText & "").Split("/"c, "-"c, "."c)
            If aryPart.Length <> 3 Then Return ""
            For Each strPart As String In aryPart
                If strPart = "" OrElse Not strPart.All(AddressOf Char.IsDigit) Then Return ""
            Next
            Dim intYear As Integer = CInt(aryPart(0))
            ' A year under 1000 is read as a Republic of China year: "112/3/5" becomes 2023 and
            ' returns "2023/03/05", while "2023-02-30" fails the day check and returns "".
            If intYear < 1000 Then intYear += 1911
            If CInt(aryPart(1)) < 1 OrElse CInt(aryPart(1)) > 12 OrElse CInt(aryPart(2)) < 1 _
               OrElse CInt(aryPart(2)) > System.DateTime.DaysInMonth(intYear, CInt(aryPart(1))) Then Return ""
            Return New System.DateTime(intYear, CInt(aryPart(1)), CInt(aryPart(2))).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class MsDbFun
        Public Shared Function NewConn(ByVal parConnName As String, ByVal parConnStr As String) As SqlClient.SqlConnection
            ' Each call returns a new, closed connection built from the DBConnStr connection
            ' string in the configuration file.
            Return New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("DBConnStr").ConnectionString)
        End Function

        Public Shared Function GetDbTable(ByVal parSqlCm As SqlClient.SqlCommand, ByVal parCn As SqlClient.SqlConnection, _
                                          ByVal parTrans As SqlClient.SqlTransaction, ByVal parTimeOut As Integer) As DataTable
            Dim MyDT As New DataTable
            Using MyDA As New SqlClient.SqlDataAdapter(parSqlCm)
                MyDA.Fill(MyDT)   ' 連線關閉時由 Fill 開啟並關閉
            End Using
            Return MyDT
        End Function

        Public Shared Function GetDbVal(ByVal parSqlCm As SqlClient.SqlCommand, ByVal parCn As SqlClient.SqlConnection, _
                                        ByVal parTrans As SqlClient.SqlTransaction, ByVal parTimeOut As Integer) As Object
            ' The connection is opened only when it is closed, and only a connection opened here
            ' is closed again, so a connection inside a RunSql transaction stays open.
            Dim blnOpen As Boolean = parSqlCm.Connection.State = ConnectionState.Closed
            If blnOpen Then parSqlCm.Connection.Open()
            Try
                Return parSqlCm.ExecuteScalar()
            Finally
                If blnOpen Then parSqlCm.Connection.Close()
            End Try
        End Function

        Public Shared Sub CloseConn(ByVal parCn As SqlClient.SqlConnection)
            If parCn IsNot Nothing Then
                parCn.Close()
                parCn.Dispose()
            End If
        End Sub
    End Class

    Public Class WebMsgFun
        ' 在目前頁面以瀏覽器 alert 顯示訊息
        Public Shared Sub Show(ByVal parText As String)
            Dim MyPage As Page = CType(HttpContext.Current.Handler, Page)
            ' The message text is also the script key, so the same message registered twice in one
            ' request appears once. JavaScriptStringEncode stops quotes in the text from ending
            ' the alert string. The current handler must be a Page.
            MyPage.ClientScript.RegisterStartupScript(GetType(WebMsgFun), parText, _
                "alert('" & HttpUtility.JavaScriptStringEncode(parText) & "');", True)
        End Sub
    End Class

End Namespace
