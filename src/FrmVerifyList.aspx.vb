Imports System.Configuration
Imports System.Web.UI.WebControls


''' <summary>
''' Lists vouchers or payment lines in a paged DataGrid and writes review pass flags, cancellations
''' or batch rejections back to the database. Page_Load copies session values and query-string
''' filters into fields. GetGrid1DT then picks one of three SQL builders by the VisaStage value, and
''' LoadGrid1Data binds the result. DataGrid1_ItemDataBound turns each row's stored flags into
''' checkbox state, keeps the original flag in the checkbox ToolTip, and hides the checkbox on
''' repeated rows. BtnSave_Click walks the page's rows, compares each checkbox with its ToolTip, and
''' runs every update in one transaction, steered by the mod and RejectFun values.
''' </summary>
Public Class FrmVerifyList
    Inherits System.Web.UI.Page

    Private intDefYear, intDefMonth As Integer
    ''' <summary>
    ''' Date-range filters from the query string, compared as text against a yyyy/MM/dd string built
    ''' in SQL, so they only match correctly in zero-padded form such as 2023/05/01.
    ''' </summary>
    Private strBDate, strEDate As String
    ''' <summary>
    ''' Query-string filter values. A value left as Nothing or empty adds neither its SQL condition
    ''' nor its parameter.
    ''' </summary>
    Private strAccKind, strBgtSource, strBgtDepCode, strWorkDepCode, strBizCode As String
    Private strPlanCode, strOulCode, strPrePayFlag, strStaffCode, strWorkUserName As String
    ''' <summary>
    ''' strVisaStage picks the SQL builder, the column layout and which tables BtnSave_Click
    ''' updates. strAcmKidNum only matters when it is "3", which drops the kind filter.
    ''' </summary>
    Private strAcmWordNum, strPassFlag, strAcmMemo, strVisaStage, strAcmKidNum As String
    Private intOulYear As Integer
    Private strLoginUserNo, strLoginUserName, strDefDepNo, strAcmEmpNo As String
    ''' <summary>
    ''' Review level from the "mod" query value: "2", "3", "5" or anything else. It chooses which
    ''' pass flag each row shows and which update calls BtnSave_Click makes.
    ''' </summary>
    Public strModFlag As String
    ''' <summary>
    ''' "1" switches the page into batch-reject mode. Because the query value has "" appended, this
    ''' field is never Nothing, so comparing it with "1" cannot fail.
    ''' </summary>
    Dim strBatchRejectFlag As String = ""
    ''' <summary>
    ''' Filter on the production visa kind. GetGrid1DataSql0 and GetGrid1DataSql11 test it;
    ''' GetGrid1DataSql12 ignores it even though its parameter is still added.
    ''' </summary>
    Dim strProdVisaKind As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs before any session value is read, so the assignments below see whatever state this
        ' call leaves.
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        ' With late binding, a missing session entry converts to 0 here. That makes intDefYear > 0
        ' false, which drops the year filter and its parameter.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strLoginUserName = Session("Login_UserName")
        strLoginUserNo = Session("Login_UserNo")

        ' HtmlEncode changes characters such as & or < into entities, so a filter containing them
        ' is compared in encoded form. A missing key stays Nothing, which VB string comparison
        ' treats as empty.
        strBDate = Server.HtmlEncode(Request.QueryString("BDate"))
        strEDate = Server.HtmlEncode(Request.QueryString("EDate"))
        strAccKind = Server.HtmlEncode(Request.QueryString("acvAccKind"))
        strBgtSource = Server.HtmlEncode(Request.QueryString("acvBgtSource"))
        strBgtDepCode = Server.HtmlEncode(Request.QueryString("BgtDepCode"))
        strWorkDepCode = Server.HtmlEncode(Request.QueryString("WorkDepCode"))
        strPlanCode = Server.HtmlEncode(Request.QueryString("PlanCode"))
        strOulCode = Server.HtmlEncode(Request.QueryString("OulCode"))
        strPrePayFlag = Server.HtmlEncode(Request.QueryString("acvPrePayFlag"))
        strStaffCode = Server.HtmlEncode(Request.QueryString("acmEmpNo"))
        strWorkUserName = Server.HtmlEncode(Request.QueryString("StaffName"))
        ' Word number and memo are read without HtmlEncode, so they reach the SQL parameters
        ' exactly as typed.
        strAcmWordNum = Request.QueryString("AcmWordNum")
        strPassFlag = Server.HtmlEncode(Request.QueryString("PassFlag"))
        strAcmMemo = Request.QueryString("AcmMemo")
        strVisaStage = Server.HtmlEncode(Request.QueryString("VisaStage"))
        strAcmKidNum = Server.HtmlEncode(Request.QueryString("acmKidNum"))
        ' Val returns 0 for a missing or non-numeric value, and 0 leaves the outlay-year filter
        ' off.
        intOulYear = Val(Server.HtmlEncode(Request.QueryString("OulYear")))
        strAcmEmpNo = Server.HtmlEncode(Request.QueryString("acmEmpNo"))
        strModFlag = Server.HtmlEncode(Request.QueryString("mod"))
        ' Appending "" turns a missing value into an empty string, so the later comparisons with
        ' "1" always work on text.
        strBatchRejectFlag = Server.HtmlEncode(Request.QueryString("RejectFun")) & ""
        strProdVisaKind = Server.HtmlEncode(Request.QueryString("prodvisakind")) & ""

        ' Runs only on the first request. On postbacks the grid keeps its rows and checkbox states
        ' from view state, and BtnSave_Click depends on those restored controls.
        If Not IsPostBack Then
            ' << 設定退件存檔按紐 >>
            If strBatchRejectFlag = "1" Then
                BtnSave.Text = "退件存檔"
            Else
                ' Levels "2" and "3" show the pass-date box whose text BtnSave_Click reads. For
                ' other levels the box is hidden but still filled below, so BtnSave_Click can
                ' still read a date from it.
                Select Case strModFlag
                    Case "2"
                        Label2.Visible = True
                        TBPassDate.Visible = True
                        BtnSave.Text = "核支存檔"
                    Case "3"
                        Label2.Visible = True
                        TBPassDate.Visible = True
                        BtnSave.Text = "審核存檔"
                    Case Else
                        Label2.Visible = False
                        TBPassDate.Visible = False
                        BtnSave.Text = "審核存檔"
                End Select
            End If

            '-- 設定審核日期
            TBPassDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(System.DateTime.Today.Date)

            ' Binding here fires DataGrid1_ItemDataBound for each row, and that handler calls
            ' BindGrid1Data. The column switches below therefore apply after those.
            LoadGrid1Data()

            ' Stage "1" shows column 6 and stage "3" shows column 8. The other stages keep
            ' whatever visibility the markup and BindGrid1Data left.
            Select Case LCase(strVisaStage)
                Case "1"
                    DataGrid1.Columns(6).Visible = True
                Case "2"
                Case "3"
                    DataGrid1.Columns(8).Visible = True
                Case Else
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Requeries the whole result on each call and binds only the current page. First load, page
    ''' changes, page-size changes and a successful save all come through here.
    ''' </summary>
    Private Sub LoadGrid1Data()
        Dim MyDT As DataTable = GetGrid1DT()

        DataGrid1.DataSource = MyDT
        ' Commas are stripped before Val, so "1,000" becomes 1000. Empty, zero, negative or
        ' non-numeric text resets the size to 20.
        If Val(Replace(TBPageQty.Text, ",", "")) <= 0 Then
            TBPageQty.Text = 20
        End If
        ' Page size takes effect before the index check below, because the last valid page depends
        ' on it.
        DataGrid1.PageSize = Val(Replace(TBPageQty.Text, ",", ""))
        ' Keeps the current page inside range after the row count or page size changes. With 45
        ' rows and size 20, the last index is (45-1)\20 = 2, so index 3 drops to 2. With 0 rows,
        ' (-1)\20 truncates to 0.
        If DataGrid1.CurrentPageIndex > ((MyDT.Rows.Count - 1) \ DataGrid1.PageSize) Then
            DataGrid1.CurrentPageIndex = ((MyDT.Rows.Count - 1) \ DataGrid1.PageSize)
        End If
        ' Binding raises ItemDataBound once per row, and each row's checkbox state is set there.
        DataGrid1.DataBind()
    End Sub

    Private Function GetGrid1DT() As DataTable
        Dim Cm As New SqlClient.SqlCommand

        With Cm
            .CommandType = CommandType.Text
            ' The connection is handed to GetDbTable unopened.
            .Connection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)

            With .Parameters

                ' Stage "5" and stage "11" share GetGrid1DataSql11 and differ only in the kind
                ' value ("Other" or "Prod"). Stage "12" uses the nested-payment query, and every
                ' other stage, including "0", "1", "2" and "3", reads actVisa through
                ' GetGrid1DataSql0.
                Select Case strVisaStage
                    Case "5"
                        Cm.CommandText = GetGrid1DataSql11()
                        .Add(New SqlClient.SqlParameter("@parAcmKidNum", "Other"))
                    Case "11"
                        Cm.CommandText = GetGrid1DataSql11()
                        .Add(New SqlClient.SqlParameter("@parAcmKidNum", "Prod"))
                    Case "12"
                        Cm.CommandText = GetGrid1DataSql12()
                        .Add(New SqlClient.SqlParameter("@parAcmKidNum", "Prod"))
                    Case Else
                        Cm.CommandText = GetGrid1DataSql0()
                        .Add(New SqlClient.SqlParameter("@parAcmKidNum", "Prod"))
                End Select

                ' Each condition below matches the one in the SQL builders, so a parameter is
                ' present exactly when its placeholder is. @parAcmKidNum and @parPassFlag can be
                ' added without being referenced, and the text command accepts that.
                If strBDate <> Nothing Then .Add(New SqlClient.SqlParameter("@parBDate", strBDate))
                If strEDate <> Nothing Then .Add(New SqlClient.SqlParameter("@parEDate", strEDate))
                If intDefYear > 0 Then .Add(New SqlClient.SqlParameter("@parAcmYear", intDefYear))
                If intOulYear > 0 Then .Add(New SqlClient.SqlParameter("@parOulYear", intOulYear))
                ' Plan and outlay codes get a trailing % for the LIKE test, so code "12" matches
                ' "12", "120", "1234" and so on.
                If strOulCode <> Nothing Then .Add(New SqlClient.SqlParameter("@parOulCode", strOulCode & "%"))
                If strPlanCode <> Nothing Then .Add(New SqlClient.SqlParameter("@parPlanCode", strPlanCode & "%"))
                If strAccKind <> Nothing Then .Add(New SqlClient.SqlParameter("@parAccKind", strAccKind))
                If strBgtSource <> Nothing Then .Add(New SqlClient.SqlParameter("@parAcvBgtSource", strBgtSource))
                If strWorkDepCode <> Nothing Then .Add(New SqlClient.SqlParameter("@parWorkDepCode", strWorkDepCode))
                If strBgtDepCode <> Nothing Then .Add(New SqlClient.SqlParameter("@parBgtDepCode", strBgtDepCode))
                ' The StaffName value is bound to @parWorkUserNo, which the SQL compares with
                ' acmWorkUserNo.
                If strWorkUserName <> Nothing Then .Add(New SqlClient.SqlParameter("@parWorkUserNo", strWorkUserName))
                If strAcmWordNum <> Nothing Then .Add(New SqlClient.SqlParameter("@parAcmWordNum", strAcmWordNum))
                ' The memo is wrapped in % on both sides, making a contains-match against the memo
                ' column.
                If strAcmMemo <> Nothing Then .Add(New SqlClient.SqlParameter("@parAcmMemo", "%" & strAcmMemo & "%"))
                If strPassFlag <> Nothing Then .Add(New SqlClient.SqlParameter("@parPassFlag", strPassFlag))
                If strPrePayFlag <> Nothing Then .Add(New SqlClient.SqlParameter("@parAcvPrePayFlag", strPrePayFlag))
                If strAcmEmpNo <> Nothing Then .Add(New SqlClient.SqlParameter("@parAcmEmpNo", strAcmEmpNo))
                If strProdVisaKind <> Nothing Then .Add(New SqlClient.SqlParameter("@parProdVisaKind", strProdVisaKind))
            End With
        End With
        ' The returned DataTable is the grid's data source. LoadGrid1Data reads its row count to
        ' clamp the page index.
        Return ToolsFun.MsDbFun.GetDbTable(Cm, Nothing, Nothing, -1)

    End Function

    ''' <summary>
    ''' Voucher-level query over actVisa joined to actMain. Payment-key columns are returned as
    ''' constant 0, and acpPassFlag and cashTableCnt as fixed values, so the row shape matches the
    ''' two payment queries and the same grid template binds all three.
    ''' </summary>
    Private Function GetGrid1DataSql0() As String
        Dim MyStr As String
        ' << 查詢 actMain ,actVisa >> '審核類別、首筆、收入不顯現
        MyStr = " Select  " & vbCrLf _
          & "          V.acmYear, V.acmNo, V.acmNo As acmNoPrv, V.acvNo " & vbCrLf _
          & "          , 0 As acpPayYear, 0 As acpPayNo, 0 As acvSubNo " & vbCrLf _
          & "          , 0 As acpPayNo1, 0 As acvSubNo1 " & vbCrLf _
          & "          , IsNull(V.acvMemo, M.acmMemo) As acmMemo, M.acmPayName " & vbCrLf _
          & "          , IsNull(M.acmUnitPassFlag,'0') As acmUnitPassFlag, acmUnitPassUser, acmUnitPassDate " & vbCrLf _
          & "          , IsNull(M.acmPassFlag, '0') As acmAccPassFlag, acmPassUser As acmAccPassUser, acmPassDate As acmAccPassDate " & vbCrLf _
          & "          , IsNull((Select Max(acmProdAssFlag) From actMainProd MP Where MP.acmYear =V.acmYear And MP.acmNo = V.acmNo And MP.acmNo1=0), '0') As AcmSecPassFlag  " & vbCrLf _
          & "          , IsNull((Select Top 1 acmProdAssUser From actMainProd MP Where MP.acmYear =V.acmYear And MP.acmNo = V.acmNo And MP.acmNo1=0 ), '') As acmProdAssUser  " & vbCrLf _
          & "          , (Select Top 1 acmProdAssDate From actMainProd MP Where MP.acmYear =V.acmYear And MP.acmNo = V.acmNo And MP.acmNo1=0 ) As acmProdAssDate " & vbCrLf _
          & "          , '0' As acpPassFlag, '' As acpPassUser, Null As acpPassDate, Null As acpProdVisaKind " & vbCrLf _
          & "          , M.acmWorkUnitNo , IsNull(M.acmBgtUnitNo, acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
          & "          , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf _
          & "          , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As FullAcmWordNum " & vbCrLf _
          & "          , V.acvPlanCode, V.acvOutlayCode, V.acvOutlayYear, V.acvMoney " & vbCrLf _
          & "          , BD.dptName As BgtDepName, PN.plnPlanName As PlanName, O.oulOutlayName As OulName " & vbCrLf _
          & "          , (Select Count(acpPayNo) From actPay PD Where PD.acmYear=M.acmYear And PD.acmNo=IsNull(V.acmNo, M.acmNo)) As PCnt  " & vbCrLf _
          & "          , 0 As cashTableCnt  " & vbCrLf _
          & "      From actVisa V Join actMain M On M.acmYear =V.acmYear And M.acmNo=V.acmNo " & vbCrLf

        ' These terms follow the inner join's ON clause and extend it, which for an inner join
        ' filters like a WHERE term. acmYear 112, month 5 and a null day give LTRIM(2023)+'/05/01'
        ' = '2023/05/01', compared as text with @parBDate.
        If strBDate <> Nothing Then
            MyStr &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@parBDate " & vbCrLf
        End If
        If strEDate <> Nothing Then
            MyStr &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@parEDate " & vbCrLf
        End If

        ' Left joins only add display names for budget unit, plan and outlay. A missing code
        ' leaves the name null but keeps the row.
        MyStr &= " Left Join codDepartName BD On BD.dptCode= IsNull(M.acmBgtUnitNo, acmWorkUnitNo)  " & vbCrLf
        MyStr &= " Left Join codPlanCode PN On PN.codCodeVer= V.acvOutlayYear And PN.plnPlanCode=V.acvPlanCode   " & vbCrLf
        MyStr &= " Left Join codOutlayCode O On O.codCodeVer= V.acvOutlayYear And O.oulOutlayCode =V.acvOutlayCode  " & vbCrLf
        ' "Where 1=1" lets every optional filter below start with And, whichever ones are present.
        MyStr &= " Where 1=1 "

        ' Kind "3" removes the kind filter. The parameter is still added in GetGrid1DT and simply
        ' goes unused.
        If strAcmKidNum <> "3" Then
            MyStr &= "  And M.acmKidNum= @parAcmKidNum   " & vbCrLf
        End If
        ' Filters on the session year. The same year is written back in BtnSave_Click.
        If intDefYear > 0 Then
            MyStr &= " And  V.acmYear=@parAcmYear " & vbCrLf
        End If
        If intOulYear > 0 Then
            MyStr &= " And  V.acvOutlayYear=@parOulYear " & vbCrLf
        End If
        If strOulCode <> Nothing Then
            MyStr &= " And  V.acvOutlayCode Like @parOulCode " & vbCrLf
        End If
        If strPlanCode <> Nothing Then
            MyStr &= " And  V.acvPlanCode Like @parPlanCode " & vbCrLf
        End If
        If strAccKind <> Nothing Then
            MyStr &= " And  V.acvAccKind=@parAccKind " & vbCrLf
        End If
        If strBgtSource <> Nothing Then
            MyStr &= " And  V.acvBgtSourceCode=@parAcvBgtSource " & vbCrLf
        End If
        If strWorkDepCode <> Nothing Then
            MyStr &= " And  M.acmWorkUnitNo=@parWorkDepCode " & vbCrLf
        End If
        If strBgtDepCode <> Nothing Then
            ' Budget unit falls back to the work unit when acmBgtUnitNo is null, matching the
            ' acmBgtUnitNo column in the select list.
            MyStr &= " And  IsNull(M.acmBgtUnitNo, acmWorkUnitNo)=@parBgtDepCode " & vbCrLf
        End If
        If strWorkUserName <> Nothing Then
            MyStr &= " And M.acmWorkUserNo=@parWorkUserNo " & vbCrLf
        End If
        ' The word number searched is the first non-null of acmTopWordNum, acmSourWordNum and
        ' acmWordNum, the same value shown as acmWordNum.
        If strAcmWordNum <> Nothing Then
            MyStr &= " And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) =@parAcmWordNum " & vbCrLf
        End If
        ' The voucher-line memo wins over the header memo, as in the displayed acmMemo column.
        If strAcmMemo <> Nothing Then
            MyStr &= " And IsNull(acvMemo, acmMemo) Like @parAcmMemo " & vbCrLf
        End If
        ' A null prepay flag counts as '0', so a filter of "0" also matches rows where the flag
        ' was never set.
        If strPrePayFlag <> Nothing Then
            MyStr &= " And IsNull(V.acvPrePayFlag, '0')= @parAcvPrePayFlag" & vbCrLf
        End If
        If strAcmEmpNo <> Nothing Then
            MyStr &= " And M.acmEmpNo=@parAcmEmpNo " & vbCrLf
        End If
        If strProdVisaKind <> Nothing Then
            MyStr &= " And M.acmProdVisaKind=@parProdVisaKind" & vbCrLf
        End If
        ' The pass-flag filter follows the review level. "5" tests the unit flag, "3" the highest
        ' actMainProd flag for the voucher (over all its rows, not only acmNo1=0), and "2" the
        ' accounting flag. Other levels ignore PassFlag.
        Select Case strModFlag
            Case "5"
                If strPassFlag <> Nothing Then
                    MyStr &= " And IsNull(M.acmUnitPassFlag,'0')=@parPassFlag " & vbCrLf
                End If
            Case "3"
                If strPassFlag <> Nothing Then
                    MyStr &= " And IsNull((Select Max(acmProdAssFlag) From actMainProd MP Where MP.acmYear =V.acmYear And MP.acmNo = V.acmNo ), '0')=@parPassFlag " & vbCrLf
                End If
            Case "2"
                If strPassFlag <> Nothing Then
                    MyStr &= " And IsNull(M.acmPassFlag,'0')=@parPassFlag " & vbCrLf
                End If
        End Select

        ' Sorting by word number puts rows that share it next to each other.
        ' DataGrid1_ItemDataBound relies on that when it hides repeated checkboxes by comparing
        ' each row with the one before.
        MyStr &= " Order By acmWordNum "
        Return MyStr
    End Function

    ''' <summary>
    ''' Payment-line query over actPayVisa and actPay. It adds the payment keys, the payment pass
    ''' flag, the production visa kind, and a count of matching cashDtl1 rows that
    ''' DataGrid1_ItemDataBound uses to lock rows.
    ''' </summary>
    Private Function GetGrid1DataSql11() As String
        Dim MyStr As String
        ' << 查詢 actPayVisa  , actPay  , actMain >> '審核類別、首筆、支出
        MyStr = " Select  " & vbCrLf _
          & "          PV.acmYear, PV.acmNo, IsNull(PV.acmNoPrv, PV.acmNo) As acmNoPrv, PV.acvNo " & vbCrLf _
          & "          , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf _
          & "          , 0 As acpPayNo1, 0 As acvSubNo1 " & vbCrLf _
          & "          , IsNull(PV.acvMemo, P.acpMemo) As acmMemo, P.acpPayName " & vbCrLf _
          & "          , IsNull(M.acmUnitPassFlag,'0') As acmUnitPassFlag, acmUnitPassUser, acmUnitPassDate " & vbCrLf _
          & "          , IsNull(M.acmPassFlag, '0') As acmAccPassFlag, acmPassUser As acmAccPassUser, acmPassDate As acmAccPassDate " & vbCrLf _
          & "          , IsNull((Select Max(acmProdAssFlag) From actMainProd MP Where MP.acmYear =PV.acmYear And MP.acmNo = PV.acmNo And MP.acmNo1=0), '0') As AcmSecPassFlag  " & vbCrLf _
          & "          , IsNull((Select Top 1 acmProdAssUser From actMainProd MP Where MP.acmYear =PV.acmYear And MP.acmNo = PV.acmNo And MP.acmNo1=0 ), '0') As acmProdAssUser  " & vbCrLf _
          & "          , (Select Top 1 acmProdAssDate From actMainProd MP Where MP.acmYear =PV.acmYear And MP.acmNo = PV.acmNo And MP.acmNo1=0 ) As acmProdAssDate " & vbCrLf _
          & "          , P.acpPassFlag , P.acpPassUser, P.acpPassDate, IsNull(P.acpProdVisaKind,'0') As acpProdVisaKind  " & vbCrLf _
          & "          , M.acmWorkUnitNo , IsNull(M.acmBgtUnitNo, acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
          & "          , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf _
          & "          , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)+'-'+Convert(varchar,IsNull(P.acmNo1,0))+'-'+Convert(varchar,IsNull(PV.acmNo2,0))+'-'+Convert(varchar,IsNull(P.acpPayNo,0))  As FullAcmWordNum " & vbCrLf _
          & "          , PV.acvPlanCode, PV.acvOutlayCode, PV.acvOutlayYear, PV.acvMoney " & vbCrLf _
          & "          , BD.dptName As BgtDepName, PN.plnPlanName As PlanName, O.oulOutlayName As OulName " & vbCrLf _
          & "          , (Select Count(acpPayNo) From actPay PD Where PD.acmYear=M.acmYear And PD.acmNo=M.acmNo) As PCnt  " & vbCrLf _
          & "          , (Select Count(*) From cashDtl1 CD1 Where CD1.acmYear=PV.acmYear And CD1.acmNo=PV.acmNo And CD1.acvNo=PV.acvNo And CD1.acmNo1=PV.acmNo1 And CD1.acvNo1=PV.acvNo1 And CD1.acmNo2=PV.acmNo2 And CD1.acvNo2=PV.acvNo2 And CD1.acpPayYear =PV.acpPayYear And CD1.acpPayNo=PV.acpPayNo And CD1.acvSubNo=PV.acvSubNo ) As cashTableCnt  " & vbCrLf
        ' The payment is found under acmNoPrv when present, otherwise acmNo. The actMain join
        ' below uses the same rule, so header and payment line up.
        MyStr &= " From actPayVisa PV Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo   " & vbCrLf

        ' As in the voucher query, the date terms extend the inner join's ON clause, here built
        ' from the payment's own year, month and day. Day is not defaulted, so a null day makes
        ' the expression null and the row fails the range.
        If strBDate <> Nothing Then
            MyStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@parBDate " & vbCrLf
        End If
        If strEDate <> Nothing Then
            MyStr &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@parEDate " & vbCrLf
        End If
        ' Left join, so a payment without a header row still appears, with null header columns.
        ' The acmKidNum test below then excludes such rows unless kind "3" drops that test.
        MyStr &= " Left join actMain M On M.acmYear=PV.acmYear And M.acmNo= IsNull(PV.acmNoPrv, PV.acmNo)  "
        MyStr &= " Left Join codDepartName BD On BD.dptCode= IsNull(M.acmBgtUnitNo, acmWorkUnitNo)  " & vbCrLf
        MyStr &= " Left Join codPlanCode PN On PN.codCodeVer= PV.acvOutlayYear And PN.plnPlanCode=PV.acvPlanCode   " & vbCrLf
        MyStr &= " Left Join codOutlayCode O On O.codCodeVer= PV.acvOutlayYear And O.oulOutlayCode =PV.acvOutlayCode  " & vbCrLf

        ' Filters below follow the same pattern as GetGrid1DataSql0, but test the payment-visa
        ' columns (PV) where the voucher query tested V.
        MyStr &= " Where 1=1 "

        ' Stage "5" arrives with kind "Other" and stage "11" with "Prod". Here that value filters
        ' the header's acmKidNum.
        If strAcmKidNum <> "3" Then
            MyStr &= "  And M.acmKidNum= @parAcmKidNum   " & vbCrLf
        End If
        If intDefYear > 0 Then
            MyStr &= " And  PV.acmYear=@parAcmYear " & vbCrLf
        End If
        If intOulYear > 0 Then
            MyStr &= " And  PV.acvOutlayYear=@parOulYear " & vbCrLf
        End If
        If strOulCode <> Nothing Then
            MyStr &= " And  PV.acvOutlayCode Like @parOulCode " & vbCrLf
        End If
        If strPlanCode <> Nothing Then
            MyStr &= " And  PV.acvPlanCode Like @parPlanCode " & vbCrLf
        End If
        If strAccKind <> Nothing Then
            MyStr &= " And  PV.acvAccKind=@parAccKind " & vbCrLf
        End If
        If strBgtSource <> Nothing Then
            MyStr &= " And  PV.acvBgtSourceCode=@parAcvBgtSource " & vbCrLf
        End If
        If strWorkDepCode <> Nothing Then
            MyStr &= " And  M.acmWorkUnitNo=@parWorkDepCode " & vbCrLf
        End If
        If strBgtDepCode <> Nothing Then
            MyStr &= " And  IsNull(M.acmBgtUnitNo, acmWorkUnitNo)=@parBgtDepCode " & vbCrLf
        End If
        If strWorkUserName <> Nothing Then
            MyStr &= " And M.acmWorkUserNo=@parWorkUserNo " & vbCrLf
        End If
        ' FullAcmWordNum is built from the same word number plus the acmNo1, acmNo2 and payment
        ' numbers with nulls as 0. Word "A1", acmNo1 null, acmNo2 2 and payment 5 give "A1-0-2-5".
        ' The filter still compares only the base word number.
        If strAcmWordNum <> Nothing Then
            MyStr &= " And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) =@parAcmWordNum " & vbCrLf
        End If
        If strAcmMemo <> Nothing Then
            MyStr &= " And IsNull(PV.acvMemo, P.acpMemo) Like @parAcmMemo  " & vbCrLf
        End If
        If strPrePayFlag <> Nothing Then
            MyStr &= " And IsNull(PV.acvPrePayFlag, '0')= @parAcvPrePayFlag" & vbCrLf
        End If
        If strAcmEmpNo <> Nothing Then
            MyStr &= " And M.acmEmpNo=@parAcmEmpNo " & vbCrLf
        End If
        If strProdVisaKind <> Nothing Then
            ' The visa-kind filter reads the payment row here, while the voucher query reads the
            ' header.
            MyStr &= " And P.acpProdVisaKind=@parProdVisaKind" & vbCrLf
        End If
        ' At level "2" the payment's own pass flag is tested, not the header's accounting flag as
        ' in the voucher query.
        Select Case strModFlag
            Case "5"
                If strPassFlag <> Nothing Then
                    MyStr &= " And IsNull(M.acmUnitPassFlag,'0')=@parPassFlag " & vbCrLf
                End If
            Case "3"
                If strPassFlag <> Nothing Then
                    MyStr &= " And IsNull((Select Max(acmProdAssFlag) From actMainProd MP Where MP.acmYear =PV.acmYear And MP.acmNo = PV.acmNo ), '0')=@parPassFlag " & vbCrLf
                End If
            Case "2"
                If strPassFlag <> Nothing Then
                    MyStr &= " And IsNull(P.acpPassFlag,'0') =@parPassFlag " & vbCrLf
                End If
        End Select

        ' Word number comes first so rows of one voucher stay together. The remaining keys give a
        ' stable order within it for the duplicate-hiding comparison.
        MyStr &= " Order By acmWordNum, PV.acmNo, PV.acvNo, PV.acpPayNo, PV.acvSubNo "
        Return MyStr
    End Function

    ''' <summary>
    ''' Nested-payment query over actPayVisa1 and actPay1. Missing plan, outlay, kind, source and
    ''' prepay values are taken from the parent payment line, which is joined as one unit.
    ''' </summary>
    Private Function GetGrid1DataSql12() As String
        Dim MyStr As String
        ' << 查詢 actPayVisa1  , actPay1  , (actPayVisa  , actPay  , actMain ) >>
        MyStr = " Select  " & vbCrLf _
          & "          PV1.acmYear, PV1.acmNo, IsNull(PV1.acmNoPrv, PV1.acmNo) As acmNoPrv, PV1.acvNo " & vbCrLf _
          & "          , PV1.acpPayYear, PV1.acpPayNo, PV1.acvSubNo " & vbCrLf _
          & "          , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf _
          & "          , IsNull(PV1.acvMemo, P1.acpMemo) As acmMemo, P.acpPayName, P1.acpPassFlag As PassFlag " & vbCrLf _
          & "          , M.acmWorkUnitNo , IsNull(M.acmBgtUnitNo, acmWorkUnitNo) As acmBgtUnitNo " & vbCrLf _
          & "          , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) As acmWordNum " & vbCrLf _
          & "          , IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)+'-'+Convert(varchar,IsNull(PV1.acmNo1,0))+'-'+Convert(varchar,IsNull(PV1.acmNo2,0))+'-'+Convert(varchar,IsNull(P1.acpPayNo,0)) +'-'+Convert(varchar,IsNull(P1.acpPayNo1,0)) As FullAcmWordNum " & vbCrLf _
          & "          , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " & vbCrLf _
          & "          , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode " & vbCrLf _
          & "          , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear, PV1.acvMoney " & vbCrLf _
          & "          , BD.dptName As BgtDepName, PN.plnPlanName As PlanName, O.oulOutlayName As OulName " & vbCrLf
        ' The select list has no pass-flag, production-kind, PCnt or cashTableCnt columns under
        ' the names the other two queries use; the pass flag comes back as PassFlag.
        MyStr &= " From  " & vbCrLf
        ' actPay1 is matched on acpPayNoPrv, not acpPayNo, so each nested line finds the payment
        ' it was split from.
        MyStr &= "          actPayVisa1 PV1 Join actPay1 P1 On P1.acmYear = PV1.acmYear AND P1.acmNo = PV1.acmNo " & vbCrLf _
        & "                       AND P1.acpPayYear = PV1.acpPayYear AND  P1.acpPayNo = PV1.acpPayNoPrv " & vbCrLf _
        & "                       And P1.acpPayNo1 = PV1.acpPayNo1   " & vbCrLf
        If strBDate <> Nothing Then
            MyStr &= "AND (LTRIM(P1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@parBDate " & vbCrLf
        End If
        If strEDate <> Nothing Then
            MyStr &= "AND (LTRIM(P1.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@parEDate " & vbCrLf
        End If
        ' The parenthesised inner join is left-joined as a whole, so a nested line keeps its row
        ' even when the parent payment line or payment is missing. In that case the IsNull
        ' fallbacks below return the nested value or null.
        MyStr &= " Left Join ( " & vbCrLf _
        & " actPayVisa PV Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo  " & vbCrLf _
        & "            ) " & vbCrLf _
        & " On PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo = PV.acvNo " & vbCrLf _
        & "               And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf _
        & "               And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo" & vbCrLf
        ' The header is reached through the parent line (PV). A nested line without a parent has
        ' null header columns and is dropped by the kind test when that test is present.
        MyStr &= " Left join actMain M On M.acmYear=PV.acmYear And M.acmNo= IsNull(PV.acmNoPrv, PV.acmNo)  "
        MyStr &= " Left Join codDepartName BD On BD.dptCode= IsNull(M.acmBgtUnitNo, acmWorkUnitNo)  " & vbCrLf
        ' Code-name lookups use the same nested-then-parent fallback as the displayed plan and
        ' outlay columns, so names match the codes shown.
        MyStr &= " Left Join codPlanCode PN On PN.codCodeVer= IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) And PN.plnPlanCode= IsNull(PV1.acvPlanCode, PV.acvPlanCode )  " & vbCrLf
        MyStr &= " Left Join codOutlayCode O On O.codCodeVer= IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) And O.oulOutlayCode = IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) " & vbCrLf

        MyStr &= " Where 1=1 "

        ' The year filter below tests the parent line's year (PV.acmYear). A nested row with no
        ' parent therefore fails it whenever a session year is set.
        If strAcmKidNum <> "3" Then
            MyStr &= "  And M.acmKidNum= @parAcmKidNum   " & vbCrLf
        End If
        If intDefYear > 0 Then
            MyStr &= " And  PV.acmYear=@parAcmYear " & vbCrLf
        End If
        If intOulYear > 0 Then
            ' Outlay year, code, plan, account kind, budget source and prepay flag are all tested
            ' on the nested value first and the parent value second, matching the select list.
            MyStr &= " And  IsNull(PV1.acvOutlayYear, PV.acvOutlayYear)=@parOulYear " & vbCrLf
        End If
        If strOulCode <> Nothing Then
            MyStr &= " And  IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like  @parOulCode " & vbCrLf
        End If
        If strPlanCode <> Nothing Then
            MyStr &= " And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like @parPlanCode " & vbCrLf
        End If
        If strAccKind <> Nothing Then
            MyStr &= " And  IsNull(PV1.acvAccKind, PV.acvAccKind)=@parAccKind " & vbCrLf
        End If
        If strBgtSource <> Nothing Then
            MyStr &= " And  IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode)=@parAcvBgtSource " & vbCrLf
        End If
        If strWorkDepCode <> Nothing Then
            MyStr &= " And  M.acmWorkUnitNo=@parWorkDepCode " & vbCrLf
        End If
        If strBgtDepCode <> Nothing Then
            MyStr &= " And  IsNull(M.acmBgtUnitNo, acmWorkUnitNo)=@parBgtDepCode " & vbCrLf
        End If
        If strWorkUserName <> Nothing Then
            MyStr &= " And M.acmWorkUserNo=@parWorkUserNo " & vbCrLf
        End If
        If strAcmWordNum <> Nothing Then
            MyStr &= " And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) =@parAcmWordNum " & vbCrLf
        End If
        If strAcmMemo <> Nothing Then
            MyStr &= " And IsNull(PV1.acvMemo, P1.acpMemo) Like @parAcmMemo " & vbCrLf
        End If
        ' Unlike the other two queries, this pass-flag test does not depend on strModFlag; it
        ' always reads the nested payment's flag.
        If strPassFlag <> Nothing Then
            MyStr &= " And IsNull(P1.acpPassFlag,'0') =@parPassFlag " & vbCrLf
        End If
        If strPrePayFlag <> Nothing Then
            ' Prepay uses a double fallback: nested, then parent, then '0'.
            MyStr &= " And IsNull(IsNull(PV1.acvPrePayFlag, PV.acvPrePayFlag), '0')= @parAcvPrePayFlag" & vbCrLf
        End If
        If strAcmEmpNo <> Nothing Then
            MyStr &= " And M.acmEmpNo=@parAcmEmpNo " & vbCrLf
        End If
        ' Ordered by word number and then the nested keys, so one voucher's lines stay adjacent
        ' for the duplicate check.
        MyStr &= " Order By acmWordNum, PV1.acmNo, PV1.acvNo, PV1.acpPayNoPrv, PV1.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1 "
        Return MyStr
    End Function

    ''' <summary>
    ''' Called at the end of every ItemDataBound event, header and footer included, so it runs once
    ''' per item during each bind. Column changes that Page_Load makes after binding still win.
    ''' </summary>
    Private Sub BindGrid1Data()
        With DataGrid1
            ' Columns 1–3 are hidden on every bind. BtnSave_Click still reads cell 3 of each item
            ' for the voucher number it passes to the updates.
            .Columns(1).Visible = False
            .Columns(2).Visible = False
            .Columns(3).Visible = False
            ' Only stages "5" and "11" change columns here: column 6 is shown and column 8 hidden.
            ' Every other stage leaves them as they are.
            Select Case strVisaStage
                Case "0"
                Case "2"
                Case "3"
                Case "5", "11"
                    .Columns(6).Visible = True
                    .Columns(8).Visible = False
                Case "12"
                Case Else
            End Select


        End With
    End Sub

    ''' <summary>
    ''' Turns each data row's stored flags into checkbox state and records the original value in
    ''' ToolTip. BtnSave_Click later writes only rows whose Checked differs from that ToolTip.
    ''' </summary>
    Protected Sub DataGrid1_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' Header, footer, pager and separator items are skipped; only rows carrying data get
        ' checkbox handling.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            Dim intPCnt As Integer = 0
            ' Val turns the label text into a number, which goes back into a string. An empty
            ' label gives "0" and "1" stays "1", so the tests below compare normalised text.
            Dim strUnitPassFlag As String = Val(CType(e.Item.FindControl("LBUnitPass"), Label).Text)
            Dim strSecrearyPassFlag As String = Val(CType(e.Item.FindControl("LBSecPass"), Label).Text)
            Dim strAccPassFlag As String = Val(CType(e.Item.FindControl("LBAccPass"), Label).Text)
            Dim strPayPassFlag As String = Val(CType(e.Item.FindControl("LBPayPass"), Label).Text)
            intPCnt = Val(CType(e.Item.FindControl("LBPCnt"), Label).Text)

            '-- 取得勾選審核資料
            Dim MyCheckBox As CheckBox = CType(e.Item.FindControl("CBdgSelect"), CheckBox)
            ' Holds the production visa kind, normalised through Val like the pass flags.
            Dim strAcpProdVisaKind As String = Val(CType(e.Item.FindControl("LBAcpProdVisaKind"), Label).Text)
            ' This checkbox and CBdgSelect may be absent from the template, hence the Nothing
            ' checks before each is set.
            Dim MyCheckBoxProdVisaKind As CheckBox = CType(e.Item.FindControl("CBdgAcpProdVisaKind"), CheckBox)

            '-- Tooltip 放置 actpay.acpPassFlag TAG=0 (未勾選),TAG=1 (已勾選), TAG=2 (待出納登)
            If MyCheckBox IsNot Nothing Then
                ' The default state comes from the payment pass flag. The mod-specific branches
                ' below may overwrite both Checked and ToolTip.
                MyCheckBox.ToolTip = strPayPassFlag
                If MyCheckBox.ToolTip = "1" Then
                    MyCheckBox.Checked = True
                Else
                    MyCheckBox.Checked = False
                End If
            End If

            ' Starts disabled and mirroring the payment pass flag. Only the level "2", stage
            ' "5"/"11" branch can enable it.
            If MyCheckBoxProdVisaKind IsNot Nothing Then
                MyCheckBoxProdVisaKind.ToolTip = strPayPassFlag
                If MyCheckBoxProdVisaKind.ToolTip = "1" Then
                    MyCheckBoxProdVisaKind.Checked = True

                Else
                    MyCheckBoxProdVisaKind.Checked = False
                End If
                ' Disabled here so the kind checkbox is read-only on every other branch.
                MyCheckBoxProdVisaKind.Enabled = False
            End If

            ' Each level reads its own flag. Level "2" reads accounting (or production kind for
            ' payment stages), level "3" the secretary flag, and any other level the unit flag.
            ' Each also locks the box when a later stage has already acted.
            Select Case strModFlag
                Case "2"
                    Select Case LCase(strVisaStage)
                        ' For payment stages at level "2" only the kind checkbox is driven. Its
                        ' ToolTip becomes the stored kind, which BtnSave_Click compares with
                        ' Checked to decide whether to call UpdateAcpProdVisaKind.
                        Case "5", "11"
                            If MyCheckBoxProdVisaKind IsNot Nothing Then
                                ' Kind "1" starts checked, and any other value, including the "0"
                                ' default from the query, starts unchecked.
                                If strAcpProdVisaKind = "1" Then
                                    MyCheckBoxProdVisaKind.Checked = True
                                Else
                                    MyCheckBoxProdVisaKind.Checked = False
                                End If
                                MyCheckBoxProdVisaKind.ToolTip = strAcpProdVisaKind

                                ' Reject mode locks the kind checkbox, so its state cannot differ
                                ' from the stored value on save.
                                If strBatchRejectFlag & "" = "1" Then
                                    MyCheckBoxProdVisaKind.Enabled = False
                                Else
                                    If strModFlag = "2" Then
                                        ' A row with cashDtl1 records keeps the kind fixed; with
                                        ' none it can be changed. The nested check on strModFlag =
                                        ' "2" is always true inside this Case.
                                        If Val(CType(e.Item.FindControl("LBCashTableCnt"), Label).Text) > 0 Then
                                            MyCheckBoxProdVisaKind.Enabled = False
                                        Else
                                            MyCheckBoxProdVisaKind.Enabled = True
                                        End If
                                    Else
                                        MyCheckBoxProdVisaKind.Enabled = False
                                    End If
                                End If

                            End If


                        ' Voucher stages at level "2": the selection box shows the accounting
                        ' flag.
                        Case Else
                            If MyCheckBox IsNot Nothing Then
                                If strBatchRejectFlag & "" = "1" Then

                                Else
                                    ' Only sets Checked, never clears it, so a pay-flag "1" from
                                    ' above stays checked. In reject mode that earlier state is
                                    ' left untouched.
                                    If strAccPassFlag = "1" Then
                                        MyCheckBox.Checked = True
                                    End If
                                End If
                                ' strPayPassFlag is compared numerically here. Any payment row
                                ' (PCnt > 0) or a pay flag above 0 locks the accounting box.
                                If intPCnt > 0 OrElse strPayPassFlag > 0 Then
                                    MyCheckBox.Enabled = False
                                Else
                                    MyCheckBox.Enabled = True
                                End If
                                ' The ToolTip now holds the accounting flag, overwriting the pay
                                ' flag set above. BtnSave_Click's change test therefore compares
                                ' against the accounting flag.
                                MyCheckBox.ToolTip = strAccPassFlag
                            End If

                    End Select

                ' Level "3" shows the secretary flag. It is locked once accounting has passed,
                ' payments exist, or the payment has passed.
                Case "3"
                    If MyCheckBox IsNot Nothing Then
                        If strBatchRejectFlag & "" = "1" Then

                        Else
                            ' Only checks, never unchecks, so the pay-flag state set earlier can
                            ' remain.
                            If strSecrearyPassFlag = "1" Then
                                MyCheckBox.Checked = True
                            End If
                        End If
                        ' Flags are compared as numbers. "0" for all three with PCnt 0 leaves the
                        ' box editable, and any flag of "1" locks it.
                        If strAccPassFlag > 0 OrElse intPCnt > 0 OrElse strPayPassFlag > 0 Then
                            MyCheckBox.Enabled = False
                        Else
                            MyCheckBox.Enabled = True
                        End If
                        MyCheckBox.ToolTip = strSecrearyPassFlag
                    End If
                ' Any other level shows the unit flag. It is locked when the secretary, accounting
                ' or payment flag is set.
                Case Else
                    If MyCheckBox IsNot Nothing Then
                        If strBatchRejectFlag & "" = "1" Then
                            '-- 全部現有的勾選都要取消(請另外處理)，不要再設定打勾的動作
                        Else
                            ' Reject mode skips this, so existing ticks are not re-applied and the
                            ' row starts from the pay-flag state.
                            If strUnitPassFlag = "1" Then
                                MyCheckBox.Checked = True
                            End If

                        End If
                        If strSecrearyPassFlag > 0 OrElse strAccPassFlag > 0 OrElse strPayPassFlag > 0 Then
                            MyCheckBox.Enabled = False
                        Else
                            ' Outside stage 5, a voucher that already has payment rows keeps its
                            ' unit flag locked. In stage 5 payment rows do not block it.
                            If strVisaStage <> 5 AndAlso intPCnt > 0 Then
                                MyCheckBox.Enabled = False
                            Else
                                MyCheckBox.Enabled = True
                            End If

                        End If
                        ' The ToolTip becomes the unit flag, the baseline BtnSave_Click compares
                        ' with Checked.
                        MyCheckBox.ToolTip = strUnitPassFlag

                    End If
            End Select
            '主檔的傳票號碼 如果已經做現金或轉帳傳票，則不可再更新傳票號碼
            If Val(CType(e.Item.FindControl("LBCashTableCnt"), Label).Text) > 0 Then
                ' Once cash records exist, an already checked box is frozen and only an unchecked
                ' one can be ticked. This runs after every level branch and overrides their
                ' Enabled decisions.
                If MyCheckBox.Checked = False Then
                    MyCheckBox.Enabled = True
                Else
                    MyCheckBox.Enabled = False
                End If
            End If

            '-- 隱藏同列的重複資料
            If e.Item.ItemIndex > 0 Then
                ' Only rows after the first on the page are compared. ItemIndex restarts at 0 on
                ' each page, so every page's first row keeps its checkbox.
                Select Case LCase(strVisaStage)
                    Case "11"
                        ' For payment stages a row counts as repeated only when word number and
                        ' cells 5, 6 and 8 all match the previous row. A repeated row hides both
                        ' checkboxes, and BtnSave_Click then applies the last visible checkbox to
                        ' it.
                        If CType(e.Item.FindControl("LBAcmWordNum"), Label).Text = CType(DataGrid1.Items(e.Item.ItemIndex - 1).FindControl("LBAcmWordNum"), Label).Text And e.Item.Cells(5).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(5).Text And e.Item.Cells(6).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(6).Text And e.Item.Cells(8).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(8).Text Then
                            MyCheckBox.Visible = False
                            MyCheckBoxProdVisaKind.Visible = False
                        Else
                            MyCheckBox.Visible = True
                            MyCheckBoxProdVisaKind.Visible = True
                        End If
                    Case "5"
                        If CType(e.Item.FindControl("LBAcmWordNum"), Label).Text = CType(DataGrid1.Items(e.Item.ItemIndex - 1).FindControl("LBAcmWordNum"), Label).Text And e.Item.Cells(5).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(5).Text And e.Item.Cells(6).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(6).Text And e.Item.Cells(8).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(8).Text Then
                            MyCheckBox.Visible = False
                            MyCheckBoxProdVisaKind.Visible = False
                        Else
                            MyCheckBox.Visible = True
                            MyCheckBoxProdVisaKind.Visible = True
                        End If
                    ' Voucher stages treat every row with the previous row's word number as
                    ' repeated, so one checkbox governs all lines of a voucher. The previous row
                    ' is read from DataGrid1.Items during binding.
                    Case Else

                        ' Example: three lines of word "A1" sorted together show a checkbox only
                        ' on the first. On save, lines two and three take that first checkbox's
                        ' state.
                        If CType(e.Item.FindControl("LBAcmWordNum"), Label).Text = CType(DataGrid1.Items(e.Item.ItemIndex - 1).FindControl("LBAcmWordNum"), Label).Text Then
                            MyCheckBox.Visible = False
                            MyCheckBoxProdVisaKind.Visible = False
                        Else
                            MyCheckBox.Visible = True
                            MyCheckBoxProdVisaKind.Visible = True
                        End If

                End Select
            End If
        End If

        '-- 設定傳票類別 備註，欄位
        Call BindGrid1Data()
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Moves to the requested page and requeries. LoadGrid1Data clamps the index if the row count
    ''' has shrunk.
    ''' </summary>
    Protected Sub DataGrid1_PageIndexChanged(source As Object, e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        DataGrid1.CurrentPageIndex = e.NewPageIndex
        Call LoadGrid1Data()
    End Sub
    ''' <summary>
    ''' Writes the review result for every row on the current page in one transaction. RejectFun "1"
    ''' resets flags with a reject message; otherwise flags are set or cleared from the checkbox
    ''' states.
    ''' </summary>
    Protected Sub BtnSave_Click(sender As Object, e As System.EventArgs) Handles BtnSave.Click
        Dim CBSelect As CheckBox
        Dim i As Integer

        With DataGrid1

            Dim ChkSelect As CheckBox
            Dim strVisaTableName As String

            ' << 設定主檔表格名稱 actMain, actMain1, actMain2, actPay, actPay1 >> 
            Dim acvMainNo As Integer = -1
            ' Key holders set per stage. The stage-"0"/"2"/"3" values and the table names are not
            ' passed to the update calls below; only intAcpPayYear and intAcpPayNo are.
            Dim acvMainNo2 As Integer = -1
            Dim intAcpPayNo As Integer = 0
            Dim intAcpPayNo1 As Integer = 0
            Dim acvMainNo1 As Integer = 0
            Dim intPayNo As Integer = 0
            Dim intAcvSubNo As Integer = 0
            Dim intAcvSubNo1 As Integer = 0
            Dim intAcpPayYear As Integer = 0
            Dim strAcvTableName As String = ""
            ' Reset to -1 and 0 for each row, then set to 0 for every row that is written.
            Dim acvUnitPassFlag As Double
            Dim acvSecrearyPassFlag As Double

            ' << 建立資料庫連結 >> 
            Dim MyConn As SqlClient.SqlConnection
            ' One connection, command and transaction serve every call in the loop. Each helper
            ' gets all three, so a failure anywhere can roll back the whole page.
            Dim MyComm As SqlClient.SqlCommand
            Dim MyTrans As SqlClient.SqlTransaction
            MyConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)

            '資料庫連結
            MyConn.Open()
            ' The connection is opened before BeginTransaction, which requires an open connection.
            MyComm = MyConn.CreateCommand
            MyComm.CommandType = CommandType.Text

            '交易
            MyTrans = MyConn.BeginTransaction()

            MyComm.Connection = MyConn
            ' Every helper receives MyComm, so each statement runs inside MyTrans.
            MyComm.Transaction = MyTrans
            Dim dblPassAccAmt As Double
            Dim alErrMsgCode As New SortedList
            ' Val turns a missing or non-numeric setting into "0", so accounting data is deleted
            ' and re-linked only when the setting is numerically 1.
            Dim strAutoChkVisaToAccData As String = Val(ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")

            '-- 退件
            If strBatchRejectFlag & "" = "1" Then
                ' Reject branch: for each checked row, clears the pass flags for the current level
                ' and records MyRejectInfo with the helpers.
                Dim MyRejectInfo As String
                Dim acvUnitPassDate As String

                '--準備退件訊息
                MyRejectInfo = ""
                ' The message records the time and login name. Only levels "2", "3" and "5" set
                ' it; any other level leaves it empty and writes nothing in the loop.
                Select Case strModFlag
                    Case "2"
                        MyRejectInfo = "於 " & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "，由會計室(" & strLoginUserName & ")退件。"
                    Case "3"
                        MyRejectInfo = "於 " & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "，由秘書室(" & strLoginUserName & ")退件。"
                    Case "5"
                        MyRejectInfo = "於 " & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "，由預控人員(" & strLoginUserName & ")退件。"
                    Case Else
                End Select
                ' Everything from date parsing to the last update sits in this Try, so any
                ' exception rolls back every row processed so far.
                Try
                    '-- 設定審核日期
                    acvUnitPassDate = Trim(TBPassDate.Text)
                    ' Text that StrToDate cannot turn into a date, and an empty box, both fall
                    ' back to today's date.
                    If acvUnitPassDate <> "" Then
                        acvUnitPassDate = ToolsFun.WebDateFun.StrToDate(acvUnitPassDate, 0) & ""
                    End If
                    If acvUnitPassDate = "" Then
                        acvUnitPassDate = System.DateTime.Today.Date
                    End If

                    ' DataGrid1.Items holds only the current page's rows, so a reject affects only
                    ' what is on screen.
                    For i = 0 To DataGrid1.Items.Count - 1
                        ' Payment stages read year, payment and sub numbers from cells 5–7, and
                        ' stage "12" also cells 8–9. These cells are converted implicitly, so
                        ' blank or non-numeric text raises an exception and the whole batch rolls
                        ' back.
                        Select Case strVisaStage
                            Case "0"
                                acvMainNo = -1
                                acvMainNo1 = 0
                                acvMainNo2 = -1
                                intPayNo = 0
                                strVisaTableName = "actMain"
                                strAcvTableName = "actVisa"
                            Case "2"
                                acvMainNo = 0
                                acvMainNo1 = 0
                                acvMainNo2 = -1
                                intPayNo = 0
                                strVisaTableName = "actMain1"
                                strAcvTableName = "actVisa1"
                            Case "3"
                                acvMainNo = 0
                                acvMainNo2 = 0
                                acvMainNo1 = 0
                                intPayNo = 0
                                strVisaTableName = "actMain2"
                                strAcvTableName = "actVisa2"
                            Case "11", "5"
                                intAcpPayNo = DataGrid1.Items(i).Cells(6).Text
                                intAcpPayNo1 = 0
                                intAcvSubNo = Val(DataGrid1.Items(i).Cells(7).Text)
                                intAcpPayYear = Val(DataGrid1.Items(i).Cells(5).Text)
                                strVisaTableName = "actPay"
                                strAcvTableName = "actPayVisa"
                            Case "12"
                                intAcpPayNo = DataGrid1.Items(i).Cells(6).Text
                                intAcpPayNo1 = DataGrid1.Items(i).Cells(8).Text
                                intAcvSubNo = Val(DataGrid1.Items(i).Cells(7).Text)
                                intAcvSubNo1 = Val(DataGrid1.Items(i).Cells(9).Text)
                                intAcpPayYear = Val(DataGrid1.Items(i).Cells(5).Text)
                                strVisaTableName = "actPay1"
                                strAcvTableName = "actPayVisa1"
                        End Select
                        ' The grouping rule: a visible checkbox starts a group and becomes
                        ' CBSelect, and a hidden one reuses CBSelect. This mirrors the
                        ' repeated-row hiding done at bind time.
                        ChkSelect = .Items(i).FindControl("CBdgSelect")
                        If ChkSelect.Visible = True Then
                            CBSelect = .Items(i).FindControl("CBdgSelect")
                            dblPassAccAmt = 0
                        Else
                            ' A hidden checkbox only occurs after a visible row on the same page,
                            ' so CBSelect has already been set when this branch runs.
                            ChkSelect = CBSelect
                        End If
                        ' Only checked rows (or rows following a checked group leader) get reset
                        ' below. Unchecked rows are left as they are.
                        acvUnitPassFlag = -1
                        acvSecrearyPassFlag = 0
                        If ChkSelect.Checked = True Then
                            acvUnitPassFlag = 0
                            acvSecrearyPassFlag = 0
                            '-- 累加金額
                            dblPassAccAmt += acvUnitPassFlag

                            '-- 更新關聯檔案的審核註記
                            Select Case strModFlag
                                Case "2"
                                    Select Case strVisaStage
                                        ' Stage "0" resets accounting, secretary and unit flags on
                                        ' actMain. The secretary and unit resets carry the login
                                        ' name with "-(代)" appended, and the unit reset also
                                        ' carries the pass date.
                                        Case "0"

                                            Dim LBUnitPass As Label = .Items(i).FindControl("LBUnitPass")
                                            Dim LBSecPass As Label = .Items(i).FindControl("LBSecPass")
                                            '-- 更新會計註記
                                            '-- 更新帳務資料狀態註記
                                            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag(
                                                "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), "0", "",
                                                strLoginUserName, -1, -1, -1, MyRejectInfo, MyConn, MyComm, MyTrans, Nothing)

                                            ' The secretary reset uses intDefYear and the cell-3
                                            ' number, like the accounting reset above, so all
                                            ' three updates hit the same voucher.
                                            DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(
                                                intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), 0, "0", strLoginUserName & "-(代)",
                                                Nothing, -1, MyRejectInfo, MyConn, MyComm, MyTrans, Nothing)

                                            ' The parsed pass date is passed here, while the
                                            ' stage-"5" unit reset below passes Nothing.
                                            DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                                "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), "0", acvUnitPassDate, strLoginUserName & "-(代)",
                                                0, -1, -1, MyRejectInfo, MyConn, MyComm, MyTrans, Nothing)

                                        ' Stage "5" removes the accounting link first when the
                                        ' setting is on, then resets the header and payment
                                        ' accounting flags and the unit flag. Last, it sets the
                                        ' final flag with kind "12".
                                        Case "5"
                                            Dim LBUnitPass As Label = .Items(i).FindControl("LBUnitPass")
                                            Dim LBSecPass As Label = .Items(i).FindControl("LBSecPass")
                                            ' The delete runs before the flag resets, so the
                                            ' accounting data is gone by the time the flags read
                                            ' "0".
                                            If strAutoChkVisaToAccData = "1" Then

                                                Call DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, _
                                                                          DataGrid1.Items(i).Cells(3).Text, 0, 0, _
                                                                          intAcpPayYear, intAcpPayNo, 0, _
                                                                          MyComm, MyConn, MyTrans)
                                            End If
                                            '-- 更新會計註記
                                            '-- 更新帳務資料狀態註記
                                            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag(
                                                "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), "0", acvUnitPassDate, strLoginUserName,
                                                -1, -1, -1, MyRejectInfo, MyConn, MyComm, MyTrans, Nothing)

                                            ' Resets the pass flag on the actPay row identified by
                                            ' voucher, payment year and payment number taken from
                                            ' the grid cells.
                                            DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag(
                                                "actPay", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), intAcpPayYear, intAcpPayNo,
                                                "0", Nothing, -1, 0, MyRejectInfo, strLoginUserName,
                                                -1, 0, MyConn, MyComm, MyTrans, Nothing)

                                            DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                                "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), "0", Nothing, strLoginUserName & "-(代)",
                                                0, -1, -1, MyRejectInfo, MyConn, MyComm, MyTrans, Nothing)

                                            ' Keyed by the word-number label text rather than the
                                            ' cell-3 number.
                                            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(
                                                intDefYear, CType(DataGrid1.Items(i).FindControl("LBAcmWordNum"), Label).Text, "0", acvUnitPassDate, Nothing,
                                                "12", MyComm, MyConn, MyTrans)

                                        ' Stage "11" touches only the payment: it deletes the
                                        ' accounting link, resets the actPay flag and updates the
                                        ' final flag. The actMain flags are left alone.
                                        Case "11"
                                            If strAutoChkVisaToAccData = "1" Then

                                                Call DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, _
                                                         DataGrid1.Items(i).Cells(3).Text, 0, 0, _
                                                         intAcpPayYear, intAcpPayNo, 0, _
                                                         MyComm, MyConn, MyTrans)
                                            End If
                                            '-- 更新帳務資料狀態註記
                                            DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag(
                                                "actPay", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), intAcpPayYear, intAcpPayNo,
                                                "0", Nothing, -1, 0, MyRejectInfo, strLoginUserName,
                                                -1, 0, MyConn, MyComm, MyTrans, Nothing)

                                            '-- 更新主檔確認最後傳票類別
                                            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(
                                                intDefYear, CType(DataGrid1.Items(i).FindControl("LBAcmWordNum"), Label).Text, "0", acvUnitPassDate, Nothing,
                                                "12", MyComm, MyConn, MyTrans)
                                        Case Else

                                    End Select
                                ' Level "3" resets the secretary flag under the login name and the
                                ' unit flag under the proxy name. The unit call passes Nothing
                                ' instead of MyRejectInfo.
                                Case "3"
                                    Dim LBUnitPass As Label = .Items(i).FindControl("LBUnitPass")
                                    Dim strOldUserName1 As String = ""
                                    DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), 0, "0", strLoginUserName, Nothing, -1,
                                        MyRejectInfo, MyConn, MyComm, MyTrans, Nothing)

                                    DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                        "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), "0", Nothing, strLoginUserName & "-(代)",
                                        0, -1, -1, Nothing, MyConn, MyComm, MyTrans, Nothing)

                                ' Level "5" resets only the unit flag, under the login name.
                                Case "5"
                                    DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                        "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), "0", Nothing, strLoginUserName,
                                        0, -1, -1, MyRejectInfo, MyConn, MyComm, MyTrans, Nothing)

                            End Select
                        End If
                    Next i

                    ' << 提交資料庫異動 >>
                    MyTrans.Commit()
                    ' The message and the refresh run only after a successful commit. Reloading
                    ' redraws the checkboxes from the updated flags.
                    ToolsFun.WebMsgFun.Show("退件成功。")
                    Call LoadGrid1Data()

                Catch ex As Exception
                    ' Rollback undoes every row in the batch, and the exception message is shown.
                    MyTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Finally
                    ' << 釋放資料庫記錄 >>
                    MyComm.Dispose()
                    ' The transaction and connection are released whether the commit succeeded or
                    ' not.
                    MyTrans.Dispose()
                    ToolsFun.MsDbFun.CloseConn(MyConn)
                End Try
            Else
                ' Passed as the memo to every save-branch update, and always empty here.
                Dim strUpdateMemo As String = ""
                Try

                    ' Same row walk and group-leader rule as the reject branch. Each row's keys
                    ' are derived before any update.
                    For i = 0 To DataGrid1.Items.Count - 1
                        ' << 設定資料欄位(非實際資料庫欄位) >> 
                        ChkSelect = .Items(i).FindControl("CBdgSelect")
                        ' A visible checkbox becomes the leader. A hidden one borrows the leader's
                        ' state and ToolTip, so the whole group follows the first row's change.
                        If ChkSelect.Visible = True Then
                            CBSelect = .Items(i).FindControl("CBdgSelect")
                            dblPassAccAmt = 0
                        Else
                            ChkSelect = CBSelect
                        End If

                        ' << 設定異動資料table的欄位 >> 
                        Select Case strVisaStage
                            ' Same per-stage key derivation as the reject branch, with the same
                            ' implicit conversions of cells 6 and 8.
                            Case "0"
                                acvMainNo = -1
                                acvMainNo1 = 0
                                acvMainNo2 = -1
                                intPayNo = 0
                                strVisaTableName = "actMain"
                                strAcvTableName = "actVisa"
                            Case "2"
                                acvMainNo = 0
                                acvMainNo1 = 0
                                acvMainNo2 = -1
                                intPayNo = 0
                                strVisaTableName = "actMain1"
                                strAcvTableName = "actVisa1"
                            Case "3"
                                acvMainNo = 0
                                acvMainNo2 = 0
                                acvMainNo1 = 0
                                intPayNo = 0
                                strVisaTableName = "actMain2"
                                strAcvTableName = "actVisa2"
                            Case "11", "5"
                                intAcpPayNo = DataGrid1.Items(i).Cells(6).Text
                                intAcpPayNo1 = 0
                                intAcvSubNo = Val(DataGrid1.Items(i).Cells(7).Text)
                                intAcpPayYear = Val(DataGrid1.Items(i).Cells(5).Text)
                                strVisaTableName = "actPay"
                                strAcvTableName = "actPayVisa"
                            Case "12"
                                intAcpPayNo = DataGrid1.Items(i).Cells(6).Text
                                intAcpPayNo1 = DataGrid1.Items(i).Cells(8).Text
                                intAcvSubNo = Val(DataGrid1.Items(i).Cells(7).Text)
                                intAcvSubNo1 = Val(DataGrid1.Items(i).Cells(9).Text)
                                intAcpPayYear = Val(DataGrid1.Items(i).Cells(5).Text)
                                strVisaTableName = "actPay1"
                                strAcvTableName = "actPayVisa1"
                        End Select

                        '-- 設定初始值
                        acvUnitPassFlag = -1
                        acvSecrearyPassFlag = 0
                        ' << 更新資料 >>
                        Dim MyCheckBoxProdVisaKind As CheckBox = DataGrid1.Items(i).FindControl("CBdgAcpProdVisaKind")
                        ' The kind update runs only for an editable, visible kind checkbox whose
                        ' state differs from its ToolTip. Rows locked by cash records or reject
                        ' mode are skipped.
                        If MyCheckBoxProdVisaKind.Enabled = True AndAlso MyCheckBoxProdVisaKind.Visible = True Then

                            ' Writes "1" or "0" for the kind on the payment matched by word number
                            ' and payment number.
                            If IIf(MyCheckBoxProdVisaKind.Checked, "1", "0") <> MyCheckBoxProdVisaKind.ToolTip Then
                                DB.BaseSql.DAT.BasePayMDL.UpdateAcpProdVisaKind(intDefYear, _
                                                      CType(DataGrid1.Items(i).FindControl("LBAcmWordNum"), Label).Text _
                                                      , intAcpPayNo, _
                                                      IIf(MyCheckBoxProdVisaKind.Checked, "1", "0"), strLoginUserName, _
                                                      "1", _
                                                      MyComm, MyConn, MyTrans)


                            End If

                        End If
                        ' A row is written when the selection box changed from its ToolTip in
                        ' either direction or the kind changed. Example: ToolTip "1" and now
                        ' unchecked takes the cancel path; ToolTip "1" and still checked writes
                        ' nothing.
                        If (ChkSelect.Checked = True And ChkSelect.ToolTip = "0") Or _
                            (ChkSelect.ToolTip = "1" AndAlso ChkSelect.Checked = False) OrElse _
                            IIf(MyCheckBoxProdVisaKind.Checked, "1", "0") <> MyCheckBoxProdVisaKind.ToolTip Then

                            acvUnitPassFlag = 0
                            acvSecrearyPassFlag = 0
                            '-- 累加金額
                            dblPassAccAmt += acvUnitPassFlag

                            ' Holds the date written with the flags. It is cleared when a pass is
                            ' withdrawn, so the helpers store no date.
                            Dim strUnitPassDate As String '-- 主檔會計審核
                            Select Case strModFlag
                                Case "2"
                                    Select Case strVisaStage
                                        ' Stage "0": on cancel, proxy ("-(代)") entries in the
                                        ' secretary and unit labels are cleared. The checks below
                                        ' then also reset those flags under the proxy name;
                                        ' entries made by a named reviewer are kept.
                                        Case "0"
                                            '-- 設定審核日期
                                            strUnitPassDate = Trim(TBPassDate.Text)
                                            If strUnitPassDate <> "" Then
                                                strUnitPassDate = ToolsFun.WebDateFun.StrToDate(strUnitPassDate, 0) & ""
                                            End If
                                            If strUnitPassDate = "" Then
                                                strUnitPassDate = System.DateTime.Today.Date
                                            End If

                                            Dim LBUnitPass As Label = .Items(i).FindControl("LBUnitPass")
                                            Dim LBSecPass As Label = .Items(i).FindControl("LBSecPass")

                                            ' Runs the date conversion again on a value already
                                            ' converted above. On cancel the date becomes empty.
                                            If ChkSelect.Checked = True Then
                                                If strUnitPassDate <> "" Then
                                                    strUnitPassDate = ToolsFun.WebDateFun.StrToDate(strUnitPassDate, 0) & ""
                                                End If
                                                If strUnitPassDate = "" Then
                                                    strUnitPassDate = System.DateTime.Today.Date
                                                End If
                                            Else
                                                '-- 若是取消審核會計室，必須同時取消付款的審核會計室資料
                                                strUnitPassDate = ""
                                                '-- 清除審核人員 ，若是秘書室是 Admin-(代)    
                                                If LBSecPass.ToolTip.IndexOf("｜") > 0 Then
                                                    ' The test needs "｜" past position 0. For ToolTip
                                                    ' "user-(代)｜date" the first part ends in "-(代)"
                                                    ' (four characters), so the ToolTip is cleared and
                                                    ' the secretary flag gets rewritten.
                                                    Dim CheckAdmin As String
                                                    CheckAdmin = LBSecPass.ToolTip.Split("｜")(0)
                                                    If Right(CheckAdmin, 4) = "-(代)" Then
                                                        LBSecPass.ToolTip = ""
                                                    End If
                                                End If
                                                '-- 清除審核人員 ，若是會計室是 Admin-(代)         
                                                If LBUnitPass.ToolTip.IndexOf("｜") > 0 Then
                                                    ' Same check for the unit label. A proxy entry is
                                                    ' cleared so the unit flag is reset with the
                                                    ' accounting cancel.
                                                    Dim CheckAdmin As String
                                                    CheckAdmin = LBUnitPass.ToolTip.Split("｜")(0)
                                                    If Right(CheckAdmin, 4) = "-(代)" Then
                                                        LBUnitPass.ToolTip = ""
                                                    End If
                                                End If
                                            End If

                                            '-- 更新會計註記
                                            '-- 更新帳務資料狀態註記
                                            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag(
                                                "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), IIf(strBatchRejectFlag & "" = "1", "0", IIf(ChkSelect.Checked = True, "1", "0")), strUnitPassDate,
                                                strLoginUserName,
                                                -1, -1, -1, strUpdateMemo, MyConn, MyComm, MyTrans, Nothing)
                                            '-- 秘書室的註記
                                            If LBSecPass.ToolTip.Replace("｜", "") = "" Then
                                                ' Writes only when the label ToolTip is empty once
                                                ' "｜" is removed: either nothing was recorded or a
                                                ' proxy entry was just cleared. Inside this branch
                                                ' strBatchRejectFlag is never "1", so the flag
                                                ' follows the checkbox.
                                                DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(
                                                    intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), 0, IIf(strBatchRejectFlag & "" = "1", "0", IIf(ChkSelect.Checked = True, "1", "0")), strLoginUserName & "-(代)",
                                                    Nothing, -1, Nothing, MyConn, MyComm, MyTrans, Nothing)
                                            End If
                                            '-- 會計室的註記
                                            If LBUnitPass.ToolTip.Replace("｜", "") = "" Then
                                                ' The unit flag is set together with accounting
                                                ' under the proxy name only when no named unit
                                                ' reviewer is recorded.
                                                DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                                    "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), IIf(strBatchRejectFlag & "" = "1", "0", IIf(ChkSelect.Checked = True, "1", "0")), strUnitPassDate, strLoginUserName & "-(代)",
                                                    0, -1, -1, Nothing, MyConn, MyComm, MyTrans, Nothing)
                                            End If

                                        ' Stage "5" parses the date only when the box is checked.
                                        ' It deletes and re-creates the accounting link around the
                                        ' header, payment and unit flag updates, then sets the
                                        ' final flag.
                                        Case "5"
                                            '-- 設定審核日期
                                            strUnitPassDate = Trim(TBPassDate.Text)

                                            Dim LBUnitPass As Label = .Items(i).FindControl("LBUnitPass")
                                            Dim LBSecPass As Label = .Items(i).FindControl("LBSecPass")

                                            ' An empty date after trimming becomes today.
                                            ' Unparseable text also ends as today, because
                                            ' StrToDate's empty result is caught by the second
                                            ' test.
                                            If ChkSelect.Checked = True Then
                                                If strUnitPassDate <> "" Then
                                                    strUnitPassDate = ToolsFun.WebDateFun.StrToDate(strUnitPassDate, 0) & ""
                                                End If
                                                If strUnitPassDate = "" Then
                                                    strUnitPassDate = System.DateTime.Today.Date
                                                End If
                                            Else
                                                strUnitPassDate = ""
                                                '-- 清除審核人員 ，若是秘書室是 Admin-(代)    
                                                If LBSecPass.ToolTip.Replace("｜", "") <> "" Then
                                                    ' Here any non-empty ToolTip is examined, not only
                                                    ' one with "｜" past position 0 as in stage "0".
                                                    Dim CheckAdmin As String
                                                    CheckAdmin = LBSecPass.ToolTip.Split("｜")(0)
                                                    If Right(CheckAdmin, 4) = "-(代)" Then
                                                        LBSecPass.ToolTip = ""
                                                    End If
                                                End If
                                                '-- 清除審核人員 ，若是會計室是 Admin-(代)         
                                                If LBUnitPass.ToolTip.Replace("｜", "") <> "" Then
                                                    Dim CheckAdmin As String
                                                    CheckAdmin = LBUnitPass.ToolTip.Split("｜")(0)
                                                    If Right(CheckAdmin, 4) = "-(代)" Then
                                                        LBUnitPass.ToolTip = ""
                                                    End If
                                                End If
                                            End If

                                            ' The old link is deleted before the flags change,
                                            ' whether the row is being passed or cancelled. After
                                            ' a cancel it stays deleted.
                                            If strAutoChkVisaToAccData = "1" Then

                                                Call DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, _
                                                             Val(DataGrid1.Items(i).Cells(3).Text), 0, 0, _
                                                             intAcpPayYear, intAcpPayNo, 0, _
                                                             MyComm, MyConn, MyTrans)
                                            End If

                                            ' The header accounting flag and date follow the
                                            ' checkbox. A cancel writes "0" with an empty date.
                                            DB.BaseSql.DAT.BaseAct.UpdateAccPassFlag(
                                                "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate,
                                                strLoginUserName,
                                                -1, -1, -1, strUpdateMemo, MyConn, MyComm, MyTrans, Nothing)

                                            ' The payment row gets the same flag and date as the
                                            ' header in this stage.
                                            DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag(
                                                "actPay", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), intAcpPayYear, intAcpPayNo,
                                                IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate, -1, 0, strUpdateMemo, strLoginUserName,
                                                -1, 0, MyConn, MyComm, MyTrans, Nothing)

                                            ' The unit flag is updated under the proxy name only
                                            ' when no named unit reviewer is recorded.
                                            If LBUnitPass.ToolTip.Replace("｜", "") = "" Then
                                                DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                                    "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate, strLoginUserName & "-(代)",
                                                    0, -1, -1, Nothing, MyConn, MyComm, MyTrans, Nothing)
                                            End If

                                            ' The link is re-created only for a checked row, after
                                            ' both flags are already "1" inside the same
                                            ' transaction.
                                            If strAutoChkVisaToAccData = "1" Then
                                                If ChkSelect.Checked = True Then
                                                    ' Called with the voucher number and payment keys,
                                                    ' the nested keys as 0, and kind "0" with an empty
                                                    ' text argument.
                                                    DB.BaseSql.DAT.PayVisaToAccData.ChkAccExchNo(intDefYear, _
                                                                Val(DataGrid1.Items(i).Cells(3).Text), 0, 0, _
                                                                0, 0, 0, _
                                                                intAcpPayYear, intAcpPayNo, 0, 0, _
                                                                "0", "", _
                                                                MyComm, MyConn, MyTrans, 0)
                                                End If
                                            End If

                                            '-- 更新主檔確認最後傳票類別
                                            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(
                                                intDefYear, CType(DataGrid1.Items(i).FindControl("LBAcmWordNum"), Label).Text, IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate, Nothing,
                                                "12", MyComm, MyConn, MyTrans)

                                        ' Stage "11" works on the payment only: it deletes the
                                        ' link, sets the actPay flag, updates the final flag, and
                                        ' re-links when checked.
                                        Case "11"
                                            If ChkSelect.Checked = True Then
                                                '-- 設定審核日期
                                                strUnitPassDate = Trim(TBPassDate.Text)
                                                If strUnitPassDate <> "" Then
                                                    strUnitPassDate = ToolsFun.WebDateFun.StrToDate(strUnitPassDate, 0) & ""
                                                End If
                                                If strUnitPassDate = "" Then
                                                    strUnitPassDate = System.DateTime.Today.Date
                                                End If
                                            Else
                                                strUnitPassDate = ""
                                            End If

                                            '-- 釋放付款資料
                                            '-- 剔除原有資料
                                            If strAutoChkVisaToAccData = "1" Then

                                                ' The deletion runs for both checked and unchecked
                                                ' rows, so a cancelled payment loses its accounting
                                                ' link.
                                                Call DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, _
                                                             Val(DataGrid1.Items(i).Cells(3).Text), 0, 0, _
                                                             intAcpPayYear, intAcpPayNo, 0, _
                                                             MyComm, MyConn, MyTrans)
                                            End If
                                            '-- 更新帳務資料狀態註記
                                            DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag(
                                                "actPay", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), intAcpPayYear, intAcpPayNo,
                                                IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate, -1, 0, strUpdateMemo, strLoginUserName,
                                                -1, 0, MyConn, MyComm, MyTrans, Nothing)

                                            '-- 更新主檔確認最後傳票類別
                                            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(
                                                intDefYear, CType(DataGrid1.Items(i).FindControl("LBAcmWordNum"), Label).Text, IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate, Nothing,
                                                "12", MyComm, MyConn, MyTrans)

                                            ' Re-links only after the payment flag and final flag
                                            ' are written in this transaction.
                                            If strAutoChkVisaToAccData = "1" Then
                                                If ChkSelect.Checked = True Then
                                                    DB.BaseSql.DAT.PayVisaToAccData.ChkAccExchNo(intDefYear, _
                                                                Val(DataGrid1.Items(i).Cells(3).Text), 0, 0, _
                                                                0, 0, 0, _
                                                                intAcpPayYear, intAcpPayNo, 0, 0, _
                                                                "0", "", _
                                                                MyComm, MyConn, MyTrans, 0)
                                                End If
                                            End If
                                        Case Else

                                    End Select
                                ' Level "3" parses the date first, with today as the fallback for
                                ' empty or unparseable text. A cancel then empties it.
                                Case "3"
                                    '-- 設定審核日期
                                    strUnitPassDate = Trim(TBPassDate.Text)
                                    ' An empty box gives today directly; otherwise StrToDate is
                                    ' tried, falling back to today when it returns nothing.
                                    If strUnitPassDate = "" Then
                                        strUnitPassDate = System.DateTime.Today.Date
                                    Else
                                        strUnitPassDate = ToolsFun.WebDateFun.StrToDate(strUnitPassDate, 0) & ""
                                        If strUnitPassDate = "" Then
                                            strUnitPassDate = System.DateTime.Today.Date
                                        End If
                                    End If
                                    ' The unit label decides whether the unit flag is rewritten
                                    ' alongside the secretary flag.
                                    Dim LBUnitPass As Label = .Items(i).FindControl("LBUnitPass")
                                    Dim strOldUserName1 = ""


                                    '-- 秘書審核確認
                                    If ChkSelect.Checked = True Then
                                        '-- 不動作，原來是勾選則跳入0處，不會進這裡
                                    Else
                                        '-- 取消審核則日期要重新設定
                                        strUnitPassDate = ""


                                        '-- 清除秘書的註記
                                        If LBUnitPass.ToolTip.Replace("｜", "") <> "" Then
                                            ' The part before the first "｜" is the recorded name.
                                            ' Only a name ending in "-(代)" is cleared, which lets
                                            ' the unit flag be reset on cancel.
                                            strOldUserName1 = LBUnitPass.ToolTip.Split("｜")(0)
                                            If Right(strOldUserName1, 4) = "-(代)" Then
                                                LBUnitPass.ToolTip = ""
                                            End If
                                        End If
                                    End If
                                    '-- 秘書室的註記
                                    DB.BaseSql.DAT.BaseAct.UpdateSecrearyFlag(
                                        intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), 0, IIf(ChkSelect.Checked = True, "1", "0"), strLoginUserName, Nothing, -1, strUpdateMemo, MyConn, MyComm, MyTrans, Nothing)
                                    '-- 會計室的註記
                                    If LBUnitPass.ToolTip.Replace("｜", "") = "" Then
                                        ' Runs when no named unit reviewer is recorded or a proxy
                                        ' entry was just cleared. The unit flag then follows the
                                        ' secretary decision under the proxy name.
                                        DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                            "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate, strLoginUserName & "-(代)",
                                            0, -1, -1, Nothing, MyConn, MyComm, MyTrans, Nothing)
                                    End If

                                ' Level "5" writes only the unit flag, under the login name, with
                                ' the pass date on check or an empty date on cancel.
                                Case "5"
                                    If ChkSelect.Checked = True Then
                                        '-- 設定審核日期
                                        strUnitPassDate = Trim(TBPassDate.Text)
                                        If strUnitPassDate = "" Then
                                            strUnitPassDate = System.DateTime.Today.Date
                                        Else
                                            strUnitPassDate = ToolsFun.WebDateFun.StrToDate(strUnitPassDate, 0) & ""
                                            If strUnitPassDate = "" Then
                                                strUnitPassDate = System.DateTime.Today.Date
                                            End If
                                        End If
                                    Else
                                        strUnitPassDate = ""
                                    End If

                                    ' Uses the same flag rule as the other branches: checked
                                    ' writes "1" and the date, unchecked writes "0" and an empty
                                    ' date.
                                    DB.BaseSql.DAT.BaseAct.UpdateAcmUnitPassFlag(
                                        "actMain", intDefYear, Val(DataGrid1.Items(i).Cells(3).Text), IIf(ChkSelect.Checked = True, "1", "0"), strUnitPassDate, strLoginUserName,
                                        0, -1, -1, strUpdateMemo, MyConn, MyComm, MyTrans, Nothing)

                            End Select
                        End If

                        ' Runs for every editable, visible, checked kind checkbox, whether or not
                        ' it changed or the row was written above.
                        If MyCheckBoxProdVisaKind.Enabled = True AndAlso MyCheckBoxProdVisaKind.Visible = True Then

                            If MyCheckBoxProdVisaKind.Checked = True Then
                                ' Receives the same word number and payment number as the kind
                                ' update, with kind "1".
                                DB.BaseSql.DAT.BasePayMDL.UpdateClearFKDetailNo(
                                                intDefYear, _
                                                 CType(DataGrid1.Items(i).FindControl("LBAcmWordNum"), Label).Text, _
                                                intAcpPayNo, IIf(MyCheckBoxProdVisaKind.Checked, "1", "0"), strLoginUserName, "1", _
                                                MyComm, MyConn, MyTrans)

                            End If
                        End If
                    Next i
                    ' << 提交資料庫異動 >>
                    MyTrans.Commit()
                    ' Shown only after the whole page commits. The reload then redraws every
                    ' checkbox and ToolTip from the new flags.
                    ToolsFun.WebMsgFun.Show("審核成功。")
                    Call LoadGrid1Data()


                Catch ex As Exception
                    ' Any failing row rolls back every change on the page, including kind updates
                    ' made before it.
                    MyTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Finally
                    ' << 釋放資料庫記錄 >>
                    MyComm.Dispose()
                    MyTrans.Dispose()
                    ToolsFun.MsDbFun.CloseConn(MyConn)
                End Try
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds an UPDATE of acvPassMoney and acvPassAdjustMoney on parTableName, whose name is
    ''' inserted into the SQL text as given. Each optional key pair joins the WHERE clause only when
    ''' both of its values pass the sentinel tests. It returns "Y" on success and "N" when it
    ''' handled an error itself.
    ''' </summary>
    Private Function UpdateAcvPassMoney(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, _
                                Optional ByVal parAcvPassMoney As Double = -1, Optional ByVal parAcvPassAdjustMoney As Double = 0, _
                                Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcvNo1 As Integer = 0, _
                                Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo2 As Integer = 0, _
                                Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
                                Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0, _
                                Optional ByVal parCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim MyStr As String

        ' Only the table name is concatenated; every value goes through a parameter below.
        MyStr = " Update " & parTableName
        MyStr &= " Set acvPassMoney =@parAcvPassMoney, acvPassAdjustMoney=@parAcvPassAdjustMoney  "
        MyStr &= "  Where acmYear=@parAcmYear  And acmNo=@parAcmNo  And acvNo=@parAcvNo "
        ' -1 and 0 are the "not given" sentinels. parAcmNo1 0 with parAcvNo1 3 adds the pair,
        ' while parAcvNo1 0 leaves it out even if parAcmNo1 is set.
        If parAcmNo1 > -1 AndAlso parAcvNo1 > 0 Then
            MyStr &= "   And acmNo1= @parAcmNo1  And acvNo1=@parAcvNo1 "
        End If
        If parAcmNo2 > -1 AndAlso parAcvNo2 > 0 Then
            MyStr &= "   And acmNo2=@parAcmNo2  And acvNo2=@parAcvNo2 "
        End If
        If parAcpPayNo > 0 AndAlso parAcvSubNo > 0 Then
            MyStr &= " And acpPayYear = @parAcpPayYear   And acpPayNo=@parAcpPayNo  And acvSubNo=@parAcvSubNo "
        End If
        If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
            MyStr &= "      And acpPayNo1=@parAcpPayNo1  And acvSubNo1=@parAcvSubNo1 "
        End If
        ' The returned flag decides whether this method commits, rolls back and closes the objects
        ' itself (True) or leaves that to the caller's transaction (False).
        Dim blnNewConn As Boolean = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        '開始寫入資料庫
        With parSqlCm
            .CommandText = MyStr
            .CommandType = CommandType.Text
            .Connection = parCn

            With .Parameters
                ' Clearing first matters when a caller reuses one command, since parameters from a
                ' previous statement would still be attached.
                .Clear()
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                ' -1 stores SQL NULL rather than a money value. Any other amount, including 0, is
                ' stored as given.
                .Add(New SqlClient.SqlParameter("@parAcvPassMoney", IIf(parAcvPassMoney = -1, System.Data.SqlTypes.SqlMoney.Null, parAcvPassMoney)))
                ' An adjustment of exactly 0 is stored as NULL, so 0 cannot be written as a real
                ' value.
                .Add(New SqlClient.SqlParameter("@parAcvPassAdjustMoney", IIf(parAcvPassAdjustMoney = 0, System.Data.SqlTypes.SqlMoney.Null, parAcvPassAdjustMoney)))
                If parAcmNo1 > -1 AndAlso parAcvNo1 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                    .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                End If
                If parAcmNo2 > -1 AndAlso parAcvNo2 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                    .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                End If
                If parAcpPayNo > 0 AndAlso parAcvSubNo > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayYear", parAcpPayYear))
                    .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                    .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
                End If
                If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlClient.SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                End If
            End With
        End With
        Try
            '執行資料庫指令
            Call ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            ' Commits only a transaction this method owns. With a caller's transaction, the
            ' caller's own commit decides.
            If blnNewConn Then parTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' An owned transaction is rolled back and the error is shown, with "N" returned. With
            ' a caller's transaction the exception propagates so the caller's handler can roll
            ' back everything.
            If blnNewConn Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            ' Objects are disposed only when this method owns them. A caller's command and
            ' connection stay open for its next statement.
            If blnNewConn Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same structure as UpdateAcvPassMoney, but writes only acvPassMoney (-1 meaning NULL). The
    ''' adjustment arguments are accepted but not used in the SQL.
    ''' </summary>
    Private Function UpdateAcpPassMoney(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, _
                                Optional ByVal parAcvPassMoney As Double = -1, Optional ByVal parAcvPassAdjustMoney As Double = 0, _
                                Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcvNo1 As Integer = 0, _
                                Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo2 As Integer = 0, _
                                Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcvSubNo As Integer = 0, _
                                Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0, _
                                Optional ByVal parCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim MyStr As String

        MyStr = " Update " & parTableName
        ' Only acvPassMoney is set, so any existing acvPassAdjustMoney stays as it is.
        MyStr &= " Set acvPassMoney =@parAcvPassMoney  "
        MyStr &= "  Where acmYear=@parAcmYear  And acmNo=@parAcmNo  And acvNo=@parAcvNo "
        If parAcmNo1 > -1 AndAlso parAcvNo1 > 0 Then
            MyStr &= "   And acmNo1= @parAcmNo1  And acvNo1=@parAcvNo1 "
        End If
        If parAcmNo2 > -1 AndAlso parAcvNo2 > 0 Then
            MyStr &= "   And acmNo2=@parAcmNo2  And acvNo2=@parAcvNo2 "
        End If
        If parAcpPayNo > 0 AndAlso parAcvSubNo > 0 Then
            ' Here acpPayYear is compared with @parAcmYear. That is why no @parAcpPayYear
            ' parameter is added, and the payment year argument does not affect the match.
            MyStr &= " And acpPayYear = @parAcmYear    And acpPayNo=@parAcpPayNo  And acvSubNo=@parAcvSubNo "
        End If
        If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
            MyStr &= "      And acpPayNo1=@parAcpPayNo1  And acvSubNo1=@parAcvSubNo1 "
        End If
        ' Ownership is decided as in UpdateAcvPassMoney, and the same commit, rollback and dispose
        ' rules follow from it.
        Dim blnNewConn As Boolean = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parTrans, parCn)
        '開始寫入資料庫
        With parSqlCm
            .CommandText = MyStr
            .CommandType = CommandType.Text
            .Connection = parCn

            With .Parameters
                .Clear()
                .Add(New SqlClient.SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlClient.SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlClient.SqlParameter("@parAcvNo", parAcvNo))
                ' -1 becomes SQL NULL; every other amount is written as given.
                .Add(New SqlClient.SqlParameter("@parAcvPassMoney", IIf(parAcvPassMoney = -1, System.Data.SqlTypes.SqlMoney.Null, parAcvPassMoney)))
                If parAcmNo1 > -1 AndAlso parAcvNo1 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcmNo1", parAcmNo1))
                    .Add(New SqlClient.SqlParameter("@parAcvNo1", parAcvNo1))
                End If
                If parAcmNo2 > -1 AndAlso parAcvNo2 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcmNo2", parAcmNo2))
                    .Add(New SqlClient.SqlParameter("@parAcvNo2", parAcvNo2))
                End If
                ' Adds only payment number and sub number. The year these clauses need is already
                ' present as @parAcmYear.
                If parAcpPayNo > 0 AndAlso parAcvSubNo > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayNo", parAcpPayNo))
                    .Add(New SqlClient.SqlParameter("@parAcvSubNo", parAcvSubNo))
                End If
                If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlClient.SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                End If

            End With
        End With
        Try
            '執行資料庫指令
            Call ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
            ' Commits only when this method opened the transaction itself.
            If blnNewConn Then parTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If blnNewConn Then
                parTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            If blnNewConn Then
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Rebinding on a page-size change recomputes PageSize. The page index is clamped to the new
    ''' last page, so a larger size on page 3 can land on page 2.
    ''' </summary>
    Protected Sub TBPageQty_TextChanged(sender As Object, e As System.EventArgs) Handles TBPageQty.TextChanged
        Call LoadGrid1Data()
    End Sub
End Class
