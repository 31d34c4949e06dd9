' Builds an invoice push for one invoice id and posts it. The invoice header comes from
' SvcInvoice, its amounts from sums over SvcAccount rows with that InvoID, and one item from each
' of those rows. The serialized body is kept in oResult.DataContent and sent through
' SubHTTPPostData. Every attempt that reaches the post is recorded with
' SysEDIOpMain.MakeEDIResult, whether it succeeded or failed.
Imports Newtonsoft.Json
Imports Fennoza.AWFinMain
Imports AWSysBase
Imports Fennoza.AWSysPrevlige

Module EDI_ZT_Finance

    ''推送发票信息
    Public Function PushInvoice(ByVal strMethod As String, ByVal G_objService As SysServer, ByVal strCustomerNo As String,
                        ByVal lInvoiceId As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        Dim objMainData As New AWFinMain.SvcInvoice
        objMainData.SetService(G_objService)
        ' Exit Function without a value returns False, and nothing is logged or posted when the
        ' invoice cannot be loaded.
        If objMainData.LoadFromDB(lInvoiceId) = False Then
            Exit Function
        End If

        Dim strSQL As String = ""
        strSQL = "SELECT"
        strSQL += vbCrLf + "SUM(SvcAccount.TotalFeeAmount) as 'TotalFeeAmount',SUM(SvcAccount.TotalTaxAmount) as 'TotalTaxAmount',SUM(SvcAccount.TaxAmount) as 'TaxAmount'"
        strSQL += vbCrLf + "FROM"
        strSQL += vbCrLf + "SvcAccount"
        strSQL += vbCrLf + "WHERE InvoID=" & lInvoiceId

        Dim dt_Summary As DataTable
        dt_Summary = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If dt_Summary.Rows.Count <= 0 Then
            Exit Function
        End If
        ' SB_MyVal turns each summed column into a number, so an empty sum is converted through it
        ' rather than read directly.
        Dim LDoubleFee As Double = G_objService.SB_MyVal(dt_Summary.Rows(0).Item("TotalFeeAmount")) '不含税金额
        Dim LDoubleTax As Double = G_objService.SB_MyVal(dt_Summary.Rows(0).Item("TotalTaxAmount")) '税金
        Dim LDoubleFeeTax As Double = G_objService.SB_MyVal(dt_Summary.Rows(0).Item("TaxAmount")) '价税
        Dim Invoice_Summary = New With {.gxCode = "01", .businessRangeCode = "", .caption = "", .remark = objMainData.InvoiceNote,
                                        .amount = LDoubleFee, .tax = LDoubleTax, .taxAmount = LDoubleFeeTax, .corporationCode = "",
                                        .corporationName = "", .buyerCode = "", .buyerName = "", .invoiceType = 0}

        strSQL = "SELECT"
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

        ' The items list has one entry for each account row, so three rows give three
        ' invoiceItems.
        For Each dtfr As DataRow In dt_FeeDetail.Rows
            Invoice_FeeDetail.Add(New With {.projectNumber = "", .taxFlag = "", .projectPrice = "", .projectMoney = "", .taxRate = "",
                                            .taxMoney = "", .qyspbm = "", .taxPrice = "", .documentNumber = "", .documentLineNo = "",
                                            .orderCreateTime = "", .taxCode = "", .taxName = "", .productName = "", .specification = "",
                                            .unit = "", .remark = ""})
        Next

        Dim Invoice_Tuple = New With {.sourceOrder = objMainData.InvoiceCode, .userAccount = "待定",
                                      .invoiceHeader = Invoice_Summary, .invoiceItems = Invoice_FeeDetail}

        ' The body goes to the type's MTSendURL as the other pushes send theirs; True means it was posted.
        oResult.DataContent = JsonConvert.SerializeObject(Invoice_Tuple)
        ' A separate result object receives the HTTP reply, so its message and body do not
        ' overwrite oResult.
        Dim oResultHTTP As New EDIResult
        oResult.OK = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, oResult.DataContent, oResultHTTP)
        Dim objEDI As New SysEDIOpMain
        objEDI.SetService(G_objService)
        ' The log gets status 1 or 0, a success or failure text with the HTTP error appended, the
        ' invoice id, the invoice code, the sent body, the reply body and the target URL.
        objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, IIf(oResult.OK, 1, 0), IIf(oResult.OK, "生成数据成功!", "上传数据失败!" & oResultHTTP.ErrorMessage), lInvoiceId, -1, objMainData.InvoiceCode, oResult.DataContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL, IIf(oResult.OK, 1, 0))
        Return oResult.OK


    End Function

End Module
