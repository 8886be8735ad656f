Imports ToolsFun.WebDDListFun
Imports DB.LSBAct.DAT

Public Class FrmSearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' intDefYear and intDefMonth hold the session's default period. The code adds 1911 to
    ''' intDefYear before building a Western-calendar date string, so the stored year is offset by
    ''' 1911 from the Western year.
    ''' </summary>
    Dim intDefYear, intDefMonth As Integer
    ''' <summary>
    ''' strModFlag comes from the "mod" query value. When it is "2" or "3", the budget-department
    ''' list offers every department; otherwise it offers only the session's default unit
    ''' (strDefDepCode).
    ''' </summary>
    Dim strModFlag, strDefDepCode As String
    Dim strBatchRejectFlag As String = ""

    ''' <summary>
    ''' The fields are read again on every request, postbacks included, because a new page instance
    ''' is created each time and nothing here persists them. The list filling below runs only on the
    ''' first request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        intDefMonth = Session("Default_Month")
        intDefYear = Session("Default_Year")
        strDefDepCode = Session("Default_UnitNo")
        strModFlag = Request.QueryString("mod")
        ' Appending an empty string turns a missing "RejectFun" value (Nothing) into "", so later
        ' comparisons and URL encoding work on a plain string.
        strBatchRejectFlag = Request.QueryString("RejectFun") & ""

        If Not IsPostBack Then
            ' The start date is the first day of the default month. For example, year 112 and
            ' month 2 give "2023/2/1", which WDateToCDate converts back for display.
            TBBDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & intDefMonth & "/1")
            ' The end date is the last day of the same month, taken from DaysInMonth on the
            ' Western year. For example, February 2023 gives "2023/2/28", and a leap year gives
            ' 29.
            TBEDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(intDefYear + 1911 & "/" & intDefMonth & "/" & System.DateTime.DaysInMonth(intDefYear + 1911, intDefMonth))

            '-----建立部門選項值-----
            '開放修改選項
            If strModFlag = "2" Or strModFlag = "3" Then
                ' With mod "2" or "3", every department is listed behind a "......" placeholder
                ' entry, so the user can pick any budget department.
                SetItems(DDLBgtDep, _
                            DB.BasicData.DAT.BasicDataDT.GetDepDT(_DepKind:=Nothing, _
                                                    _DepCode:=Nothing, _
                                                    _DepName:=Nothing, _
                                                    _lssDepCode:=Nothing, _
                                                    _ShowEndFlag:=0, _
                                                    _ShowAllFlag:=False, _
                                                    _SortFlag:=Nothing, _
                                                    _Year:=Nothing), _
                                _MustSelect:="......", _
                                _SelectedValue:=Nothing, _
                                _AutoSetIndex:=False, _
                                _RemainItems:=True)
            Else
                ' In any other mode, GetDepDT is filtered by the session's unit code and no
                ' placeholder is added. The budget-department list then offers only that unit.
                SetItems(DDLBgtDep, _
                            DB.BasicData.DAT.BasicDataDT.GetDepDT(_DepKind:=Nothing, _
                                                    _DepCode:=strDefDepCode, _
                                                    _DepName:=Nothing, _
                                                    _lssDepCode:=Nothing, _
                                                    _ShowEndFlag:=0, _
                                                    _ShowAllFlag:=False, _
                                                    _SortFlag:=Nothing, _
                                                    _Year:=Nothing), _
                                _MustSelect:=Nothing, _
                                _SelectedValue:=Nothing, _
                                _AutoSetIndex:=False, _
                                _RemainItems:=True)
            End If
            ' The work-department list always shows all departments, whatever the mode.
            SetItems(DDLWorkDep, _
                        DB.BasicData.DAT.BasicDataDT.GetDepDT(_DepKind:=Nothing, _
                                                _DepCode:=Nothing, _
                                                _DepName:=Nothing, _
                                                _lssDepCode:=Nothing, _
                                                _ShowEndFlag:=0, _
                                                _ShowAllFlag:=False, _
                                                _SortFlag:=Nothing, _
                                                _Year:=Nothing), _
                            _MustSelect:="......", _
                            _SelectedValue:=Nothing, _
                            _AutoSetIndex:=False, _
                            _RemainItems:=True)

            SetItems(DDLAccKind, _
                  DB.BasicData.DAT.BasicDataDT.GetAccKindDT(_Year:=Nothing, _
                                                            _AccKind:=Nothing, _
                                                            _lssAccKind:=Nothing, _
                                                            _AccName:=Nothing, _
                                                            _lssAccName:=Nothing), _
                      _MustSelect:="......", _
                      _SelectedValue:=Nothing, _
                      _AutoSetIndex:=False, _
                      _RemainItems:=True)

            ' Budget sources are limited to the default fund year, with Kind 1.
            SetItems(DDLBgtSource, _
                  DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(_Year:=Nothing, _
                                                            _FundYear:=intDefYear, _
                                                            _BgtSource:=Nothing, _
                                                            _lssBgtSource:=Nothing, _
                                                            _Kind:=1, _
                                                            _KindList:=Nothing, _
                                                            _ShowAllFlag:=Nothing, _
                                                            _SortFlag:=Nothing, _
                                                            _AddDefaultYear:=Nothing), _
                      _MustSelect:="......", _
                      _SelectedValue:=Nothing, _
                      _AutoSetIndex:=False, _
                      _RemainItems:=True)
            ' The order matters. LoadPlanData and LoadStaffData read DDLBgtDep.SelectedValue, and
            ' LoadOulData reads DDLPlan.SelectedValue, so the department list must be filled first
            ' and the plans must be filled before the outlays.
            LoadBizData()
            LoadPlanData()
            LoadOulData()
            LoadStaffData()

            ' A "RejectFun" value of "1" preselects pass flag "1"; any other value preselects "0".
            ' Both values must exist among DDLPassFlag's items.
            If strBatchRejectFlag = "1" Then
                DDLPassFlag.SelectedValue = "1"
            Else
                DDLPassFlag.SelectedValue = "0"
            End If

        End If
    End Sub
    ''' <summary>
    ''' Fills the staff list for whichever budget department is currently selected.
    ''' DDLBgtDep_SelectedIndexChanged calls it again when that department changes.
    ''' </summary>
    Private Sub LoadStaffData()
        SetItems(DDLStaffName, _
                 DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, DDLBgtDep.SelectedValue), _
                 _MustSelect:="......", _
                 _SelectedValue:=Nothing, _
                 _AutoSetIndex:=False, _
                 _RemainItems:=False)
    End Sub
    Private Sub LoadBizData()
    End Sub
    ''' <summary>
    ''' Fills the plan list for the default year and the selected budget department. LoadOulData and
    ''' BtnList_Click split each plan value on ":" into a year part and a plan-code part.
    ''' </summary>
    Private Sub LoadPlanData()
        SetItems(DDLPlan, _
                 BaseCodeDT.GetDepPlanDT(_Prefix:=Nothing, _
                                         _filiNo:=intDefYear, _
                                         _AntDepCode:=DDLBgtDep.SelectedValue, _
                                         _CodeKind:=Nothing, _
                                         _CodeVer:=Nothing, _
                                         _Kind:=1, _
                                         _SortFlag:=":", _
                                         _AddDefaultYear:=False, _
                                         _YearKind:=2, _
                                         _MultiPlan:=Nothing, _
                                         _lssPlanKind:=Nothing, _
                                         _IncludeAntCode:=Nothing), _
                 _MustSelect:="......", _
                 _SelectedValue:=Nothing, _
                 _AutoSetIndex:=False, _
                 _RemainItems:=True)
    End Sub

    ''' <summary>
    ''' Works out the year and plan code from the selected plan, then loads that plan's outlays. For
    ''' example, "112:A01" gives year 112 and plan "A01". A value without exactly one ":" gives year
    ''' 0 and an empty plan. An empty selection leaves year 0, and year 0 then falls back to
    ''' intDefYear.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim intYear As Integer = 0
        Dim strPlanCode As String = ""
        If DDLPlan.SelectedValue <> "" Then
            Dim aryValue() As String = DDLPlan.SelectedValue.Split(":")
            If UBound(aryValue) = 1 Then
                intYear = Val(aryValue(0))
                strPlanCode = aryValue(1)
            Else
                intYear = 0
                strPlanCode = ""
            End If
        End If
        If intYear = 0 Then intYear = intDefYear

        ' The custom prefix makes each outlay value "codeVer:outlayCode" and each label the outlay
        ' code followed by its name. Today's date is passed as the code version.
        SetItems( _
                DDLOul, _
                BaseCodeDT.GetDepPlanOutlayDT( _
                        _Prefix:=" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
                        _filiNo:=intYear, _
                        _AntDepCode:=Nothing, _
                        _DepPlanCode:=strPlanCode, _
                        _CodeKind:=Nothing, _
                        _CodeVer:=System.DateTime.Today.Date, _
                        _OulOutlayCode:=Nothing, _
                        _SortFlag:=":", _
                        _AddDefaultYear:=True, _
                        _Year:=Nothing, _
                        _lssPlanKind:=Nothing, _
                        _CtgCode:=Nothing), _
                _MustSelect:="......", _
                _SelectedValue:=Nothing, _
                _AutoSetIndex:=False, _
                _RemainItems:=False)

        ' When an outlay code is given, the method selects the item whose value is the year, then
        ' ":", then that code. For example, year 112 and "B2" look up "112:B2".
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(intYear = 0, intDefYear & ":" + parOulCode, intYear & ":" + parOulCode), False)
        End If
    End Sub

    ''' <summary>
    ''' Collects the search criteria into a query string and loads FrmVerifyList.aspx with it into
    ''' the frame named "Bottom".
    ''' </summary>
    Protected Sub BtnList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnList.Click
        Dim strBDate, strEDate As String
        Dim intOulYear As Integer
        Dim strPlanCode, strOulCode As String

        ' Each date box is converted only when it is not blank. A blank box leaves its date
        ' variable Nothing, and it is then appended as an empty value.
        If Trim(TBBDate.Text) <> "" Then strBDate = ToolsFun.WebDateFun.StrToDate(Server.HtmlEncode(TBBDate.Text), 0)
        If Trim(TBEDate.Text) <> "" Then strEDate = ToolsFun.WebDateFun.StrToDate(Server.HtmlEncode(TBEDate.Text), 0)

        ' A selected plan supplies the outlay year and the plan code. A selected outlay then
        ' replaces the year with the first part of its own value. For example, plan "112:A01" and
        ' outlay "3:B2" send OulYear 3, PlanCode A01 and OulCode B2.
        If DDLPlan.SelectedValue <> "" Then
            intOulYear = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(0)
            strPlanCode = Server.HtmlEncode(DDLPlan.SelectedValue).Split(":")(1)
        End If

        If DDLOul.SelectedValue <> "" Then
            intOulYear = Server.HtmlEncode(DDLOul.SelectedValue).Split(":")(0)
            strOulCode = Server.HtmlEncode(DDLOul.SelectedValue).Split(":")(1)
        End If

        ' The mod and RejectFun values are passed through unchanged, so the list page receives the
        ' same mode flags this page was opened with.
        Dim strParam As String
        strParam = "AcmYear=" & intDefYear _
                            & "&BDate=" & strBDate & "&EDate=" & strEDate _
                            & "&acvAccKind=" & Server.HtmlEncode(DDLAccKind.SelectedValue) _
                            & "&acvBgtSource=" & Server.HtmlEncode(DDLBgtSource.SelectedValue) _
                            & "&BgtDepCode=" & Server.HtmlEncode(DDLBgtDep.SelectedValue) _
                            & "&WorkDepCode=" & Server.HtmlEncode(DDLWorkDep.SelectedValue) _
                            & "&OulYear=" & intOulYear _
                            & "&PlanCode=" & strPlanCode _
                            & "&OulCode=" & strOulCode _
                            & "&acvPrePayFlag=" & Server.HtmlEncode(DDLPayKind.SelectedValue) _
                            & "&acmEmpNo=" & Server.HtmlEncode(DDLStaffName.SelectedValue) _
                            & "&AcmWordNum=" & Server.UrlEncode(TBAcmWordNum.Text) _
                            & "&PassFlag=" & Server.HtmlEncode(DDLPassFlag.SelectedValue) _
                            & "&visaStage=" & Server.HtmlEncode(DDLVisaStage.SelectedValue) _
                            & "&acmMemo=" & Server.UrlEncode(TBMemo.Text) _
                            & "&mod=" & Server.UrlEncode(strModFlag) _
                            & "&RejectFun=" & Server.UrlEncode(strBatchRejectFlag) _
                            & "&prodvisakind=" & Server.HtmlEncode(DDLProdVisaKind.SelectedValue)

        OpenRptInFrame("FrmVerifyList.aspx?" & strParam, "Bottom", Me)
    End Sub
    ''' <summary>
    ''' Writes an inline script into the response that sets the location of the named frame in the
    ''' parent window. It therefore works only when this page is shown inside a frameset that has a
    ''' frame with that name.
    ''' </summary>
    Private Sub OpenRptInFrame(ByVal parPath As String, ByVal parFrameName As String, ByVal parPage As Page)
        Dim strScript As String
        strScript = "<SCRIPT>OpenPageInFrame(); function OpenPageInFrame()" + "{parent.frames['" + parFrameName + "'].location='" + parPath + "'; }" + "</SCRIPT>"
        Response.Write(strScript)
    End Sub

    ''' <summary>
    ''' A new budget department changes the plans available. The plans are reloaded first, then the
    ''' outlays for the resulting plan selection, then the staff for the new department.
    ''' </summary>
    Protected Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLBgtDep.SelectedIndexChanged
        LoadPlanData()
        LoadOulData()
        LoadStaffData()
    End Sub

    ''' <summary>
    ''' Changing the plan affects only the outlay list, so only that list is reloaded.
    ''' </summary>
    Protected Sub DDLPlan_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        LoadOulData()
    End Sub

End Class
