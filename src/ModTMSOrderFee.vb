' Copies one local fee into the AWCargoWebZT database when the fee's account object number is
' "0791", and reports whether the copy completed. The single function loads the fee and matches
' the local order's SubOrderBillCode to a partner order's OrderBillCode. It then inserts a
' SvcOrderFee row and a SvcAccount row under that partner order, built from the loaded fee and
' account values. The new fee row is linked to the new account row, and an operation log entry is
' saved against the local order. Rows from a push that did not complete are deleted again, so the
' result is True only for a fee outside "0791" or after the log entry saves.
Imports AWSysBase
Imports AWFMSMainBase
Imports Newtonsoft.Json

''' <summary>
''' The module holds no fields, so each call works only from its arguments and the database, and
''' calls share no state.
''' </summary>
Module ModTMSOrderFee
    ''' <summary>
    ''' Needs a fee ID that LoadFromDB can find. Returns False when the fee cannot be loaded, when
    ''' the local or partner order lookup finds nothing, or when an insert, the link update or the
    ''' log save fails. Returns True at once for a fee whose account object number is not "0791".
    ''' Every SQL statement runs through G_objService.
    ''' </summary>
    Public Function SubEDI_TMSToZTOrderFee(ByVal strMethod As String,
                ByVal G_objService As SysServer,
                ByVal strCustomerNo As String, ByVal lMyOrderFee As Integer,
                ByVal oResult As EDIResult, ByVal oEDIOpType As Fennoza.AWSysPrevlige.SysEDIOpMTType) As Boolean
        ' Stays at the Boolean default False on every path except the log save near the end, so
        ' the early exits need no explicit assignment.
        Dim isSuccess As Boolean


        ' After LoadFromDB, Obj_Fee supplies the SvcOrderFee values. Obj_Acc supplies the
        ' SvcAccount values, the FeeObjectNo tested below and the local OrderBillID used for the
        ' lookup and the log entry.
        Dim objFee As New Fennoza.AWFinMain.FinFee
        ' The service is attached before LoadFromDB. It is the same G_objService that runs every
        ' query, insert, update and delete in this function.
        objFee.SetService(G_objService)

        ' Reused for the local lookup, the partner lookup and the link update, and fully
        ' reassigned each time.
        Dim strSQL As String = ""
        ' Holds one query result at a time. The partner lookup overwrites the local result, which
        ' is why SubOrderBillCode is copied into strOrderCode first.
        Dim objTempTable As DataTable = Nothing

        ' When the fee cannot be loaded, nothing is written and the final Return gives False.
        If objFee.LoadFromDB(lMyOrderFee) Then
            ' Holds the account's FeeObjectNo, not the fee row's own FeeObjectNo, as the value
            ' that chooses the branch.
            Dim strCustomCode As String
            strCustomCode = objFee.Obj_Acc.FeeObjectNo
            ' Only this object number leads to a push. Any other value goes to the Else branch,
            ' which reports success without writing anything.
            If strCustomCode = "0791" Then
                Dim strOrderCode As String = ""
                ' Finds the local order's SubOrderBillCode, the key that ties it to a partner
                ' order. The numeric local OrderBillID is concatenated straight into the text.
                strSQL = "Select SvcOrderBill.SubOrderBillCode From SvcOrderBill Where " &
                "SvcOrderBill.OrderBillID=" & objFee.Obj_Acc.OrderBillID
                ' The returned table is checked for rows before it is read, so a missing local
                ' order is not an error here.
                objTempTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                ' With no local row, strOrderCode stays empty and the length test below skips all
                ' partner work, so the result stays False.
                If objTempTable.Rows.Count > 0 Then
                    ' Only the first row is read, after the value passes through SB_MyTrim.
                    strOrderCode = G_objService.SB_MyTrim(objTempTable.Rows(0)("SubOrderBillCode"))
                End If
                ' An empty code ends the push with False and no query against AWCargoWebZT.
                If strOrderCode.Length > 0 Then
                    ' Cleared before the partner query is built piece by piece. Each piece starts
                    ' with vbCrLf, so the text begins with a line break, which SQL ignores as
                    ' whitespace.
                    strSQL = ""
                    strSQL &= vbCrLf & "Select "
                    strSQL &= vbCrLf & "	AWCargoWebZT.dbo.SvcOrderBill.OrderBillID"
                    strSQL &= vbCrLf & "From "
                    strSQL &= vbCrLf & "	AWCargoWebZT.dbo.SvcOrderBill "
                    strSQL &= vbCrLf & "Where "
                    ' Matches OrderBillCode to the local SubOrderBillCode. For example, local
                    ' order 15 with SubOrderBillCode ABC finds the partner row whose OrderBillCode
                    ' is ABC, say OrderBillID 42.
                    strSQL &= vbCrLf & "	AWCargoWebZT.dbo.SvcOrderBill.OrderBillCode='" & G_objService.SB_FormatSQLString(strOrderCode) & "'"

                    ' Replaces the local lookup result. That result is no longer needed because
                    ' strOrderCode already holds its value.
                    objTempTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                    ' Receives the partner OrderBillID that both new rows are filed under. The log
                    ' entry later uses the local OrderBillID instead.
                    Dim l中泰订单ID As Integer = 0
                    ' If no partner order has that code, nothing is inserted and False is
                    ' returned.
                    If objTempTable.Rows.Count > 0 Then
                        ' If several partner orders share the code, only the first row returned is
                        ' used.
                        l中泰订单ID = objTempTable.Rows(0)("OrderBillID")

                        ' Both insert strings are built in full before either runs, so an error
                        ' while building them happens before any write.
                        Dim strInsertSQL As String = ""
                        ' Holds the SvcAccount insert, which reads from Obj_Acc instead of
                        ' Obj_Fee.
                        Dim sstrInsertSQLAcc As String = ""
                        ' The column list and the Values list match by position: 71 columns and 71
                        ' values in the same order. Adding, removing or moving a column means
                        ' changing both lists at the same place, or values land in the wrong
                        ' columns.
                        strInsertSQL = "Insert Into AWCargoWebZT.dbo.SvcOrderFee ("
                        ' Filled with -1 at insert time and replaced by the real SvcAccount ID in
                        ' the link update once both inserts return IDs.
                        strInsertSQL &= "AccountID,"
                        strInsertSQL &= "OrderBillID,"
                        strInsertSQL &= "HBillID,"
                        strInsertSQL &= "FeeObjectNo,"
                        strInsertSQL &= "FeeTypeNo,"
                        strInsertSQL &= "Unit,"
                        strInsertSQL &= "UnitPrice,"
                        strInsertSQL &= "FeeAmount,"
                        strInsertSQL &= "NoTaxFeeAmount,"
                        strInsertSQL &= "CreditDebitType,"
                        strInsertSQL &= "CurrencyType,"
                        strInsertSQL &= "AccountType,"
                        strInsertSQL &= "FeeNote,"
                        strInsertSQL &= "FeePayType,"
                        strInsertSQL &= "PrintAmount,"
                        strInsertSQL &= "MakingDate,"
                        strInsertSQL &= "MakingPersonNo,"
                        strInsertSQL &= "LatestDate,"
                        strInsertSQL &= "LatestPersonNo,"
                        strInsertSQL &= "ExchangeRate,"
                        strInsertSQL &= "ClassNo,"
                        strInsertSQL &= "DepartmentNo,"
                        strInsertSQL &= "VoucherID,"
                        strInsertSQL &= "DistributeType,"
                        strInsertSQL &= "InvoiceID,"
                        strInsertSQL &= "Out1ID,"
                        strInsertSQL &= "Out2ID,"
                        strInsertSQL &= "Out3ID,"
                        strInsertSQL &= "Out4ID,"
                        strInsertSQL &= "Out5ID,"
                        strInsertSQL &= "FinInterfaceID,"
                        strInsertSQL &= "TaxAmount,"
                        strInsertSQL &= "PrintFeeName,"
                        strInsertSQL &= "FeeOverAmount,"
                        strInsertSQL &= "FeeOverFlag,"
                        strInsertSQL &= "FeeOverDate,"
                        strInsertSQL &= "FeeOverPsnNo,"
                        strInsertSQL &= "FeeRcvFlag,"
                        strInsertSQL &= "FeeRcvDate,"
                        strInsertSQL &= "FeeRcvPsnNo,"
                        strInsertSQL &= "FeeChkFlag,"
                        strInsertSQL &= "FeeChkDate,"
                        strInsertSQL &= "FeeChkPsnNo,"
                        strInsertSQL &= "FeeOverCode,"
                        strInsertSQL &= "FeeInvoCode,"
                        strInsertSQL &= "UnitType,"
                        strInsertSQL &= "InitCurrType,"
                        strInsertSQL &= "InitAmount,"
                        strInsertSQL &= "OrderProcessID,"
                        strInsertSQL &= "ConBillID,"
                        strInsertSQL &= "TruckBillID,"
                        strInsertSQL &= "InMainID,"
                        strInsertSQL &= "OutPreMainID,"
                        strInsertSQL &= "OutMainID,"
                        strInsertSQL &= "TrkCarBillID,"
                        strInsertSQL &= "TrkCarDetailID,"
                        strInsertSQL &= "OilCardNo,"
                        strInsertSQL &= "CarCode,"
                        strInsertSQL &= "FeePayWay,"
                        strInsertSQL &= "PrintFlag,"
                        strInsertSQL &= "InvoiceFlag,"
                        strInsertSQL &= "OverMoneyFlag,"
                        strInsertSQL &= "FeeObject,"
                        strInsertSQL &= "FeeMakingDate,"
                        strInsertSQL &= "FeeMakingPersonNo,"
                        strInsertSQL &= "CreditDebit,"
                        strInsertSQL &= "TaxRateType,"
                        strInsertSQL &= "TaxSum,"
                        strInsertSQL &= "FeferRate,"
                        strInsertSQL &= "OrderFeeNote,"
                        ' The last column has no trailing comma, to match the last value, which is
                        ' appended with an empty string instead of a comma.
                        strInsertSQL &= "AmountMoney"
                        strInsertSQL &= ") Values("
                        ' Placeholder AccountID. The later update uses the fee row's OrderFeeID to
                        ' find the row and set the real value.
                        strInsertSQL &= -1 & ","
                        ' The partner order ID goes here instead of the local one, so in the
                        ' example the copied fee belongs to order 42, not 15.
                        strInsertSQL &= l中泰订单ID & ","
                        ' HBillID is copied unchanged from the local fee, unlike the account row,
                        ' which receives -1 for HBillID.
                        strInsertSQL &= objFee.Obj_Fee.HBillID & ","
                        ' FeeObjectNo is fixed to "0388" whatever the local fee holds. The same
                        ' code is written to AccountObjectNo and FeeObjectNo in the account row.
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString("0388") & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeTypeNo) & "',"
                        ' Numeric fields are concatenated without quotes. Only text and date
                        ' columns are wrapped in single quotes.
                        strInsertSQL &= objFee.Obj_Fee.Unit & ","
                        strInsertSQL &= objFee.Obj_Fee.UnitPrice & ","
                        ' Amounts and prices are copied unchanged, with no currency or rate
                        ' conversion between the two databases.
                        strInsertSQL &= objFee.Obj_Fee.FeeAmount & ","
                        strInsertSQL &= objFee.Obj_Fee.NoTaxFeeAmount & ","
                        ' CreditDebitType is fixed to 0 instead of copied. The account row sets
                        ' its own CreditDebitType to 0 in the same way.
                        strInsertSQL &= 0 & ","
                        strInsertSQL &= objFee.Obj_Fee.CurrencyType & ","
                        strInsertSQL &= objFee.Obj_Fee.AccountType & ","
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeNote) & "',"
                        strInsertSQL &= objFee.Obj_Fee.FeePayType & ","
                        strInsertSQL &= objFee.Obj_Fee.PrintAmount & ","
                        ' Dates are quoted text in yyyy-MM-dd HH:mm:ss form with a 24-hour clock.
                        ' No column is ever sent as NULL, so an unset date is still written as its
                        ' formatted default.
                        strInsertSQL &= "'" & Format(objFee.Obj_Fee.MakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.MakingPersonNo) & "',"
                        strInsertSQL &= "'" & Format(objFee.Obj_Fee.LatestDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.LatestPersonNo) & "',"
                        ' The local exchange rate travels with the amounts, so the partner row
                        ' keeps the rate the fee was made with.
                        strInsertSQL &= objFee.Obj_Fee.ExchangeRate & ","
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.ClassNo) & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.DepartmentNo) & "',"
                        strInsertSQL &= objFee.Obj_Fee.VoucherID & ","
                        strInsertSQL &= objFee.Obj_Fee.DistributeType & ","
                        strInsertSQL &= objFee.Obj_Fee.InvoiceID & ","
                        strInsertSQL &= objFee.Obj_Fee.Out1ID & ","
                        strInsertSQL &= objFee.Obj_Fee.Out2ID & ","
                        strInsertSQL &= objFee.Obj_Fee.Out3ID & ","
                        strInsertSQL &= objFee.Obj_Fee.Out4ID & ","
                        strInsertSQL &= objFee.Obj_Fee.Out5ID & ","
                        strInsertSQL &= objFee.Obj_Fee.FinInterfaceID & ","
                        strInsertSQL &= objFee.Obj_Fee.TaxAmount & ","
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.PrintFeeName) & "',"
                        strInsertSQL &= objFee.Obj_Fee.FeeOverAmount & ","
                        strInsertSQL &= objFee.Obj_Fee.FeeOverFlag & ","
                        strInsertSQL &= "'" & Format(objFee.Obj_Fee.FeeOverDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeOverPsnNo) & "',"
                        strInsertSQL &= objFee.Obj_Fee.FeeRcvFlag & ","
                        strInsertSQL &= "'" & Format(objFee.Obj_Fee.FeeRcvDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeRcvPsnNo) & "',"
                        strInsertSQL &= objFee.Obj_Fee.FeeChkFlag & ","
                        strInsertSQL &= "'" & Format(objFee.Obj_Fee.FeeChkDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeChkPsnNo) & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeOverCode) & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeInvoCode) & "',"
                        strInsertSQL &= objFee.Obj_Fee.UnitType & ","
                        strInsertSQL &= objFee.Obj_Fee.InitCurrType & ","
                        strInsertSQL &= objFee.Obj_Fee.InitAmount & ","
                        ' The eight columns OrderProcessID through TrkCarDetailID all receive -1
                        ' instead of local values, in the same order as their column names above.
                        strInsertSQL &= -1 & ","
                        strInsertSQL &= -1 & ","
                        strInsertSQL &= -1 & ","
                        strInsertSQL &= -1 & ","
                        strInsertSQL &= -1 & ","
                        strInsertSQL &= -1 & ","
                        strInsertSQL &= -1 & ","
                        strInsertSQL &= -1 & ","
                        ' OilCardNo and CarCode are still copied as text, even though the
                        ' vehicle-related ID columns above were set to -1.
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.OilCardNo) & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.CarCode) & "',"
                        strInsertSQL &= objFee.Obj_Fee.FeePayWay & ","
                        strInsertSQL &= objFee.Obj_Fee.PrintFlag & ","
                        strInsertSQL &= objFee.Obj_Fee.InvoiceFlag & ","
                        strInsertSQL &= objFee.Obj_Fee.OverMoneyFlag & ","
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeObject) & "',"
                        strInsertSQL &= "'" & Format(objFee.Obj_Fee.FeeMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.FeeMakingPersonNo) & "',"
                        ' CreditDebit is copied from the local fee, while CreditDebitType earlier
                        ' in the same row was fixed to 0.
                        strInsertSQL &= objFee.Obj_Fee.CreditDebit & ","
                        strInsertSQL &= objFee.Obj_Fee.TaxRateType & ","
                        strInsertSQL &= objFee.Obj_Fee.TaxSum & ","
                        strInsertSQL &= objFee.Obj_Fee.FeferRate & ","
                        strInsertSQL &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Fee.OrderFeeNote) & "',"
                        ' The last value, closed without a comma to match AmountMoney. The bracket
                        ' that follows ends the Values list.
                        strInsertSQL &= objFee.Obj_Fee.AmountMoney & ""
                        strInsertSQL &= ")"

                        ' The same positional rule as the fee insert, over 133 columns in four
                        ' groups. The Values list below follows this order exactly, and no column
                        ' may be added to one list without the other.
                        sstrInsertSQLAcc = " Insert Into AWCargoWebZT.dbo.SvcAccount ("
                        ' Receives the partner order ID, the same value as the fee row's
                        ' OrderBillID.
                        sstrInsertSQLAcc &= "OrderBillID"
                        sstrInsertSQLAcc &= ",HBillID"
                        sstrInsertSQLAcc &= ",AccountType"
                        sstrInsertSQLAcc &= ",CurrencyType"
                        sstrInsertSQLAcc &= ",AccountObjectNo"
                        sstrInsertSQLAcc &= ",ObjectName"
                        sstrInsertSQLAcc &= ",TotalFeeAmount"
                        sstrInsertSQLAcc &= ",OverFeeAmount"
                        sstrInsertSQLAcc &= ",CreditDebitType"
                        sstrInsertSQLAcc &= ",AccountCode"
                        sstrInsertSQLAcc &= ",InvoiceCode"
                        sstrInsertSQLAcc &= ",CallCode"
                        sstrInsertSQLAcc &= ",CheckCode"
                        sstrInsertSQLAcc &= ",PayDayCount"
                        sstrInsertSQLAcc &= ",AccBillPayType"
                        sstrInsertSQLAcc &= ",AccountPayType"
                        sstrInsertSQLAcc &= ",StatusAccountType"
                        sstrInsertSQLAcc &= ",AccountNote" 'account主单通开始
                        sstrInsertSQLAcc &= ",MakingDate"
                        sstrInsertSQLAcc &= ",MakingPersonNo"
                        sstrInsertSQLAcc &= ",LatestDate"
                        sstrInsertSQLAcc &= ",LatestPersonNo"
                        sstrInsertSQLAcc &= ",CheckFlag"
                        sstrInsertSQLAcc &= ",CheckDate"
                        sstrInsertSQLAcc &= ",CheckPersonNo"
                        sstrInsertSQLAcc &= ",ReceiveFlag"
                        sstrInsertSQLAcc &= ",ReceiveDate"
                        sstrInsertSQLAcc &= ",ReceivePersonNo"
                        sstrInsertSQLAcc &= ",OverFlag"
                        sstrInsertSQLAcc &= ",OverDate"
                        sstrInsertSQLAcc &= ",OverPersonNo"
                        sstrInsertSQLAcc &= ",PrintFlag"
                        sstrInsertSQLAcc &= ",PrintDate"
                        sstrInsertSQLAcc &= ",PrintPersonNo"
                        sstrInsertSQLAcc &= ",ClassNo"
                        sstrInsertSQLAcc &= ",DepartmentNo"
                        sstrInsertSQLAcc &= ",SubAccountCode"
                        sstrInsertSQLAcc &= ",TitleObjectNo"
                        sstrInsertSQLAcc &= ",CancelNote"
                        sstrInsertSQLAcc &= ",InvoiceType"
                        sstrInsertSQLAcc &= ",TransFlag"
                        sstrInsertSQLAcc &= ",TransDate"
                        sstrInsertSQLAcc &= ",AccExchRate"
                        sstrInsertSQLAcc &= ",EstimatePayDate"
                        sstrInsertSQLAcc &= ",AccOP1Flag"
                        sstrInsertSQLAcc &= ",AccOP1Date"
                        sstrInsertSQLAcc &= ",AccOP1PersonNo"
                        sstrInsertSQLAcc &= ",TotalTaxAmount"
                        sstrInsertSQLAcc &= ",TaxRate"
                        sstrInsertSQLAcc &= ",InitCurrType"
                        sstrInsertSQLAcc &= ",InitTotalAmount"
                        sstrInsertSQLAcc &= ",VATNote"
                        sstrInsertSQLAcc &= ",VATTypeName"
                        sstrInsertSQLAcc &= ",AccInnerType"
                        sstrInsertSQLAcc &= ",FeeDesc"
                        sstrInsertSQLAcc &= ",VoucherCode"
                        sstrInsertSQLAcc &= ",InvoID"
                        sstrInsertSQLAcc &= ",FinCloseFlag"
                        sstrInsertSQLAcc &= ",FinCloseDate"
                        sstrInsertSQLAcc &= ",FinClosePersonNo"
                        sstrInsertSQLAcc &= ",FinOverFlag"
                        sstrInsertSQLAcc &= ",FinOverDate"
                        sstrInsertSQLAcc &= ",FinOverPersonNo"
                        sstrInsertSQLAcc &= ",AccVoucherID"
                        sstrInsertSQLAcc &= ",CheckNoteID"
                        sstrInsertSQLAcc &= ",CheckAmount"
                        sstrInsertSQLAcc &= ",TruckBillID"
                        sstrInsertSQLAcc &= ",CarBillID"

                        ' The second group repeats fee-level fields such as FeeObjectNo, Unit and
                        ' UnitPrice on the account row, all taken from Obj_Acc.
                        sstrInsertSQLAcc &= ",FeeObjectNo"
                        sstrInsertSQLAcc &= ",Unit"
                        sstrInsertSQLAcc &= ",UnitPrice"
                        sstrInsertSQLAcc &= ",ExchangeRate"
                        sstrInsertSQLAcc &= ",CustomTaxRate"
                        sstrInsertSQLAcc &= ",TaxAmount"
                        sstrInsertSQLAcc &= ",PrintFeeName"
                        sstrInsertSQLAcc &= ",UnitType"
                        sstrInsertSQLAcc &= ",InitAmount"
                        sstrInsertSQLAcc &= ",InitExchangeRate"
                        sstrInsertSQLAcc &= ",DistributeType"
                        sstrInsertSQLAcc &= ",OverNote"
                        sstrInsertSQLAcc &= ",PrintAmount"
                        sstrInsertSQLAcc &= ",SectionNo"
                        sstrInsertSQLAcc &= ",CheckNoteID2"
                        sstrInsertSQLAcc &= ",TaxFeeAmount"
                        sstrInsertSQLAcc &= ",UnitCount"
                        sstrInsertSQLAcc &= ",Receivable"
                        sstrInsertSQLAcc &= ",Payable"
                        sstrInsertSQLAcc &= ",NoTaxFeeAmount"
                        sstrInsertSQLAcc &= ",TaxMoney"
                        sstrInsertSQLAcc &= ",FeeChkCode"
                        sstrInsertSQLAcc &= ",OverFee"
                        sstrInsertSQLAcc &= ",TotalProfit"
                        sstrInsertSQLAcc &= ",IncomeRMB"
                        sstrInsertSQLAcc &= ",CostRMB"
                        sstrInsertSQLAcc &= ",ProfitRMB"
                        sstrInsertSQLAcc &= ",USDExchangeRate"
                        sstrInsertSQLAcc &= ",IncomeUSD"
                        sstrInsertSQLAcc &= ",CostUSD"
                        sstrInsertSQLAcc &= ",ProfitUSD"
                        sstrInsertSQLAcc &= ",ProfitID"

                        ' The third group covers confirm and pay state, tax type, cost center and
                        ' the Mgrcost fields. Every one of them is copied from Obj_Acc.
                        sstrInsertSQLAcc &= ",ConfirmFlag"
                        sstrInsertSQLAcc &= ",ConfirmDate"
                        sstrInsertSQLAcc &= ",ConfirmPersonNo"
                        sstrInsertSQLAcc &= ",PayFlag"
                        sstrInsertSQLAcc &= ",InnerFeeType"
                        sstrInsertSQLAcc &= ",PayDate"
                        sstrInsertSQLAcc &= ",PayPersonNo"
                        sstrInsertSQLAcc &= ",PaidAmount"
                        sstrInsertSQLAcc &= ",FeeTypeNo"
                        sstrInsertSQLAcc &= ",TaxRateType"
                        sstrInsertSQLAcc &= ",Zhangqi"
                        sstrInsertSQLAcc &= ",Costcenter"
                        sstrInsertSQLAcc &= ",CostBranchNo"
                        sstrInsertSQLAcc &= ",FeeAPACode"
                        sstrInsertSQLAcc &= ",CHKNumber"
                        sstrInsertSQLAcc &= ",APANumber"
                        sstrInsertSQLAcc &= ",ExternalAuthority"
                        sstrInsertSQLAcc &= ",LockFeeDate"
                        sstrInsertSQLAcc &= ",InnerType"
                        sstrInsertSQLAcc &= ",MgrcostFeeFlag"
                        sstrInsertSQLAcc &= ",MgrcostFeeTypeNo"
                        sstrInsertSQLAcc &= ",MgrcostFeeRemark"
                        sstrInsertSQLAcc &= ",MgrcostFeeDepartmentNo"
                        sstrInsertSQLAcc &= ",MgrcostFeeSessionNo"
                        sstrInsertSQLAcc &= ",MgrcostFeeUserNo"

                        ' The fourth group ends with YSFeeChkFlag, the only column without a comma
                        ' after it.
                        sstrInsertSQLAcc &= ",MgrcostFeeCostCenterNo"
                        sstrInsertSQLAcc &= ",MgrcostFeeObjectNo"
                        sstrInsertSQLAcc &= ",FinItemProjectType"
                        sstrInsertSQLAcc &= ",AccFeeCategoryType"
                        sstrInsertSQLAcc &= ",OldInvoID"
                        sstrInsertSQLAcc &= ",TranseferType"
                        sstrInsertSQLAcc &= ",SXFeeFlag"
                        sstrInsertSQLAcc &= ",YSFeeChkFlag"

                        ' Values start here. The first value pairs with OrderBillID, the second
                        ' with HBillID, and so on down the column list.
                        sstrInsertSQLAcc &= ") Values("
                        ' The partner order ID, as in the fee row. HBillID then gets -1, unlike
                        ' the fee row, which copies the local HBillID.
                        sstrInsertSQLAcc &= l中泰订单ID & ","
                        sstrInsertSQLAcc &= -1 & ","
                        ' The leading empty string only makes the concatenation textual. The value
                        ' is written without quotes as a number.
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccountType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CurrencyType & ","
                        ' AccountObjectNo is forced to "0388", the same code written to both
                        ' FeeObjectNo columns.
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString("0388") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.ObjectName) & "',"
                        ' Totals are taken from Obj_Acc as loaded. They are not recalculated from
                        ' the single fee being copied.
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TotalFeeAmount & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.OverFeeAmount & ","
                        ' CreditDebitType is 0 here as well, matching the fee row.
                        sstrInsertSQLAcc &= 0 & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.AccountCode) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.InvoiceCode) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.CallCode) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.CheckCode) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.PayDayCount & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccBillPayType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccountPayType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.StatusAccountType & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.AccountNote) & "',"  ' account主单通
                        ' Every date on the account row uses the same quoted yyyy-MM-dd HH:mm:ss
                        ' text as the fee row.
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.MakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MakingPersonNo) & "',"
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.LatestDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.LatestPersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CheckFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.CheckDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.CheckPersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.ReceiveFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.ReceiveDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.ReceivePersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.OverFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.OverDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.OverPersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.PrintFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.PrintDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.PrintPersonNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.ClassNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.DepartmentNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.SubAccountCode) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.TitleObjectNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.CancelNote) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InvoiceType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TransFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.TransDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccExchRate & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.EstimatePayDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccOP1Flag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.AccOP1Date, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.AccOP1PersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TotalTaxAmount & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TaxRate & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InitCurrType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InitTotalAmount & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.VATNote) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.VATTypeName) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccInnerType & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.FeeDesc) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.VoucherCode & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InvoID & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.FinCloseFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.FinCloseDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.FinClosePersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.FinOverFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.FinOverDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.FinOverPersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccVoucherID & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CheckNoteID & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CheckAmount & ","
                        ' TruckBillID and CarBillID get -1, in line with the -1 vehicle and
                        ' process links in the fee row.
                        sstrInsertSQLAcc &= -1 & ","
                        sstrInsertSQLAcc &= -1 & ","
                        ' FeeObjectNo on the account row is "0388" as well, so all three
                        ' object-number columns agree.
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString("0388") & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.Unit & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.UnitPrice & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.ExchangeRate & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CustomTaxRate & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TaxAmount & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.PrintFeeName) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.UnitType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InitAmount & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InitExchangeRate & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.DistributeType & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.OverNote) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.PrintAmount & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.SectionNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CheckNoteID2 & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TaxFeeAmount & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.UnitCount & ","
                        ' Receivable and Payable are copied unchanged, like the rest of the amount
                        ' fields.
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.Receivable & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.Payable & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.NoTaxFeeAmount & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TaxMoney & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.FeeChkCode) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.OverFee & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TotalProfit & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.IncomeRMB & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CostRMB & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.ProfitRMB & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.USDExchangeRate & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.IncomeUSD & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.CostUSD & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.ProfitUSD & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.ProfitID & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.ConfirmFlag & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.ConfirmDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.ConfirmPersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.PayFlag & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InnerFeeType & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.PayDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.PayPersonNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.PaidAmount & ","
                        ' FeeTypeNo is quoted text here, matching the fee row, where it is also
                        ' quoted.
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.FeeTypeNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TaxRateType & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.Zhangqi) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.Costcenter) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.CostBranchNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.FeeAPACode) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.CHKNumber) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.APANumber) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.ExternalAuthority & ","
                        sstrInsertSQLAcc &= "'" & Format(objFee.Obj_Acc.LockFeeDate, "yyyy-MM-dd HH:mm:ss") & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.InnerType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.MgrcostFeeFlag & ","
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MgrcostFeeTypeNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MgrcostFeeRemark) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MgrcostFeeDepartmentNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MgrcostFeeSessionNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MgrcostFeeUserNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MgrcostFeeCostCenterNo) & "',"
                        sstrInsertSQLAcc &= "'" & G_objService.SB_FormatSQLString(objFee.Obj_Acc.MgrcostFeeObjectNo) & "',"
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.FinItemProjectType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.AccFeeCategoryType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.OldInvoID & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.TranseferType & ","
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.SXFeeFlag & ","
                        ' The last value has no trailing comma, so the count stays at 133,
                        ' matching the column list.
                        sstrInsertSQLAcc &= "" & objFee.Obj_Acc.YSFeeChkFlag & ""

                        ' Closes the Values list. Neither insert has run yet.
                        sstrInsertSQLAcc &= ")"

                        ' Both IDs start at 0, so the deletes at the end only touch a row whose
                        ' insert actually returned an ID.
                        Dim lInsertOrderFeeID As Integer = 0
                        Dim lInsertAccountID As Integer = 0
                        ' The fee row is inserted first. Its ID is needed as OrderFeeID in the
                        ' link update and in the delete of a push that did not complete.
                        lInsertOrderFeeID = G_objService.DB_GetInsertID(strInsertSQL, False)
                        ' Its ID becomes the fee row's AccountID. For example, if the fee insert
                        ' returns 500 and this returns 77, the update sets AccountID=77 where
                        ' OrderFeeID=500.
                        lInsertAccountID = G_objService.DB_GetInsertID(sstrInsertSQLAcc, False)

                        ' Both inserts have already run by the time this is checked, and an ID of
                        ' zero or less counts as failure. If only one insert returned an ID, the
                        ' row it created is removed again below and the function returns False.
                        If lInsertOrderFeeID > 0 And lInsertAccountID > 0 Then
                            '再更新AccountID
                            strSQL = "Update AWCargoWebZT.dbo.SvcOrderFee Set AccountID=" & lInsertAccountID & " Where OrderFeeID=" & lInsertOrderFeeID
                            ' The log entry is written only after the link succeeds. If the update
                            ' fails, both rows are removed again below and the function returns False.
                            If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                                ' 新增操作日志
                                Dim objAccLog As New Fennoza.AWSysPrevlige.SysAccLog
                                ' The log object uses the same service as every other statement in
                                ' this function.
                                objAccLog.SetService(G_objService)
                                ' ClearData runs before the fields are set, so only the values
                                ' assigned below are meant to differ from a cleared entry.
                                objAccLog.ClearData(False)
                                objAccLog.OperateDate = Now()
                                ' The operator is whatever LG_GetParaStr(101) returns on this
                                ' service.
                                objAccLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
                                ' The note carries the local SubOrderBillCode, so the entry names
                                ' the order whose fee was pushed.
                                objAccLog.OperateNote = "订单" & strOrderCode & " 费用，数据已推送至中泰"
                                ' The local OrderBillID, not the partner one, so the entry is
                                ' filed under the order the fee came from.
                                objAccLog.OrderBillID = objFee.Obj_Acc.OrderBillID
                                ' Marks the entry with the SendOA log type.
                                objAccLog.AccLogType = Fennoza.AWSysPrevlige.SysAccLogType.SendOA
                                ' The only place isSuccess can become True. If this save fails,
                                ' both partner rows are deleted below even though they were
                                ' already linked.
                                isSuccess = objAccLog.SaveToDB()
                            Else
                            End If
                        Else

                        End If
                        ' A copy that did not complete is removed again, so a retry does not
                        ' leave a second, unlinked fee or account in the partner database.
                        If Not isSuccess And lInsertOrderFeeID > 0 Then G_objService.DB_ExecSelectSQLTable("Delete AWCargoWebZT.dbo.SvcOrderFee Where OrderFeeID=@p0", False, lInsertOrderFeeID)
                        ' The same rule for the account row. This runs independently of the
                        ' fee-row delete, so a lone account row is removed too. Both deletes pass
                        ' the ID as parameter @p0 instead of building it into the text.
                        If Not isSuccess And lInsertAccountID > 0 Then G_objService.DB_ExecSelectSQLTable("Delete AWCargoWebZT.dbo.SvcAccount Where AccountID=@p0", False, lInsertAccountID)
                    Else

                    End If
                Else

                End If
            Else
                ' A fee whose account object number is not "0791" leaves here with True. Nothing
                ' is written to AWCargoWebZT and no log entry is made.
                Return True
            End If

        Else
        End If
        ' Every path except the early True above ends here. The value is True only when the link
        ' update and the log save both succeeded.
        Return isSuccess
    End Function

End Module
