' One test a job, through sign-in, FrmSearch, FrmVerifyList and BtnSave over HTTP, then the rules the jobs rest on.
<Collection("Site")>
Public Class PageTests
    ''' <summary>
    ''' The database is shared by every test in the "Site" collection. Web is a new Site for each
    ''' instance, so no test inherits another's sign-in.
    ''' </summary>
    Private ReadOnly Db As SiteFixture
    Private ReadOnly Web As New Site

    Public Sub New(fixture As SiteFixture)
        ' xUnit builds a new PageTests for each test, so this Reset runs before every test. Each
        ' test starts from the same rows even though earlier tests approved, rejected or inserted
        ' data.
        Db = fixture
        Db.Reset()
    End Sub

    ''' <summary>
    ''' Builds form fields from name/value pairs: F("A", "1", "B", "2") gives A=1 and B=2. With an
    ''' odd count, pairs(i + 1) throws. A repeated name keeps its last value. A Nothing value goes
    ''' in as is, which the uncheck tests use to send a box without a value.
    ''' </summary>
    Private Shared Function F(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    Private Shared Function Options(html As String, name As String) As String
        ' The pattern is non-greedy and Singleline, so it takes the first select with that exact
        ' name, up to its own closing tag. When no such select exists, the result is an empty
        ' string.
        Dim body = Regex.Match(html, "<select name=""" & Regex.Escape(name) & """.*?</select>", RegexOptions.Singleline).Value
        ' Option values are joined in page order. An empty first option gives the leading comma in
        ' expectations such as ",A,B".
        Return String.Join(",", Regex.Matches(body, "value=""([^""]*)""").Select(Function(m) m.Groups(1).Value))
    End Function

    Private Shared Function IsToday(value As String) As Boolean
        ' The comparison is exact. It holds only when the stored value parses to midnight of the
        ' current day, not to a time later that day.
        Return Date.Parse(value, Globalization.CultureInfo.InvariantCulture) = Date.Today
    End Function

    ' << Site jobs >>

    <Fact>
    Public Sub SignIn_OpensTheFramesetWithTheSearchPageOnTop()
        ' The two arguments come back as the mod and RejectFun query values in the top frame's
        ' address.
        Dim page = Web.SignIn("3", "1")
        Assert.Contains("name=""Top"" src=""FrmSearch.aspx?mod=3&RejectFun=1""", page)
        Assert.Contains("name=""Bottom""", page)
    End Sub

    <Fact>
    Public Sub SearchPage_OpensWithTheMonthAndTheRolesDefaults()
        Web.SignIn("5", "")
        Dim page = Web.Get("FrmSearch.aspx?mod=5&RejectFun=")
        Dim form = Site.Fields(page)
        Assert.Contains("charset=utf-8", page)
        ' The dates are written as year/month/day, with years counted as in the pass-date tests,
        ' where 115/12/11 is stored as 2026/12/11 (1911 more).
        Assert.Equal("115/12/01", form("TBBDate"))
        Assert.Equal("115/12/31", form("TBEDate"))
        ' Role 5 is offered only D01, with no blank option. Role 2, below, gets a blank option
        ' plus D01 and D02.
        Assert.Equal("D01", Options(page, "DDLBgtDep"))
        Assert.Equal(",A,B", Options(page, "DDLAccKind"))
        Assert.Equal(",S1,S2", Options(page, "DDLBgtSource"))
        Assert.Equal(",115:P1", Options(page, "DDLPlan"))
        Assert.Equal(",E01", Options(page, "DDLStaffName"))
        ' DDLPassFlag starts at 0 outside reject mode and at 1 when RejectFun=1.
        Assert.Equal("0", form("DDLPassFlag"))

        Web.SignIn("2", "1")
        page = Web.Get("FrmSearch.aspx?mod=2&RejectFun=1")
        Assert.Equal(",D01,D02", Options(page, "DDLBgtDep"))
        Assert.Equal("1", Site.Fields(page)("DDLPassFlag"))
    End Sub

    <Fact>
    Public Sub SearchPage_DepartmentReloadsPlansAndOutlays_PlanReloadsOutlays()
        Web.SignIn("2", "")
        Web.Get("FrmSearch.aspx?mod=2&RejectFun=")
        ' The second argument names the control that posts back, like the pager target taken from
        ' __doPostBack at 472.
        Dim page = Web.Post(F("DDLBgtDep", "D02"), "DDLBgtDep")
        Assert.Equal(",115:P2", Options(page, "DDLPlan"))
        Assert.Equal(",115:O11,115:O12,115:O21", Options(page, "DDLOul"))
        ' Choosing plan P2 narrows the outlays from the department's three to O21 alone.
        page = Web.Post(F("DDLPlan", "115:P2"), "DDLPlan")
        Assert.Equal(",115:O21", Options(page, "DDLOul"))
    End Sub

    <Fact>
    Public Sub List_ShowsVouchersPaymentsAndOtherKind_HidingRepeatedBoxes()
        Dim page = Web.OpenList("2", "")
        ' A voucher with several rows repeats its word number. Only the first of those rows has a
        ' check box: Box(page, 1) is empty for the second row of 1150001.
        Assert.Equal("1150001,1150001,1150002,1150005", Site.WordNums(page))
        Assert.Equal("unchecked", Site.Box(page, 0))
        Assert.Equal("", Site.Box(page, 1))
        ' Visa stage 11 lists payments and stage 5 the other kind, each with its own rows.
        Assert.Equal("1150002,1150002", Site.WordNums(Web.OpenList("2", "", F("DDLVisaStage", "11"))))
        page = Web.OpenList("2", "", F("DDLVisaStage", "5"))
        Assert.Equal("1150004,1150004", Site.WordNums(page))
        Assert.Equal("", Site.Box(page, 1))
        Web.SignIn("2", "")
        ' Opening the list by address, without the search form's dates, also lists 1150003.
        ' ListFilters shows that voucher falls in November, outside the default December range.
        Assert.Equal("1150001,1150001,1150002,1150003,1150005", Site.WordNums(Web.Get("FrmVerifyList.aspx?mod=2&VisaStage=0&OulYear=")))
    End Sub

    <Fact>
    Public Sub List_PagesAndTakesANewPageSize()
        Web.OpenList("2", "")
        Dim page = Web.Post(F("TBPageQty", "2"), "TBPageQty")
        Assert.Equal("1150001,1150001", Site.WordNums(page))
        ' &#39; is the HTML-encoded quote inside the pager link's __doPostBack call. Posting that
        ' target moves to page 2 of 2 rows: 1150002 and 1150005.
        page = Web.Post(F(), Regex.Match(page, "__doPostBack\(&#39;(DataGrid1\$ctl\d+\$ctl\d+)").Groups(1).Value)
        Assert.Equal("1150002,1150005", Site.WordNums(page))
        ' A page size of 0 is not used as is. The field shows 20 again, and all four rows come
        ' back on one page.
        page = Web.Post(F("TBPageQty", "0"), "TBPageQty")
        Assert.Equal("20", Site.Fields(page)("TBPageQty"))
        Assert.Equal("1150001,1150001,1150002,1150005", Site.WordNums(page))
    End Sub

    <Fact>
    Public Sub PagesWithoutSignIn_SendTheBrowserToSignIn()
        For Each url In {"Default.aspx?mod=2", "FrmVerifyList.aspx?mod=2&OulYear=0"}
            Dim page = Web.Get(url)
            ' Without a sign-in, both pages answer with a script that sends the top frame to
            ' SignIn.axd, and no grid is rendered.
            Assert.Contains("top.location='SignIn.axd'", page)
            Assert.DoesNotContain("DataGrid1", page)
        Next
    End Sub

    ' << Save jobs >>

    <Fact>
    Public Sub Approve_UnitBudgetControl_SetsTheUnitFlag()
        Dim page = Web.OpenList("5", "")
        Assert.Equal("1150001,1150001", Site.WordNums(page))
        ' BtnSave with any value presses save. Only box 0 is sent, so only voucher 1 is approved.
        Web.Post(F(Site.BoxName(0), "on", "BtnSave", "x"))
        Assert.Equal("審核成功。", Web.Alert())
        ' Db.Query gives columns joined by "|" and rows by ";". A null column comes back empty,
        ' and no rows give "".
        Dim row = Db.Query("Select acmUnitPassFlag, acmUnitPassUser, acmUnitPassDate From actMain Where acmNo=1").Split("|"c)
        Assert.Equal({"1", "Admin"}, row.Take(2))
        Assert.True(IsToday(row(2)))
    End Sub

    <Fact>
    Public Sub Approve_Secretary_SetsItsFlagAndTheUnitsByProxy_ABadPassDateMeansToday()
        Web.OpenList("3", "")
        ' The pass date "abc" cannot be read, so the saved date falls back to today. The
        ' secretary's approval creates the actMainProd row and sets the unit flag with the user
        ' marked "-(代)".
        Web.Post(F(Site.BoxName(0), "on", "TBPassDate", "abc", "BtnSave", "x"))
        Assert.Equal("審核成功。", Web.Alert())
        Assert.Equal("1|Admin", Db.Query("Select acmProdAssFlag, acmProdAssUser From actMainProd Where acmYear=115 And acmNo=1 And acmNo1=0"))
        Dim row = Db.Query("Select acmUnitPassFlag, acmUnitPassUser, acmUnitPassDate From actMain Where acmNo=1").Split("|"c)
        Assert.Equal({"1", "Admin-(代)"}, row.Take(2))
        Assert.True(IsToday(row(2)))
    End Sub

    <Fact>
    Public Sub Approve_AccountingVoucher_ThenUnapprove_ClearsTheProxyEntries()
        Web.OpenList("2", "")
        Web.Post(F(Site.BoxName(0), "on", "TBPassDate", "115/12/11", "BtnSave", "x"))
        Assert.Equal("審核成功。", Web.Alert())
        ' An accounting approval sets its own flag with the given date, plus the unit and product
        ' flags marked "-(代)".
        Assert.Equal("1|Admin|2026/12/11|1|Admin-(代)|1|Admin-(代)", Db.Query(
            "Select acmPassFlag, acmPassUser, acmPassDate, acmUnitPassFlag, acmUnitPassUser, P.acmProdAssFlag, P.acmProdAssUser From actMain M Join actMainProd P On P.acmNo=M.acmNo Where M.acmNo=1"))

        ' DDLPassFlag "" lists approved rows too, so the box now shows checked.
        Dim page = Web.OpenList("2", "", F("DDLPassFlag", ""))
        Assert.Equal("checked", Site.Box(page, 0))
        ' Sending the box with no value unchecks it. Saving then sets the three flags back to 0
        ' and clears the pass date.
        Web.Post(F(Site.BoxName(0), Nothing, "BtnSave", "x"))
        Assert.Equal("審核成功。", Web.Alert())
        Assert.Equal("0||0|0", Db.Query(
            "Select acmPassFlag, acmPassDate, acmUnitPassFlag, P.acmProdAssFlag From actMain M Join actMainProd P On P.acmNo=M.acmNo Where M.acmNo=1"))
    End Sub

    <Fact>
    Public Sub Approve_Payment_SetsItsFlagAndTheFinalFlag_TransfersToAccounting_UnapproveRemovesIt()
        Web.OpenList("2", "", F("DDLVisaStage", "11"))
        Web.Post(F(Site.BoxName(0), "on", "TBPassDate", "115/12/12", "BtnSave", "x"))
        Assert.Equal("審核成功。", Web.Alert())
        Assert.Equal("1|2026/12/12", Db.Query("Select acpPassFlag, acpPassDate From actPay Where acmNo=2 And acpPayNo=1"))
        ' Only the checked payment (acpPayNo 1) changes. Payment 2 stays null in both columns.
        Assert.Equal("|", Db.Query("Select acpPassFlag, acpPassDate From actPay Where acmNo=2 And acpPayNo=2"))
        Assert.Equal("1|2026/12/12|12", Db.Query("Select acmFinalFlag, acmFinalDate, acmFinalKind From actMain Where acmNo=2"))
        ' The transfer row carries the exchange year 115 and number 1, the voucher, the payment
        ' and the amount 2000.
        Assert.Equal("115|1|2|1|2000", Db.Query("Select accExchYear, accExchNo, acmNo, acpPayNo, acvMoney From accVisaData"))

        Web.OpenList("2", "", F("DDLVisaStage", "11", "DDLPassFlag", ""))
        Web.Post(F(Site.BoxName(0), Nothing, "BtnSave", "x"))
        Assert.Equal("0|", Db.Query("Select acpPassFlag, acpPassDate From actPay Where acmNo=2 And acpPayNo=1"))
        Assert.Equal("", Db.Query("Select * From accVisaData"))
    End Sub

    <Fact>
    Public Sub Approve_OtherKind_SetsVoucherAndPaymentFlags_AndTransfersBothRows()
        Web.OpenList("2", "", F("DDLVisaStage", "5"))
        Web.Post(F(Site.BoxName(0), "on", "TBPassDate", "115/12/16", "BtnSave", "x"))
        Assert.Equal("審核成功。", Web.Alert())
        Assert.Equal("1|1|Admin-(代)|1", Db.Query("Select acmPassFlag, acmUnitPassFlag, acmUnitPassUser, acmFinalFlag From actMain Where acmNo=4"))
        Assert.Equal("1|2026/12/16", Db.Query("Select acpPassFlag, acpPassDate From actPay Where acmNo=4"))
        ' An other-kind approval writes one transfer row for each visa sub-number: 150 and 50
        ' under exchange number 1.
        Assert.Equal("1|1|150;1|2|50", Db.Query("Select accExchNo, acvSubNo, acvMoney From accVisaData Order By acvSubNo"))

        ' a second payment, of another year and number: the row's own payment is approved and transferred
        Db.Query("Insert Into actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayMonth, acpPayDay) Values (115, 4, 116, 2, 1, 5);" &
                 "Insert Into actPayVisa (acmYear, acmNo, acvNo, acpPayYear, acpPayNo, acvSubNo, acvMoney) Values (115, 4, 1, 116, 2, 1, 70)")
        ' Clearing TBEDate lifts the end date, so the payment dated 116/01/05 is listed. Approving
        ' it adds exchange number 2 for payment year 116, number 2, amount 70.
        Web.OpenList("2", "", F("DDLVisaStage", "5", "TBEDate", ""))
        Web.Post(F(Site.BoxName(0), "on", "TBPassDate", "116/01/06", "BtnSave", "x"))
        Assert.Equal("1|2026/12/16;1|2027/01/06", Db.Query("Select acpPassFlag, acpPassDate From actPay Where acmNo=4 Order By acpPayNo"))
        Assert.Equal("2|116|2|70", Db.Query("Select accExchNo, acpPayYear, acpPayNo, acvMoney From accVisaData Where accExchNo=2"))
    End Sub

    <Fact>
    Public Sub ProductVisaKind_WritesThePaymentsKind_AndClearsItsDetailNo()
        Dim page = Web.OpenList("2", "", F("DDLVisaStage", "11"))
        Assert.Equal("unchecked", Site.Box(page, 0, "CBdgAcpProdVisaKind"))
        Web.Post(F(Site.BoxName(0, "CBdgAcpProdVisaKind"), "on", "BtnSave", "x"))
        Assert.Equal("審核成功。", Web.Alert())
        ' Only payment 1 gets kind 1, and its detail number becomes null. Payment 2 keeps 0 and
        ' F002.
        Assert.Equal("1|;0|F002", Db.Query("Select acpProdVisaKind, acpFKDetailNo From actPay Where acmNo=2 Order By acpPayNo"))
    End Sub

    <Theory>
    <InlineData("5", "Update actMain Set acmUnitPassFlag='1' Where acmNo=1", "Select acmUnitPassFlag, acmUnitPassMemo From actMain Where acmNo=1", "預控人員")>
    <InlineData("3", "Insert Into actMainProd Values (115, 1, 0, '1', 'S', Null, Null)", "Select acmProdAssFlag, acmProdAssMemo From actMainProd Where acmNo=1", "秘書室")>
    <InlineData("2", "Update actMain Set acmPassFlag='1' Where acmNo=1", "Select acmPassFlag, acmPassMemo From actMain Where acmNo=1", "會計室")>
    Public Sub Reject_PutsTheRolesFlagBack_AndKeepsTheRejectText(role As String, passed As String, check As String, who As String)
        ' First sets the role's own flag to 1, so that rejecting has something to put back.
        Db.Query(passed)
        Dim page = Web.OpenList(role, "1")
        Assert.Contains("name=""BtnSave"" value=""退件存檔""", page)
        ' In reject mode the box starts unchecked although the flag is set. Checking it marks the
        ' row for rejection.
        Assert.Equal("unchecked", Site.Box(page, 0))
        Web.Post(F(Site.BoxName(0), "on", "BtnSave", "x"))
        Assert.Equal("退件成功。", Web.Alert())
        Dim row = Db.Query(check).Split("|"c)
        Assert.Equal("0", row(0))
        ' The memo has to contain the role's office and the user in the form 由<office>(Admin)退件。
        Assert.Contains("由" & who & "(Admin)退件。", row(1))
    End Sub

    <Fact>
    Public Sub Reject_PaymentOfAnotherYear_PutsItsFlagBack_AndRemovesItsTransfer()
        ' Moves payment 2 to year 116, approves it and adds its transfer row. Clearing TBEDate
        ' below keeps that payment in the list.
        Db.Query("Update actPay Set acpPayYear=116, acpPassFlag='1' Where acmNo=2 And acpPayNo=2; Update actPayVisa Set acpPayYear=116 Where acmNo=2 And acpPayNo=2;" &
                 "Insert Into accVisaData Values (115, 1, 115, 2, 1, 116, 2, 1, 'P2', 'O21', 1000)")
        Web.OpenList("2", "1", F("DDLVisaStage", "11", "TBEDate", ""))
        Web.Post(F(Site.BoxName(0), "on", "BtnSave", "x"))
        Assert.Equal("退件成功。", Web.Alert())
        Dim row = Db.Query("Select acpPassFlag, acpPassMemo From actPay Where acmNo=2 And acpPayNo=2").Split("|"c)
        Assert.Equal("0", row(0))
        Assert.Contains("由會計室(Admin)退件。", row(1))
        Assert.Equal("", Db.Query("Select * From accVisaData"))
    End Sub

    <Fact>
    Public Sub Save_AFailingStatement_RollsBackEveryRowAndShowsTheMessage()
        ' The trigger aborts any update of voucher 5, so the save fails partway.
        Db.Query("Create Trigger FailOnFive Before Update On actMain When NEW.acmNo=5 Begin Select RAISE(ABORT, 'no update of 5'); End")
        Web.OpenList("2", "")
        ' Boxes are counted by row, so box 3 is the fourth row, 1150005. Voucher 1's changes must
        ' be rolled back along with it: both flags null and no actMainProd row.
        Web.Post(F(Site.BoxName(0), "on", Site.BoxName(3), "on", "BtnSave", "x"))
        Assert.Contains("no update of 5", Web.Alert())
        Assert.Equal("||0", Db.Query("Select acmPassFlag, acmUnitPassFlag, (Select Count(*) From actMainProd) From actMain Where acmNo=1"))
    End Sub

    ' << Rules the jobs rest on >>

    <Fact>
    Public Sub ListFilters_EachNarrowsTheRows()
        ' Each case applies one filter to role 2's list. TBBDate "abc" with an empty TBEDate drops
        ' the date limit and brings in 1150003. DDLPassFlag "1" lists nothing, because the reset
        ' data holds no approved row.
        Dim cases = {("1150003", F("TBBDate", "115/11/01", "TBEDate", "115/11/30")),
                     ("1150001,1150001,1150002,1150003,1150005", F("TBBDate", "abc", "TBEDate", "")),
                     ("1150002,1150005", F("DDLBgtDep", "D02")),
                     ("1150001,1150001,1150005", F("DDLWorkDep", "D01")),
                     ("1150001,1150001", F("DDLPlan", "115:P1")),
                     ("1150001", F("DDLOul", "115:O12")),
                     ("1150002,1150005", F("DDLAccKind", "B")),
                     ("1150002", F("DDLBgtSource", "S2")),
                     ("1150002", F("DDLPayKind", "1")),
                     ("1150002", F("DDLStaffName", "E02")),
                     ("1150005", F("TBAcmWordNum", "1150005")),
                     ("1150001", F("TBMemo", "運費")),
                     ("1150005", F("DDLProdVisaKind", "1")),
                     ("", F("DDLPassFlag", "1"))}
        For Each c In cases
            Assert.Equal(c.Item1, Site.WordNums(Web.OpenList("2", "", c.Item2)))
        Next
    End Sub

    <Fact>
    Public Sub CheckBoxes_FollowTheRoleAndTheFlags()
        Db.Query("Update actMain Set acmUnitPassFlag='1' Where acmNo=1")
        ' With the unit flag set, role 5 sees the box checked when approved rows are listed. In
        ' reject mode the same row shows unchecked.
        Assert.Equal("checked", Site.Box(Web.OpenList("5", "", F("DDLPassFlag", "")), 0))
        Assert.Equal("unchecked", Site.Box(Web.OpenList("5", "1"), 0))

        Dim page = Web.OpenList("5", "", unit:="D02")
        Assert.Equal("1150002,1150005", Site.WordNums(page))
        ' For unit D02, role 5's first box (voucher 1150002) is disabled, while the box of 1150005
        ' stays usable.
        Assert.Equal("unchecked disabled", Site.Box(page, 0))
        Assert.Equal("unchecked", Site.Box(page, 1))

        Db.Query("Update actMain Set acmPassFlag='1' Where acmNo=1")
        ' Once accounting has approved voucher 1, the secretary's box for it is disabled.
        Assert.Equal("unchecked disabled", Site.Box(Web.OpenList("3", ""), 0))

        ' Approves payment 1 and adds a cashDtl1 row for it. Its box then shows checked but
        ' disabled, and so does its product-kind box. Payment 2's product-kind box stays usable,
        ' and in reject mode payment 1's product-kind box is disabled too.
        Db.Query("Update actPay Set acpPassFlag='1' Where acmNo=2 And acpPayNo=1; Insert Into cashDtl1 Values (115, 2, 1, 0, 0, 0, 0, 115, 1, 1)")
        page = Web.OpenList("2", "", F("DDLVisaStage", "11", "DDLPassFlag", ""))
        Assert.Equal("checked disabled", Site.Box(page, 0))
        Assert.Equal("unchecked disabled", Site.Box(page, 0, "CBdgAcpProdVisaKind"))
        Assert.Equal("unchecked", Site.Box(page, 1, "CBdgAcpProdVisaKind"))
        Assert.Equal("unchecked disabled", Site.Box(Web.OpenList("2", "1", F("DDLVisaStage", "11")), 0, "CBdgAcpProdVisaKind"))
    End Sub
End Class
