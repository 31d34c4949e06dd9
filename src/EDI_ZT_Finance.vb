Imports Newtonsoft.Json
Imports Fennoza.AWFinMain
Imports AWSysBase
Imports Fennoza.AWSysPrevlige

Module EDI_ZT_Finance

    ''推送发票信息
    Public Function PushInvoice(ByVal strMethod As String, ByVal G_objService As SysServer, ByVal strCustomerNo As String,
                        ByVal lInvoiceId As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        Dim CompanyNameNsrsbhZczqdz = New With {.token = "", .interfaceCode = "", .corporationCode = ""}
        Dim objMainData As New AWFinMain.SvcInvoice
        objMainData.SetService(G_objService)
        If objMainData.LoadFromDB(lInvoiceId) = False Then
            Exit Function
        End If

        Dim strSQL As String = ""
        strSQL = "SELECT"
        ' Totals over all SvcAccount rows linked to this invoice. SUM returns one row even
        ' when nothing matches, with NULL values.
        strSQL += vbCrLf + "SUM(SvcAccount.TotalFeeAmount) as 'TotalFeeAmount',SUM(SvcAccount.TotalTaxAmount) as 'TotalTaxAmount',SUM(SvcAccount.TaxAmount) as 'TaxAmount'"
        strSQL += vbCrLf + "FROM"
        strSQL += vbCrLf + "SvcAccount"
        strSQL += vbCrLf + "WHERE InvoID=" & lInvoiceId

        Dim dt_Summary As DataTable
        dt_Summary = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If dt_Summary.Rows.Count <= 0 Then
            Exit Function
        End If
        ' SB_MyVal turns each sum into a Double, so the three totals hold numbers even when
        ' the sums are NULL.
        Dim LDoubleFee As Double = G_objService.SB_MyVal(dt_Summary.Rows(0).Item("TotalFeeAmount")) '不含税金额
        Dim LDoubleTax As Double = G_objService.SB_MyVal(dt_Summary.Rows(0).Item("TotalTaxAmount")) '税金
        Dim LDoubleFeeTax As Double = G_objService.SB_MyVal(dt_Summary.Rows(0).Item("TaxAmount")) '价税
        Dim Invoice_Summary = New With {.gxCode = "01", .businessRangeCode = "", .caption = "", .remark = objMainData.InvoiceNote,
                                        .amount = LDoubleTax, .tax = LDoubleFeeTax, .taxAmount = LDoubleFee, .corporationCode = "",
                                        .corporationName = "", .buyerCode = "", .buyerName = "", .invoiceType = 0}

        strSQL = "SELECT"
        ' Same rows as the totals above, one per account, so the item list lines up with what
        ' was summed.
        strSQL += vbCrLf + "SvcAccount.TotalFeeAmount,SvcAccount.TotalTaxAmount,SvcAccount.TaxAmount"
        strSQL += vbCrLf + "FROM"
        strSQL += vbCrLf + "SvcAccount"
        strSQL += vbCrLf + "WHERE InvoID=" & lInvoiceId

        Dim dt_FeeDetail As DataTable
        dt_FeeDetail = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If dt_FeeDetail.Rows.Count <= 0 Then
            Exit Function
        End If

        Dim Invoice_FeeDetail As List(Of Object) = New List(Of Object)

        ' One entry per account row, in the order the query returns them.
        For Each dtfr As DataRow In dt_FeeDetail.Rows
            Invoice_FeeDetail.Add(New With {.projectNumber = "", .taxFlag = "", .projectPrice = "", .projectMoney = "", .taxRate = "",
                                            .taxMoney = "", .qyspbm = "", .taxPrice = "", .documentNumber = "", .documentLineNo = "",
                                            .orderCreateTime = "", .taxCode = "", .taxName = "", .productName = "", .specification = "",
                                            .unit = "", .remark = ""})
        Next

        Dim Invoice_Tuple = New With {.sourceOrder = objMainData.InvoiceCode, .userAccount = "待定",
                                      .invoiceHeader = Invoice_Summary, .invoiceItems = Invoice_FeeDetail}

        ' True means the invoice and its account rows were found and the body was assembled.
        Return True


    End Function

End Module
