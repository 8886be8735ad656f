Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.DB.Base.BIZ
    Public Class BaseBiz
        ' 西元日期 → 民國日期文字 yyy/MM/dd
        Public Shared Function WDateToCDate(ByVal parDate As Date) As String
            ' Subtracting 1911 gives the Republic of China year, padded to three digits: 5 March
            ' 2023 becomes "112/03/05" and a 1999 date starts with "088". The invariant culture
            ' keeps the slashes literal, because in a custom date format "/" stands for the
            ' current culture's date separator.
            Return (parDate.Year - 1911).ToString("000") & parDate.ToString("/MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

Namespace Global.DB.BasicData.DAT
    ''' <summary>
    ''' Lookup queries that rename their result columns to Code and Name, the two columns
    ''' WebDDListFun.SetItems reads to fill a drop-down list.
    ''' </summary>
    Public Class BasicDataDT
        Public Shared Function GetDepDT(ByVal _DepKind As String, ByVal _DepCode As String, ByVal _DepName As String, ByVal _lssDepCode As String, _
                                        ByVal _ShowEndFlag As Integer, ByVal _ShowAllFlag As Boolean, ByVal _SortFlag As String, ByVal _Year As Integer) As DataTable
            ' The condition 1=1 lets each optional filter be appended with a leading And, whether
            ' or not it is the first condition.
            Dim MyStr As String = " Select dptCode As Code, dptName As Name From codDepartName Where 1=1 "
            ' Visual Basic treats Nothing as an empty string when it is compared with a String, so
            ' both Nothing and "" leave the filter off and every department is listed.
            If _DepCode <> Nothing Then MyStr &= " And dptCode=@parDepCode "
            ' The parameter is always passed, with Nothing turned into "" by the concatenation;
            ' GetTable adds it only when @parDepCode actually appears in the statement text.
            Return DB.BaseSql.DAT.BaseFun.GetTable(MyStr & " Order By dptCode ", New SqlParameter("@parDepCode", _DepCode & ""))
        End Function

        Public Shared Function GetAccKindDT(ByVal _Year As Integer, ByVal _AccKind As String, ByVal _lssAccKind As String, ByVal _AccName As String, ByVal _lssAccName As String) As DataTable
            Return DB.BaseSql.DAT.BaseFun.GetTable(" Select accKind As Code, accName As Name From codAccKind Order By accKind ")
        End Function

        Public Shared Function GetBgtSourceDT(ByVal _Year As Integer, ByVal _FundYear As Integer, ByVal _BgtSource As String, ByVal _lssBgtSource As String, _
                                              ByVal _Kind As Integer, ByVal _KindList As String, ByVal _ShowAllFlag As Boolean, ByVal _SortFlag As String, _
                                              ByVal _AddDefaultYear As Boolean) As DataTable
            ' Only budget sources whose bgsFundYear equals _FundYear are returned, sorted by
            ' bgsCode.
            Return DB.BaseSql.DAT.BaseFun.GetTable(" Select bgsCode As Code, bgsName As Name From codBgtSource Where bgsFundYear=@parFundYear Order By bgsCode ", _
                                                   New SqlParameter("@parFundYear", _FundYear))
        End Function
    End Class

    Public Class BasicData
        Public Shared Function GetStaffDataForDDL(ByVal parKind As Integer, ByVal parDepCode As String) As DataTable
            Dim MyStr As String = " Select stfNo As Code, stfName As Name From codStaff Where 1=1 "
            ' This uses the same optional filter as GetDepDT: an empty or Nothing parDepCode lists
            ' all staff, otherwise only staff with that stfDepCode.
            If parDepCode <> Nothing Then MyStr &= " And stfDepCode=@parDepCode "
            Return DB.BaseSql.DAT.BaseFun.GetTable(MyStr & " Order By stfNo ", New SqlParameter("@parDepCode", parDepCode & ""))
        End Function
    End Class
End Namespace

Namespace Global.DB.LSBAct.DAT
    Public Class BaseCodeDT
        ' 部門的計畫；_SortFlag=":" 時 Code 為 "年度:計畫代碼"
        Public Shared Function GetDepPlanDT(ByVal _Prefix As String, ByVal _filiNo As Integer, ByVal _AntDepCode As String, ByVal _CodeKind As String, _
                                            ByVal _CodeVer As String, ByVal _Kind As Integer, ByVal _SortFlag As String, ByVal _AddDefaultYear As Boolean, _
                                            ByVal _YearKind As Integer, ByVal _MultiPlan As String, ByVal _lssPlanKind As String, ByVal _IncludeAntCode As String) As DataTable
            ' With _SortFlag ":", STR turns codCodeVer into right-aligned text ten characters wide
            ' and LTRIM strips the padding, so version 112 with plan "A01" gives Code "112:A01";
            ' any other flag gives just "A01". Name is always the plan code, three spaces, then
            ' the plan name.
            Dim MyStr As String = " Select " & IIf(_SortFlag = ":", "LTRIM(STR(codCodeVer))+':'+plnPlanCode", "plnPlanCode") & " As Code, plnPlanCode+'   '+plnPlanName As Name " _
                                & " From codPlanCode Where codCodeVer=@parFiliNo "
            ' @parFiliNo limits plans to one codCodeVer; a non-empty _AntDepCode also restricts
            ' them to that plnDepCode.
            If _AntDepCode <> Nothing Then MyStr &= " And plnDepCode=@parAntDepCode "
            Return DB.BaseSql.DAT.BaseFun.GetTable(MyStr & " Order By plnPlanCode ", _
                                                   New SqlParameter("@parFiliNo", _filiNo), New SqlParameter("@parAntDepCode", _AntDepCode & ""))
        End Function

        Public Shared Function GetDepPlanOutlayDT(ByVal _Prefix As String, ByVal _filiNo As Integer, ByVal _AntDepCode As String, ByVal _DepPlanCode As String, _
                                                  ByVal _CodeKind As String, ByVal _CodeVer As Date, ByVal _OulOutlayCode As String, ByVal _SortFlag As String, _
                                                  ByVal _AddDefaultYear As Boolean, ByVal _Year As Integer, ByVal _lssPlanKind As String, ByVal _CtgCode As String) As DataTable
            ' _Prefix is spliced in as the whole select list, so the caller chooses the columns
            ' returned and must write them against alias A; "Order By 1" then sorts by whichever
            ' column the caller listed first.
            Dim MyStr As String = " Select " & _Prefix & " From codOutlayCode A Where A.codCodeVer=@parFiliNo "
            ' A Nothing or empty _DepPlanCode lists the outlay codes of every plan in the version.
            If _DepPlanCode <> Nothing Then MyStr &= " And A.oulPlanCode=@parPlanCode "
            Return DB.BaseSql.DAT.BaseFun.GetTable(MyStr & " Order By 1 ", _
                                                   New SqlParameter("@parFiliNo", _filiNo), New SqlParameter("@parPlanCode", _DepPlanCode & ""))
        End Function
    End Class

    Public Class BasicData
        ' 未登入時整個視窗回到登入頁
        Public Shared Sub CheckSession(ByVal parPage As Page, ByVal parUserName As Object, ByVal parKind As Integer)
            ' Concatenating with "" makes a Nothing session value equal "", so a missing user name
            ' and a blank one both send the browser to the SignInUrl setting.
            If parUserName & "" = "" Then
                parPage.Response.Write("<script>top.location='" & ConfigurationManager.AppSettings("SignInUrl") & "';</script>")
                ' Response.End stops the request at this point, so the calling page runs none of
                ' its remaining code for a signed-out user.
                parPage.Response.End()
            End If
        End Sub
    End Class
End Namespace

Namespace Global.DB.BaseSql.DAT
    ''' <summary>
    ''' Shared plumbing for the classes below: GetTable reads on a fresh connection with no
    ''' transaction, and RunSql writes either inside a caller's transaction or inside one it opens
    ''' and finishes itself.
    ''' </summary>
    Public Class BaseFun
        ' 未傳入連線時開新連線、交易與命令並傳回 True
        Public Shared Function ChecMSDbCon(ByRef parSqlCm As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            ' With no connection the method creates everything: a new open connection, a
            ' transaction on it and a command bound to that transaction. True tells the caller
            ' that it owns these objects and must commit or roll back and then close them.
            If parCn Is Nothing Then
                parCn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
                parCn.Open()
                parTrans = parCn.BeginTransaction()
                parSqlCm = parCn.CreateCommand()
                parSqlCm.Transaction = parTrans
                Return True
            End If
            ' With a connection given, the caller's command is reused or a new one created, and it
            ' is then bound to the caller's connection and transaction so the statement joins that
            ' work; False leaves ownership with the caller.
            If parSqlCm Is Nothing Then parSqlCm = parCn.CreateCommand()
            parSqlCm.Connection = parCn
            parSqlCm.Transaction = parTrans
            Return False
        End Function

        Friend Shared Function GetTable(ByVal MyStr As String, ByVal ParamArray parPars() As SqlParameter) As DataTable
            ' The connection is created closed, and the SqlDataAdapter in GetDbTable opens and
            ' closes it around the fill. No transaction is attached, so the read is separate from
            ' any RunSql work in progress.
            Dim Cm As New SqlCommand(MyStr, ToolsFun.MsDbFun.NewConn(Nothing, Nothing))
            For Each MyPar As SqlParameter In parPars
                ' A parameter is added only when its name occurs in the statement text, so callers
                ' can always pass the parameter of an optional filter; when the filter text was
                ' not appended, that parameter is skipped.
                If MyStr.Contains(MyPar.ParameterName) Then Cm.Parameters.Add(MyPar)
            Next
            Return ToolsFun.MsDbFun.GetDbTable(Cm, Nothing, Nothing, -1)
        End Function

        Friend Shared Function DateOrNull(ByVal parDate As String) As Object
            ' Empty or Nothing text becomes DBNull.Value, so the column is set to SQL NULL. Any
            ' other text, such as "2024/01/05", is passed as a string and the server does the
            ' conversion.
            Return IIf(parDate & "" = "", DBNull.Value, parDate)
        End Function

        ' 依 UpdateAcvPassMoney 的方式執行異動：自開連線時自行提交或還原
        Friend Shared Function RunSql(ByVal MyStr As String, ByVal parCn As SqlConnection, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, _
                                      ByVal ParamArray parPars() As SqlParameter) As String
            ' parCn, parSqlCm and parTrans are ByVal here, so a connection opened by ChecMSDbCon
            ' lives only in these locals and is closed in Finally; the caller's variables never
            ' change.
            Dim blnNewConn As Boolean = ChecMSDbCon(parSqlCm, parTrans, parCn)
            With parSqlCm
                .CommandText = MyStr
                .CommandType = CommandType.Text
                ' A caller may reuse one command for several statements in its transaction, so the
                ' command can still hold the last statement's parameters; clearing them prevents a
                ' duplicate parameter name.
                .Parameters.Clear()
                For Each MyPar As SqlParameter In parPars
                    ' As in GetTable, parameters that are not named in the text are left off, for
                    ' example @parMemo when no memo column is being set.
                    If MyStr.Contains(MyPar.ParameterName) Then .Parameters.Add(MyPar)
                Next
            End With
            Try
                ' GetDbVal finds the connection already open and so leaves it open. The scalar it
                ' returns is ignored, because only success or failure matters here.
                Call ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
                ' The commit happens only when this call owns the transaction; with a caller's
                ' transaction, the caller commits all of its statements together.
                If blnNewConn Then parTrans.Commit()
                Return "Y"
            Catch ex As Exception
                ' An owned transaction is rolled back and the error is shown as a browser alert,
                ' and the call returns "N". With a caller's transaction nothing is undone here,
                ' and the exception is rethrown so the caller can roll back the whole unit. "N"
                ' therefore comes only from calls that opened their own connection.
                If blnNewConn Then
                    parTrans.Rollback()
                    ToolsFun.WebMsgFun.Show(ex.Message)
                Else
                    Throw
                End If
                Return "N"
            Finally
                ' Only objects this call created are disposed; a caller's connection and command
                ' stay open for its next statement.
                If blnNewConn Then
                    parSqlCm.Dispose()
                    parCn.Close()
                    parCn.Dispose()
                End If
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Each flag update is one statement run through RunSql. Passing parCn as Nothing makes the
    ''' call commit by itself; passing an open connection and transaction makes it part of the
    ''' caller's work.
    ''' </summary>
    Public Class BaseAct
        ' 會計室審核註記
        Public Shared Function UpdateAccPassFlag(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPassFlag As String, _
                                                 ByVal parPassDate As String, ByVal parPassUser As String, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
                                                 ByVal parAcvNo As Integer, ByVal parMemo As String, ByVal parCn As SqlConnection, ByVal parSqlCm As SqlCommand, _
                                                 ByVal parTrans As SqlTransaction, ByVal parPage As Page) As String
            ' Sets acmPassFlag, acmPassDate, acmPassUser and, when a memo is given, acmPassMemo in
            ' the table the caller names, for the rows that match year and number.
            Return UpdateMainFlag(parTableName, "acmPass", parAcmYear, parAcmNo, parPassFlag, parPassDate, parPassUser, parMemo, parCn, parSqlCm, parTrans)
        End Function

        ' 預控人員審核註記
        Public Shared Function UpdateAcmUnitPassFlag(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parPassFlag As String, _
                                                     ByVal parPassDate As String, ByVal parPassUser As String, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
                                                     ByVal parAcvNo As Integer, ByVal parMemo As String, ByVal parCn As SqlConnection, ByVal parSqlCm As SqlCommand, _
                                                     ByVal parTrans As SqlTransaction, ByVal parPage As Page) As String
            ' Works like UpdateAccPassFlag but with the prefix acmUnitPass, so acmUnitPassFlag,
            ' acmUnitPassDate, acmUnitPassUser and acmUnitPassMemo are written.
            Return UpdateMainFlag(parTableName, "acmUnitPass", parAcmYear, parAcmNo, parPassFlag, parPassDate, parPassUser, parMemo, parCn, parSqlCm, parTrans)
        End Function

        ' 秘書室審核註記 (actMainProd，無資料時新增)
        Public Shared Function UpdateSecrearyFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parPassFlag As String, _
                                                  ByVal parPassUser As String, ByVal parPassDate As String, ByVal parAcvNo As Integer, ByVal parMemo As String, _
                                                  ByVal parCn As SqlConnection, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parPage As Page) As String
            ' One batch: the Insert adds a bare key row only when none exists for year, number and
            ' sub-number, so the Update that follows always has a row to change. Both run in one
            ' command and share RunSql's transaction. An empty memo leaves acmProdAssMemo out of
            ' the Set clause, so the stored memo is kept.
            Dim MyStr As String = " Insert Into actMainProd (acmYear, acmNo, acmNo1) Select @parAcmYear, @parAcmNo, @parAcmNo1 " _
                                & " Where Not Exists (Select * From actMainProd Where acmYear=@parAcmYear And acmNo=@parAcmNo And acmNo1=@parAcmNo1); " _
                                & " Update actMainProd Set acmProdAssFlag=@parPassFlag, acmProdAssUser=@parPassUser, acmProdAssDate=@parPassDate " _
                                & IIf(parMemo <> Nothing, ", acmProdAssMemo=@parMemo ", "") _
                                & " Where acmYear=@parAcmYear And acmNo=@parAcmNo And acmNo1=@parAcmNo1 "
            Return BaseFun.RunSql(MyStr, parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmNo", parAcmNo), New SqlParameter("@parAcmNo1", parAcmNo1), _
                                  New SqlParameter("@parPassFlag", parPassFlag), New SqlParameter("@parPassUser", parPassUser & ""), _
                                  New SqlParameter("@parPassDate", BaseFun.DateOrNull(parPassDate)), New SqlParameter("@parMemo", parMemo & ""))
        End Function

        ''' <summary>
        ''' Shared body of the two acm flag updates: parField is a column-name prefix, and Flag,
        ''' Date, User and Memo are appended to it.
        ''' </summary>
        Private Shared Function UpdateMainFlag(ByVal parTableName As String, ByVal parField As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                                               ByVal parPassFlag As String, ByVal parPassDate As String, ByVal parPassUser As String, ByVal parMemo As String, _
                                               ByVal parCn As SqlConnection, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction) As String
            ' For parField "acmUnitPass" with a memo, the Set clause becomes
            ' acmUnitPassFlag=@parPassFlag, acmUnitPassDate=@parPassDate,
            ' acmUnitPassUser=@parPassUser, acmUnitPassMemo=@parMemo. Without a memo that column
            ' is left unchanged, and RunSql drops the unused @parMemo.
            Dim MyStr As String = " Update " & parTableName & " Set " & parField & "Flag=@parPassFlag, " & parField & "Date=@parPassDate, " & parField & "User=@parPassUser " _
                                & IIf(parMemo <> Nothing, ", " & parField & "Memo=@parMemo ", "") _
                                & " Where acmYear=@parAcmYear And acmNo=@parAcmNo "
            Return BaseFun.RunSql(MyStr, parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmNo", parAcmNo), _
                                  New SqlParameter("@parPassFlag", parPassFlag), New SqlParameter("@parPassUser", parPassUser & ""), _
                                  New SqlParameter("@parPassDate", BaseFun.DateOrNull(parPassDate)), New SqlParameter("@parMemo", parMemo & ""))
        End Function
    End Class

    Public Class BasePayMDL
        Private Const WordNumWhere As String = " acmYear=@parAcmYear And acpPayNo=@parAcpPayNo And acmNo In (Select acmNo From actMain Where acmYear=@parAcmYear " _
                                             & " And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)=@parAcmWordNum) "

        ' 付款的會計室審核註記
        Public Shared Function UpdateAccPassFlag(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                                                 ByVal parAcpPayNo As Integer, ByVal parPassFlag As String, ByVal parPassDate As String, ByVal parAcmNo1 As Integer, _
                                                 ByVal parAcpPayNo1 As Integer, ByVal parMemo As String, ByVal parPassUser As String, ByVal parAcmNo2 As Integer, _
                                                 ByVal parAcvSubNo As Integer, ByVal parCn As SqlConnection, ByVal parSqlCm As SqlCommand, _
                                                 ByVal parTrans As SqlTransaction, ByVal parPage As Page) As String
            ' Pay rows are matched on main year, main number, pay year and pay number together.
            ' The caller names the table, and the memo column is set only for a non-empty memo.
            Dim MyStr As String = " Update " & parTableName & " Set acpPassFlag=@parPassFlag, acpPassDate=@parPassDate, acpPassUser=@parPassUser " _
                                & IIf(parMemo <> Nothing, ", acpPassMemo=@parMemo ", "") _
                                & " Where acmYear=@parAcmYear And acmNo=@parAcmNo And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo "
            Return BaseFun.RunSql(MyStr, parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmNo", parAcmNo), _
                                  New SqlParameter("@parAcpPayYear", parAcpPayYear), New SqlParameter("@parAcpPayNo", parAcpPayNo), _
                                  New SqlParameter("@parPassFlag", parPassFlag), New SqlParameter("@parPassUser", parPassUser & ""), _
                                  New SqlParameter("@parPassDate", BaseFun.DateOrNull(parPassDate)), New SqlParameter("@parMemo", parMemo & ""))
        End Function

        ' 主檔確認最後傳票類別
        Public Shared Function UpdateMyFinalFlag(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parFinalFlag As String, ByVal parFinalDate As String, _
                                                 ByVal parFinalUser As String, ByVal parFinalKind As String, ByVal parSqlCm As SqlCommand, _
                                                 ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction) As String
            ' Every actMain row of the year whose effective word number (the same IsNull chain as
            ' WordNumWhere) matches is updated, so several main numbers that share one word number
            ' all get the same final flag, date and kind.
            Dim MyStr As String = " Update actMain Set acmFinalFlag=@parFinalFlag, acmFinalDate=@parFinalDate, acmFinalKind=@parFinalKind " _
                                & " Where acmYear=@parAcmYear And IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum)=@parAcmWordNum "
            Return BaseFun.RunSql(MyStr, parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmWordNum", parAcmWordNum & ""), _
                                  New SqlParameter("@parFinalFlag", parFinalFlag), New SqlParameter("@parFinalDate", BaseFun.DateOrNull(parFinalDate)), _
                                  New SqlParameter("@parFinalKind", parFinalKind))
        End Function

        ' 付款的產品核銷類別
        Public Shared Function UpdateAcpProdVisaKind(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parAcpPayNo As Integer, _
                                                     ByVal parProdVisaKind As String, ByVal parUserName As String, ByVal parKind As String, _
                                                     ByVal parSqlCm As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction) As String
            ' Sets acpProdVisaKind on every pay row that WordNumWhere selects, and these rows can
            ' span several acmNo values of one word number.
            Return BaseFun.RunSql(" Update actPay Set acpProdVisaKind=@parProdVisaKind Where " & WordNumWhere, parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmWordNum", parAcmWordNum & ""), _
                                  New SqlParameter("@parAcpPayNo", parAcpPayNo), New SqlParameter("@parProdVisaKind", parProdVisaKind))
        End Function

        ' 清除付款明細號 (FK = 付款)
        Public Shared Function UpdateClearFKDetailNo(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parAcpPayNo As Integer, _
                                                     ByVal parFlag As String, ByVal parUserName As String, ByVal parKind As String, _
                                                     ByVal parSqlCm As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction) As String
            ' Sets acpFKDetailNo to NULL on every pay row that WordNumWhere selects.
            Return BaseFun.RunSql(" Update actPay Set acpFKDetailNo=Null Where " & WordNumWhere, parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmWordNum", parAcmWordNum & ""), _
                                  New SqlParameter("@parAcpPayNo", parAcpPayNo))
        End Function
    End Class

    Public Class PayVisaToAccData
        ' 付款的分錄複製到會計轉檔資料，取該年度新的轉檔編號
        Public Shared Function ChkAccExchNo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
                                            ByVal parAcvNo As Integer, ByVal parAcvNo1 As Integer, ByVal parAcvNo2 As Integer, _
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo As Integer, _
                                            ByVal parKind As String, ByVal parMemo As String, ByVal parSqlCm As SqlCommand, ByVal parCn As SqlConnection, _
                                            ByVal parTrans As SqlTransaction, ByVal parExchNo As Integer) As String
            ' One accVisaData row is inserted for each actPayVisa line of the pay. A line matches
            ' on acmNoPrv when that is set and on acmNo otherwise. The scalar subquery sees
            ' accVisaData as it was before the statement, so all lines copied by one call share
            ' one exchange number: if the year's highest is 41 they all get 42, and a year with
            ' none starts at 1. The stored acmNo is always @parAcmNo.
            Dim MyStr As String = " Insert Into accVisaData (accExchYear, accExchNo, acmYear, acmNo, acvNo, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvOutlayCode, acvMoney) " _
                                & " Select @parAcmYear, (Select IsNull(Max(accExchNo), 0) + 1 From accVisaData Where accExchYear=@parAcmYear) " _
                                & " , @parAcmYear, @parAcmNo, acvNo, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvOutlayCode, acvMoney " _
                                & " From actPayVisa Where acmYear=@parAcmYear And IsNull(acmNoPrv, acmNo)=@parAcmNo And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo "
            Return BaseFun.RunSql(MyStr, parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmNo", parAcmNo), _
                                  New SqlParameter("@parAcpPayYear", parAcpPayYear), New SqlParameter("@parAcpPayNo", parAcpPayNo))
        End Function

        ' 刪除該付款已轉入會計的分錄
        Public Shared Function DeleteAccVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
                                                 ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, _
                                                 ByVal parSqlCm As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction) As String
            ' Matches on the acmNo that ChkAccExchNo stored, which is @parAcmNo, so it removes
            ' what that method copied for this pay under every exchange number.
            Return BaseFun.RunSql(" Delete From accVisaData Where acmYear=@parAcmYear And acmNo=@parAcmNo And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo ", _
                                  parCn, parSqlCm, parTrans, _
                                  New SqlParameter("@parAcmYear", parAcmYear), New SqlParameter("@parAcmNo", parAcmNo), _
                                  New SqlParameter("@parAcpPayYear", parAcpPayYear), New SqlParameter("@parAcpPayNo", parAcpPayNo))
        End Function
    End Class
End Namespace
