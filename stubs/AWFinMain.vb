' Stand-in for the maker's AWFinMain library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWFinMain

    Public Class SvcInvoice
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "InvoiceID"
        Public Property InvoiceNote As String
        Public Property InvoiceCode As String
    End Class

    Public Class SvcInvoiceSupplierTB
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "SupInvoiceID"
        Public Property SupInvoiceCode As String
        Public Property AccountCode As String
        Public Property CheckCode As String
        Public Property InvoiceType As String
        Public Property InvoiceDate As Date
        Public Property SalesTaxNo As String
        Public Property SalesName As String
        Public Property SalesAddress As String
        Public Property AmountTax As Double
        Public Property TotalTax As Double
        Public Property TotalAmount As Double
        Public Property SigninStatus As Integer
        Public Property TaxRate As String
        Public Property InvoiceDeduResult As Integer
        Public Property SalesBank As String
        Public Property Remarks As String
        Public Property State As Integer
    End Class

    Public Class FinFee
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property Obj_Acc As New SvcAccount
        Public Property Obj_Fee As New SvcOrderFee

        ''' <summary>Loads the fee (SvcOrderFee) lID and its account (the SvcAccount of the fee's AccountID), which stays empty when missing.</summary>
        Public Overrides Function LoadFromDB(lID As Integer) As Boolean
            Obj_Fee.SetService(G_objService)
            Obj_Acc.SetService(G_objService)
            If Not Obj_Fee.LoadFromDB(lID) Then
                ErrorMessage = Obj_Fee.ErrorMessage
                Return False
            End If
            If Not Obj_Acc.LoadFromDB(Obj_Fee.AccountID) Then Obj_Acc.ClearData()
            lMyID = lID
            Return True
        End Function
    End Class

    Public Class SvcAccount
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "AccountID"
        Public Property FeeObjectNo As String
        Public Property OrderBillID As Integer
        Public Property AccountType As Integer
        Public Property CurrencyType As Integer
        Public Property ObjectName As String
        Public Property TotalFeeAmount As Double
        Public Property OverFeeAmount As Double
        Public Property AccountCode As String
        Public Property InvoiceCode As String
        Public Property CallCode As String
        Public Property CheckCode As String
        Public Property PayDayCount As Integer
        Public Property AccBillPayType As Integer
        Public Property AccountPayType As Integer
        Public Property StatusAccountType As Integer
        Public Property AccountNote As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String
        Public Property CheckFlag As Integer
        Public Property CheckDate As Date
        Public Property CheckPersonNo As String
        Public Property ReceiveFlag As Integer
        Public Property ReceiveDate As Date
        Public Property ReceivePersonNo As String
        Public Property OverFlag As Integer
        Public Property OverDate As Date
        Public Property OverPersonNo As String
        Public Property PrintFlag As Integer
        Public Property PrintDate As Date
        Public Property PrintPersonNo As String
        Public Property ClassNo As String
        Public Property DepartmentNo As String
        Public Property SubAccountCode As String
        Public Property TitleObjectNo As String
        Public Property CancelNote As String
        Public Property InvoiceType As Integer
        Public Property TransFlag As Integer
        Public Property TransDate As Date
        Public Property AccExchRate As Double
        Public Property EstimatePayDate As Date
        Public Property AccOP1Flag As Integer
        Public Property AccOP1Date As Date
        Public Property AccOP1PersonNo As String
        Public Property TotalTaxAmount As Double
        Public Property TaxRate As Double
        Public Property InitCurrType As Integer
        Public Property InitTotalAmount As Double
        Public Property VATNote As String
        Public Property VATTypeName As String
        Public Property AccInnerType As Integer
        Public Property FeeDesc As String
        Public Property VoucherCode As Integer
        Public Property InvoID As Integer
        Public Property FinCloseFlag As Integer
        Public Property FinCloseDate As Date
        Public Property FinClosePersonNo As String
        Public Property FinOverFlag As Integer
        Public Property FinOverDate As Date
        Public Property FinOverPersonNo As String
        Public Property AccVoucherID As Integer
        Public Property CheckNoteID As Integer
        Public Property CheckAmount As Double
        Public Property Unit As Integer
        Public Property UnitPrice As Double
        Public Property ExchangeRate As Double
        Public Property CustomTaxRate As Double
        Public Property TaxAmount As Double
        Public Property PrintFeeName As String
        Public Property UnitType As Integer
        Public Property InitAmount As Double
        Public Property InitExchangeRate As Double
        Public Property DistributeType As Integer
        Public Property OverNote As String
        Public Property PrintAmount As Double
        Public Property SectionNo As String
        Public Property TaxFeeAmount As Double
        Public Property UnitCount As Integer
        Public Property NoTaxFeeAmount As Double
        Public Property TaxMoney As Double
        Public Property FeeChkCode As String
        Public Property OverFee As Double
        Public Property USDExchangeRate As Double
        Public Property ProfitID As Integer
        Public Property ConfirmFlag As Integer
        Public Property ConfirmDate As Date
        Public Property ConfirmPersonNo As String
        Public Property PayFlag As Integer
        Public Property InnerFeeType As Integer
        Public Property PayDate As Date
        Public Property PayPersonNo As String
        Public Property PaidAmount As Double
        Public Property FeeTypeNo As String
        Public Property TaxRateType As Integer
        Public Property Zhangqi As String
        Public Property Costcenter As String
        Public Property CostBranchNo As String
        Public Property FeeAPACode As String
        Public Property CHKNumber As String
        Public Property APANumber As String
        Public Property LockFeeDate As Date
        Public Property InnerType As Integer
        Public Property MgrcostFeeFlag As Integer
        Public Property MgrcostFeeTypeNo As String
        Public Property MgrcostFeeRemark As String
        Public Property MgrcostFeeDepartmentNo As String
        Public Property MgrcostFeeSessionNo As String
        Public Property MgrcostFeeUserNo As String
        Public Property MgrcostFeeCostCenterNo As String
        Public Property MgrcostFeeObjectNo As String
        Public Property FinItemProjectType As Integer
        Public Property AccFeeCategoryType As Integer
        Public Property OldInvoID As Integer
        Public Property TranseferType As Integer
        Public Property SXFeeFlag As Integer
        Public Property YSFeeChkFlag As Integer
        Public Property CheckNoteID2 As Integer
        Public Property Receivable As Double
        Public Property Payable As Double
        Public Property TotalProfit As Double
        Public Property IncomeRMB As Double
        Public Property CostRMB As Double
        Public Property ProfitRMB As Double
        Public Property IncomeUSD As Double
        Public Property CostUSD As Double
        Public Property ProfitUSD As Double
        Public Property ExternalAuthority As Integer
    End Class

    Public Class SvcOrderFee
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "OrderFeeID"
        Public Property AccountID As Integer
        Public Property HBillID As Integer
        Public Property FeeTypeNo As String
        Public Property Unit As Integer
        Public Property UnitPrice As Double
        Public Property FeeAmount As Double
        Public Property NoTaxFeeAmount As Double
        Public Property CurrencyType As Integer
        Public Property AccountType As Integer
        Public Property FeeNote As String
        Public Property FeePayType As Integer
        Public Property PrintAmount As Double
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String
        Public Property ExchangeRate As Double
        Public Property ClassNo As String
        Public Property DepartmentNo As String
        Public Property VoucherID As Integer
        Public Property DistributeType As Integer
        Public Property InvoiceID As Integer
        Public Property Out1ID As Integer
        Public Property Out2ID As Integer
        Public Property Out3ID As Integer
        Public Property Out4ID As Integer
        Public Property Out5ID As Integer
        Public Property FinInterfaceID As Integer
        Public Property TaxAmount As Double
        Public Property PrintFeeName As String
        Public Property FeeOverAmount As Double
        Public Property FeeOverFlag As Integer
        Public Property FeeOverDate As Date
        Public Property FeeOverPsnNo As String
        Public Property FeeRcvFlag As Integer
        Public Property FeeRcvDate As Date
        Public Property FeeRcvPsnNo As String
        Public Property FeeChkFlag As Integer
        Public Property FeeChkDate As Date
        Public Property FeeChkPsnNo As String
        Public Property FeeOverCode As String
        Public Property FeeInvoCode As String
        Public Property UnitType As Integer
        Public Property InitCurrType As Integer
        Public Property InitAmount As Double
        Public Property OilCardNo As String
        Public Property CarCode As String
        Public Property PrintFlag As Integer
        Public Property InvoiceFlag As Integer
        Public Property OverMoneyFlag As Integer
        Public Property FeeObject As String
        Public Property FeeMakingDate As Date
        Public Property FeeMakingPersonNo As String
        Public Property TaxRateType As Integer
        Public Property TaxSum As Double
        Public Property FeferRate As Double
        Public Property OrderFeeNote As String
        Public Property AmountMoney As Double
        Public Property FeePayWay As Integer
        Public Property CreditDebit As Integer
    End Class

End Namespace
