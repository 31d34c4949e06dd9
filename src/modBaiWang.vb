Imports System.IO
Imports Newtonsoft.Json

Imports ADODB
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each public function builds a JSON request from SvcInvoice data, posts it to the configured URL,
''' writes the returned values back to the database, and logs the exchange through MakeEDIResult.
''' </summary>
Module modBaiWang

    ''' <summary>
    ''' Issues a normal e-invoice for lInvoiceID. When the service returns invoice numbers, it
    ''' stores the number and issue date on SvcInvoice and then requests the file links through
    ''' format_create. Exceptions from SQL, JSON parsing or HTTP propagate to the caller.
    ''' </summary>
    Public Function SubEDI_baiwang_output_invoice_issue(ByVal G_objService As AWSysBase.SysServer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType, ByVal lInvoiceID As Integer) As Boolean

        ' Every exit that returns before the request body is finished leaves these two values in
        ' place. An exception leaves them too, since it propagates. A caller that finds OK False
        ' with this text can tell that nothing was posted.
        oResult.OK = False
        oResult.ErrorMessage = "推送数据失败"
        Try
            ' objEDI serves only the MakeEDIResult log calls after the HTTP post. Like every
            ' service-bound object in this module, it needs SetService before use.
            Dim objEDI As New AWSysPrevlige.SysEDIOpMain
            objEDI.SetService(G_objService)

            ' The request JSON builds up in writer through jWriter. Nothing is read from writer
            ' until the outer object is closed and the writer flushed.
            Dim writer As New StringWriter
            Dim jWriter = New JsonTextWriter(writer)

            ' strTaxNO is sent as the top-level tax_no. It stays an empty string when the MTObject
            ' lookup finds no row.
            Dim strTaxNO = ""
            Dim rsTemp As ADODB.Recordset
            ' The seller tax number comes from this MTObject row. If that row is missing, tax_no
            ' is sent empty.
            rsTemp = G_objService.DB_ExecSelectSQL("select TaxCode from MTObject where ObjectNo=0791", False)
            If Not rsTemp.EOF Then
                strTaxNO = G_objService.SB_MyTrim(rsTemp.Fields("TaxCode").Value)
            End If
            Dim rsMain As ADODB.Recordset
            ' lInvoiceID is an Integer, so the query matches the numeric ID. SELECT * supplies
            ' every header column read below, from InvoiceType and InvoiceServiceType to TaxCode,
            ' the person names, TotalFeeAmount and InvoiceNote.
            rsMain = G_objService.DB_ExecSelectSQL("select * from SvcInvoice where InvoiceID=" & lInvoiceID & "", False)
            ' Not BOF means the invoice row exists. Without it the request is never sent, and
            ' oResult keeps OK False and the default message.
            If Not rsMain.BOF Then
                ' discountid stays 0 when the invoice has no negative fee line. Both pairing tests
                ' in the detail loop require discountid > 0, so every line then goes out with
                ' nature 0.
                Dim discountid As Integer = 0
                Dim rsdisc As ADODB.Recordset
                ' Only the first fee line with a negative FeeAmount in the returned rows becomes
                ' discountid. Any further negative lines are sent as normal lines with nature 0.
                rsdisc = G_objService.DB_ExecSelectSQL("Select InvoiceFeeID from SvcInvoiceFee where FeeAmount<0 and InvoiceID=" & lInvoiceID & "", False)
                If Not rsdisc.EOF Then
                    If G_objService.SB_MyTrim(rsdisc.Fields("InvoiceFeeID").Value) Is Nothing = False Then
                        ' Only the first row of the negative-amount query is read. SB_MyVal turns
                        ' its InvoiceFeeID into the number that the detail loop compares against
                        ' each line's own InvoiceFeeID.
                        discountid = G_objService.SB_MyVal(rsdisc.Fields("InvoiceFeeID").Value)
                    End If
                End If

                ' This is the outer request object. The fixed top-level settings come first. The
                ' invoice itself is nested under "data", which stays open until the details array
                ' has been closed.
                jWriter.WriteStartObject()

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("tax_no"))
                jWriter.WriteValue(strTaxNO)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("org_code"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("format_generate"))
                ' format_generate, format_push_type, completion_custom and tax_user_name are fixed
                ' for every invoice. The flags are written as the JSON strings "true" and "0", not
                ' as JSON booleans or numbers.
                jWriter.WriteValue("true")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("format_push_type"))
                jWriter.WriteValue("true")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("completion_custom"))
                jWriter.WriteValue("0")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("tax_user_name"))
                jWriter.WriteValue("")

                ' Every property from here to the matching WriteEndObject after the details array
                ' belongs to "data". Only after that is the outer object closed.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("data"))
                jWriter.WriteStartObject()
                Dim InvoiceTypeName As String = ""
                ' InvoiceType 1 is sent as "01"; any other value is sent as "02".
                If G_objService.SB_MyVal(rsMain.Fields("InvoiceType").Value) = 1 Then
                    InvoiceTypeName = "01"
                Else
                    InvoiceTypeName = "02"
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_type_code"))
                jWriter.WriteValue(InvoiceTypeName)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_type"))
                jWriter.WriteValue("0") '纸票标记
                Dim strSpecialMark As String = "00" '1代表正常、2代表差额征收、3代表全差额征收
                ' ServiceType decides two things: the special mark value, and whether
                ' invoice_special_info_list is written at all. When it is written, the list comes
                ' before invoice_special_mark in the JSON text.
                Dim ServiceType As Integer = G_objService.SB_MyVal(rsMain.Fields("InvoiceServiceType").Value)
                ' Only service type 4 sends special mark "04" and the transport list. Every other
                ' type sends "00" with no list.
                If ServiceType = 4 Then
                    strSpecialMark = "04"
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_special_info_list"))
                    ' The array is written even when SvcInvoiceServiceDetail has no rows for the
                    ' invoice. In that case the request carries an empty list under the key.
                    jWriter.WriteStartArray()
                    ' The left join leaves Language0 empty when the transport type has no SysConst
                    ' entry, so the row is still sent.
                    Dim strsql As String = "Select SvcInvoiceServiceDetail.TransportType,SysConst.Language0,SvcInvoiceServiceDetail.TransportNumberPlate,SvcInvoiceServiceDetail.DeparturePlace," _
                                      & "SvcInvoiceServiceDetail.ArrivePlace,SvcInvoiceServiceDetail.FreightTransName From SvcInvoiceServiceDetail left join SysConst on ConvertIdx = 7000302 and ConstValue= SvcInvoiceServiceDetail.TransportType" _
                                      & " Where InvoiceID=" & lInvoiceID & ""
                    Dim rs As ADODB.Recordset
                    rs = G_objService.DB_ExecSelectSQL(strsql, False)
                    ' Each transport detail row becomes one object, in the order the rows come
                    ' back. All five values are trimmed text taken straight from the row or from
                    ' the joined SysConst entry.
                    While Not rs.EOF
                        jWriter.WriteStartObject()
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_departure"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("DeparturePlace").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_arrive"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("ArrivePlace").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_tool_type"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("Language0").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_tool_num"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("TransportNumberPlate").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_goods_name"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("FreightTransName").Value))
                        jWriter.WriteEndObject()
                        ' MoveNext must run before the loop test; without it the same row would be
                        ' written forever.
                        rs.MoveNext()
                    End While
                    jWriter.WriteEndArray()
                End If
                ' strSpecialMark still holds "00" here unless the service type 4 branch above
                ' replaced it.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_special_mark"))
                jWriter.WriteValue(strSpecialMark)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("taxation_method"))
                jWriter.WriteValue("0")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("price_tax_mark"))
                jWriter.WriteValue("1")
                ' The buyer fields are declared here and filled below. The tax number is written
                ' right after they are filled. The bank name, bank number and address come later,
                ' after remarks and the system identifiers.
                Dim strBuyer_tax_number As String = ""
                Dim strBuyerBankName As String = ""
                Dim strBuyerBankNumber As String = ""
                Dim strBuyerAddress As String = ""
                ' serial_no is the invoice's own InvoiceCode. The same trimmed value becomes
                ' oResult.MainKey and goes into the log entry, which ties the request, the result
                ' and the log together.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("serial_no"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value))
                ' The four buyer fields come as a set: either all from the invoice, when it
                ' carries its own TaxCode, or all from the account object. If neither source is
                ' available, all four are empty. On the account object the address is taken from
                ' EMail3.
                If G_objService.SB_MyTrim(rsMain.Fields("TaxCode").Value) <> "" Then
                    strBuyer_tax_number = G_objService.SB_MyTrim(rsMain.Fields("TaxCode").Value)
                    strBuyerBankName = G_objService.SB_MyTrim(rsMain.Fields("RMBBankName").Value)
                    strBuyerBankNumber = G_objService.SB_MyTrim(rsMain.Fields("RMBBankCode").Value)
                    strBuyerAddress = G_objService.SB_MyTrim(rsMain.Fields("TaxAddress").Value)
                Else
                    If G_objService.SB_MyTrim(rsMain.Fields("AccountObjectNo").Value) <> "" Then
                        Dim strsql As String
                        ' Single quotes are doubled so the value stays inside the SQL string
                        ' literal.
                        strsql = " select * from MTObject where ObjectNo ='" & Replace(G_objService.SB_MyTrim(rsMain.Fields("AccountObjectNo").Value), "'", "''") & "' "
                        Dim rs_temp As ADODB.Recordset
                        rs_temp = G_objService.DB_ExecSelectSQL(strsql, False)
                        ' When the account object has no MTObject row, all four buyer fields stay
                        ' empty, as when AccountObjectNo itself is blank.
                        If Not rs_temp.EOF Then
                            strBuyer_tax_number = G_objService.SB_MyTrim(rs_temp.Fields("TaxCode").Value)
                            strBuyerBankName = G_objService.SB_MyTrim(rs_temp.Fields("RMBBankName").Value)
                            strBuyerBankNumber = G_objService.SB_MyTrim(rs_temp.Fields("RMBBankCode").Value)
                            strBuyerAddress = G_objService.SB_MyTrim(rs_temp.Fields("EMail3").Value)
                        End If
                    End If
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_tax_no"))
                jWriter.WriteValue(strBuyer_tax_number)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_name"))
                ' buyer_name always comes from the invoice's ObjectName, even when the tax and
                ' bank details are taken from the account object.
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("ObjectName").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_natural_person"))
                jWriter.WriteValue("N")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("drawer"))
                ' The drawer, checker and payee are trimmed person names stored on the invoice
                ' header. They are sent as text with no lookup.
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceIssuedPsnName").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("checker"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCheckedPsnName").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("payee"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCashPsnName").Value))
                '发票明细
                Dim rsmain1 As ADODB.Recordset
                ' This returns one row per invoice: DISTINCT collapses the windowed sums. Each fee
                ' line's net and tax are rounded to 2 decimals before summing, so the totals equal
                ' the sum of the rounded lines. Lines with TaxAmount of 1000 or less count their
                ' whole FeeAmount as net and add no tax.
                rsmain1 = G_objService.DB_ExecSelectSQL("select distinct invoiceid,sum(FeeAmountTotal) over(partition by invoiceid) FeeAmountTotal,SUM(FeeTotal) over(partition by invoiceid) FeeTotal from (select invoiceid,round(case when TaxAmount>1000 then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT) else SvcInvoiceFee.FeeAmount end,2) FeeAmountTotal,round(case when SvcInvoiceFee.TaxAmount>1000 then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT)) else 0 end,2) FeeTotal from SvcInvoiceFee where INVOICEID=" & lInvoiceID & ") tab", False)
                ' When the invoice has no fee rows, the query returns no row. invoice_total_price
                ' and invoice_total_tax are then left out of the request, while
                ' invoice_total_price_tax below is still written.
                If Not rsmain1.EOF Then
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_price"))
                    ' Both totals go out as trimmed text, while the detail amounts go out as
                    ' numbers through SB_MyVal. Unlike the line amounts, these header totals do
                    ' not include TaxDifference. With a nonzero TaxDifference, the header tax
                    ' therefore differs from the sum of the line taxes by that amount.
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsmain1.Fields("FeeAmountTotal").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_tax"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsmain1.Fields("FeeTotal").Value))
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_price_tax"))
                ' The price-and-tax total comes from the invoice header's TotalFeeAmount, not from
                ' the fee lines summed above.
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("TotalFeeAmount").Value))
                ' remarks carries InvoiceNote unchanged apart from trimming.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("remarks"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceNote").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("system_name"))
                jWriter.WriteValue("用友")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("system_id"))
                jWriter.WriteValue("U8")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_email"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_phone"))
                jWriter.WriteValue("")
                ' The bank name, bank number and address sent here are the values the buyer branch
                ' above filled, so they match the source of buyer_tax_no.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_bank_name"))
                jWriter.WriteValue(strBuyerBankName)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_bank_number"))
                jWriter.WriteValue(strBuyerBankNumber)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_address"))
                jWriter.WriteValue(strBuyerAddress)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_telphone"))
                jWriter.WriteValue("")

                ' paper_invoice_flag is always "N" for this request.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("paper_invoice_flag"))
                jWriter.WriteValue("N")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_details_list"))
                jWriter.WriteStartArray()
                Dim rsDetail As ADODB.Recordset
                ' TotalMount is FeeAmount rounded to two places. Its join to MTEmployee is a left
                ' join, so a fee line without a matching employee still returns a row.
                Dim strsqlDetail As String = "Select SvcInvoiceFee.InvoiceFeeID,SvcInvoiceFee.PrintFeeName,SvcInvoiceFee.UnitPrice,SvcInvoiceFee.Unit,SvcInvoiceFee.UnitTypeName,InvFeeMKPsn.EmployeeNameC,round(FeeAmount,2) TotalMount,"
                ' TaxDifference is added to the tax and subtracted from the net, so net plus tax
                ' still equals FeeAmount before rounding. Lines with TaxAmount of 0 or less put
                ' the whole amount in net.
                strsqlDetail = strsqlDetail & " round((case when SvcInvoiceFee.TaxAmount>0 then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT)) else 0 end)+ISNULL(TaxDifference,0),2) TaxMount,"
                ' NoTaxMount is built the same way as TaxMount but subtracts TaxDifference.
                ' Example: a TaxDifference of 0.01 moves one cent from net to tax, leaving their
                ' sum unchanged.
                strsqlDetail = strsqlDetail & " round((case when SvcInvoiceFee.TaxAmount>0 then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT) else SvcInvoiceFee.FeeAmount end)-ISNULL(TaxDifference,0),2) NoTaxMount,"
                strsqlDetail = strsqlDetail & "SvcInvoiceFee.TaxAmount, SvcInvoiceFee.LatestDate, SvcInvoiceFee.FeeNote From SvcInvoiceFee left join MTEmployee As InvFeeMKPsn on SvcInvoiceFee.MakingPersonNo = InvFeeMKPsn.EmployeeNo"
                strsqlDetail = strsqlDetail & " Where SvcInvoiceFee.InvoiceID=" & lInvoiceID & ""
                ' i numbers the emitted lines from 1 in row order. goods_line_no therefore follows
                ' the order the rows come back, not InvoiceFeeID.
                Dim i As Integer = 0
                rsDetail = G_objService.DB_ExecSelectSQL(strsqlDetail, False)
                While Not rsDetail.EOF
                    jWriter.WriteStartObject()
                    Dim iLineNature As Integer = 0
                    Dim InvoiceFeeID As Integer = G_objService.SB_MyVal(rsDetail.Fields("InvoiceFeeID").Value)
                    If discountid > 0 And InvoiceFeeID = (discountid - 1) Then
                        iLineNature = 2
                    ElseIf discountid > 0 And discountid = InvoiceFeeID Then
                        iLineNature = 1
                    End If


                    ' i is raised before it is written, so the first line is 1.
                    i = i + 1
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_line_no"))
                    jWriter.WriteValue(i)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_line_nature"))
                    jWriter.WriteValue(iLineNature)
                    Dim code_temp As String = ""
                    Dim rs_code As ADODB.Recordset
                    ' An unmatched PrintFeeName sends goods_code as an empty string.
                    rs_code = G_objService.DB_ExecSelectSQL("select Code from SysBillingConfiguration where NameNo='" & Replace(G_objService.SB_MyTrim(rsDetail.Fields("PrintFeeName").Value), "'", "''") & "'", False)
                    If Not rs_code.EOF Then
                        code_temp = G_objService.SB_MyTrim(rs_code.Fields("Code").Value)
                    End If
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_code"))
                    jWriter.WriteValue(code_temp)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_personal_code"))
                    jWriter.WriteValue("")
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_name"))
                    ' goods_name is the invoice's own PrintFeeName. The same text serves as the
                    ' NameNo lookup key above.
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("PrintFeeName").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_specification"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("FeeNote").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_unit"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("UnitTypeName").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_quantity"))
                    ' Quantity, unit price and the two amounts go out as numbers through SB_MyVal.
                    ' The header totals, by contrast, are written as strings.
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("Unit").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_price"))
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("UnitPrice").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_total_price"))
                    ' goods_total_price carries the gross TotalMount here. The red confirmation
                    ' request sends NoTaxMount instead.
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("TotalMount").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_total_tax"))
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("TaxMount").Value))
                    ' TaxAmount holds 1000 × (1 + rate), so the rate is TaxAmount / 1000 − 1,
                    ' rounded to two places. For example, 1130 gives 0.13 and 1000 gives 0. A
                    ' TaxAmount of 0 gives −1.
                    Dim taxAmount As Double = Math.Round(G_objService.SB_MyVal(rsDetail.Fields("TaxAmount").Value) / 1000 - 1, 2)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_tax_rate"))
                    ' The rate is a rounded Double. Examples: TaxAmount 1060 sends 0.06, and
                    ' TaxAmount 1090 sends 0.09.
                    jWriter.WriteValue(taxAmount)

                    Dim iPreferentialFlag As Integer = 0 '优惠政策标识
                    Dim strVatSpecialManagement As String = ""
                    ' Only lines with this goods code are flagged as preferential, with
                    ' vat_special_management set to 免税. All other lines send 0 and an empty
                    ' string.
                    If code_temp = "3040802010200000000" Then
                        iPreferentialFlag = 1
                        strVatSpecialManagement = "免税"
                    End If

                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("preferential_mark_flag"))
                    jWriter.WriteValue(iPreferentialFlag)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("vat_special_management"))
                    jWriter.WriteValue(strVatSpecialManagement)
                    ' free_tax_mark is sent empty on every line, whether or not the preferential
                    ' flag is set.
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("free_tax_mark"))
                    jWriter.WriteValue("")
                    ' The line object is closed before MoveNext, so each row yields exactly one
                    ' complete element in invoice_details_list.
                    jWriter.WriteEndObject()
                    rsDetail.MoveNext()
                End While
                jWriter.WriteEndArray()
                ' This closes "data". The next WriteEndObject closes the outer request object.
                jWriter.WriteEndObject()

                jWriter.WriteEndObject()
                ' Flush pushes everything jWriter has produced into the StringWriter before its
                ' text is read.
                jWriter.Flush()
                ' The same postContent is posted, kept on oResult.DataContent and written to the
                ' log, so all three hold identical text.
                Dim postContent = writer.GetStringBuilder().ToString()

                ' OK means the request body was built, not that the service accepted it. The
                ' function's return value carries the HTTP outcome.
                oResult.OK = True
                oResult.DataContent = postContent
                oResult.MainID = lInvoiceID
                oResult.MainKey = G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value)

                Dim oHTTPGuid As Guid = Guid.NewGuid
                ' oResultHTTP is filled by SubBaiwangHTTPPost. Its DataContent is parsed on
                ' success, and its ErrorMessage goes into the failure log entry.
                Dim oResultHTTP As New EDIResult
                ' A new Guid is appended to the configured URL on every call. The same URL is
                ' written to the log, so a log entry can be matched to its request.
                Dim blnResult As Boolean = modHTTP.SubBaiwangHTTPPost(oEDIOpType.MTSendURL & oHTTPGuid.ToString, postContent, oResultHTTP)

                If blnResult = True Then
                    Dim result As Object

                    ' DeserializeObject without a target type yields a JSON object that the
                    ' late-bound lookups below index by name. A response body that is not valid
                    ' JSON throws here, and the exception reaches the caller.
                    result = JsonConvert.DeserializeObject(oResultHTTP.DataContent)
                    Dim request_id As String = result("request_id")
                    Dim IS_success As Boolean = result("success")
                    ' "message" and "model" are looked up through SubMakeInKeyWord, while
                    ' "request_id" and "success" are read by their plain names.
                    Dim return_message As String = Replace(result(modEDICommon.SubMakeInKeyWord("message")).ToString, vbCrLf, "")
                    ' For an object model, ToString returns its JSON text, which is parsed a
                    ' second time below to reach the success array.
                    Dim return_model As String = result(modEDICommon.SubMakeInKeyWord("model")).ToString
                    ' A JSON null model turns into an empty string, which takes the else branch
                    ' and returns the service message.
                    If return_model.Length > 0 Then
                        Dim modelrs As JArray
                        ' The model is parsed again and its "success" member is taken as the list
                        ' of issued invoices.
                        modelrs = JsonConvert.DeserializeObject(return_model)("success")

                        ' Every entry in the success array writes to the same invoice row, so with
                        ' several entries the last one's number and date remain. Each entry with a
                        ' non-empty einvoice_no triggers its own link request.
                        For Each item As JToken In modelrs
                            Dim strEInvoiceNo As String = item("einvoice_no")
                            Dim ddate As String = item("invoice_date")

                            Dim invdate As DateTime
                            Dim invoicedate As String = ""
                            ' When the response has no invoice_date, InvoiceDate is updated with
                            ' an empty string.
                            If ddate IsNot Nothing Then
                                ' invoice_date must be exactly yyyyMMddHHmmss. Any other form
                                ' throws, and the exception reaches the caller.
                                invdate = DateTime.ParseExact(ddate, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
                                ' The compact 14-digit timestamp is rewritten with dashes and
                                ' colons before being stored in InvoiceDate.
                                invoicedate = invdate.ToString("yyyy-MM-dd HH:mm:ss")
                            End If
                            ' AccountCode must be stored before format_create runs, because that
                            ' function reads einvoice_no back from SvcInvoice.AccountCode.
                            G_objService.DB_ExecUpdateSQL("update SvcInvoice set AccountCode='" & Replace(strEInvoiceNo, "'", "''") & "',InvoiceDate='" & invoicedate & "' where InvoiceID=" & lInvoiceID & "", False)
                            ' When einvoice_no is empty, the row above still has AccountCode
                            ' overwritten with an empty string, but no link request is made.
                            If strEInvoiceNo.Length > 0 Then
                                Dim oResultEdi As New EDIResult
                                ' A fresh configuration object is loaded for the format.create
                                ' method. The link request therefore goes to that row's own URL,
                                ' not to the URL of oEDIOpType.
                                Dim objEDIFormat As New AWSysPrevlige.SysEDIOpMTType
                                objEDIFormat.SetService(G_objService)
                                Dim strsqlget As String = "Select EDIOpMTTypeID,MTSendURL From SysEDIOpMTType Where EDIOpMethod='baiwang.output.format.create'"
                                ' rsDetail is reused for the configuration lookup. The detail loop
                                ' finished before the request was sent, so nothing still reads the
                                ' old rows.
                                rsDetail = G_objService.DB_ExecSelectSQL(strsqlget, False)
                                If Not rsDetail.EOF Then
                                    objEDIFormat.LoadFromDB(rsDetail.Fields("EDIOpMTTypeID").Value)
                                Else
                                    oResultEdi.OK = False : oResultEdi.ErrorCode = "001" : oResultEdi.ErrorMessage = "未找到对应的接口参数，请检查!"
                                End If
                                ' If no format.create configuration row exists, objEDIFormat is
                                ' passed on without being loaded.
                                SubEDI_baiwang_output_format_create(G_objService, oResultEdi, objEDIFormat, lInvoiceID)
                                ' The nested call's message replaces this one. It is empty only
                                ' when format_create received a model and stored the links.
                                ' Otherwise its service message or its default text is kept here.
                                If oResultEdi.ErrorMessage <> "" Then
                                    oResult.ErrorMessage = oResultEdi.ErrorMessage
                                Else
                                    oResult.ErrorMessage = ""
                                End If
                            End If

                        Next
                    Else
                        ' With no model, the service's own message, without line breaks, becomes
                        ' the caller's error text.
                        oResult.ErrorMessage = return_message
                    End If

                    ' The log records status 1 whenever the HTTP post succeeded, even if the
                    ' service reported a business error. Its message is appended to the log text.
                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!" & return_message, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 1)
                Else
                    ' On a failed post, the log gets status 0 with the transport error text
                    ' appended, and the invoice row is not touched.
                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!" & oResultHTTP.ErrorMessage, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 0)
                End If
                ' False here means the HTTP post failed. When the invoice row is missing, False is
                ' returned below without any request or log entry.
                Return blnResult
            Else
                ' A missing invoice row returns here with no request and no log entry.
                Return False
            End If
        Catch ex As Exception
            ' Throw with no argument rethrows the original exception with its stack trace, so the
            ' Try block only passes failures upward.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Requests the PDF, OFD and XML links for an invoice that has already been issued and stores
    ''' them on SvcInvoice. AccountCode must already hold the e-invoice number, which is sent as
    ''' einvoice_no.
    ''' </summary>
    Public Function SubEDI_baiwang_output_format_create(ByVal G_objService As AWSysBase.SysServer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType, ByVal lInvoiceID As Integer) As Boolean

        oResult.OK = False
        ' The same push-failure default is used as in the issue call. The issue callers test this
        ' message after the call returns, and only a stored set of links clears it.
        oResult.ErrorMessage = "推送数据失败"
        Try
            Dim objEDI As New AWSysPrevlige.SysEDIOpMain
            objEDI.SetService(G_objService)

            Dim writer As New StringWriter
            Dim jWriter = New JsonTextWriter(writer)

            Dim strTaxNO = ""
            Dim rsTemp As ADODB.Recordset
            ' The seller tax number is looked up the same way as in the issue call, and sent empty
            ' when the row is missing.
            rsTemp = G_objService.DB_ExecSelectSQL("select TaxCode from MTObject where ObjectNo=0791", False)
            If Not rsTemp.EOF Then
                strTaxNO = G_objService.SB_MyTrim(rsTemp.Fields("TaxCode").Value)
            End If
            Dim rsMain As ADODB.Recordset
            rsMain = G_objService.DB_ExecSelectSQL("select * from SvcInvoice where InvoiceID=" & lInvoiceID & "", False)
            If Not rsMain.BOF Then
                ' The body is an outer object holding tax_no and a nested "data" object, with no
                ' detail lines.
                jWriter.WriteStartObject()

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("tax_no"))
                jWriter.WriteValue(strTaxNO)

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("data"))
                jWriter.WriteStartObject()
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_issue_mode"))
                ' invoice_issue_mode and return_type are fixed values sent with every link
                ' request.
                jWriter.WriteValue("1")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("phone"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("email"))
                ' The email value is taken from the invoice's DPContactTel column.
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("DPContactTel").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("email_carbon_copy"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("einvoice_no"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("AccountCode").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("serial_no"))
                ' serial_no repeats the InvoiceCode that the issue request sent, alongside the
                ' einvoice_no read from AccountCode.
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("return_type"))
                jWriter.WriteValue("2")
                jWriter.WriteEndObject()

                jWriter.WriteEndObject()
                jWriter.Flush()
                ' postContent is complete only after both objects are closed and the writer
                ' flushed.
                Dim postContent = writer.GetStringBuilder().ToString()

                oResult.OK = True
                oResult.DataContent = postContent
                oResult.MainID = lInvoiceID
                ' MainKey is the trimmed InvoiceCode, as in every other invoice-bound call here.
                oResult.MainKey = G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value)

                Dim oHTTPGuid As Guid = Guid.NewGuid
                Dim oResultHTTP As New EDIResult
                ' A fresh Guid is appended to this configuration's URL, and the same URL is
                ' logged.
                Dim blnResult As Boolean = modHTTP.SubBaiwangHTTPPost(oEDIOpType.MTSendURL & oHTTPGuid.ToString, postContent, oResultHTTP)

                If blnResult = True Then
                    Dim result As Object

                    ' A response body that is not valid JSON throws here, and the exception
                    ' reaches the caller.
                    result = JsonConvert.DeserializeObject(oResultHTTP.DataContent)
                    Dim request_id As String = result("request_id")
                    Dim IS_success As Boolean = result("success")
                    Dim return_message As String = Replace(result(modEDICommon.SubMakeInKeyWord("message")).ToString, vbCrLf, "")
                    Dim return_model As String = result(modEDICommon.SubMakeInKeyWord("model")).ToString
                    If return_model.Length > 0 Then '数据返回不为空时添加发票PDF地址和OFD地址以及XML地址
                        Dim modelrs As Object
                        modelrs = JsonConvert.DeserializeObject(return_model)
                        ' e_invoice_url is the value stored as ServicePdfUrl.
                        Dim e_invoice_url As String = modelrs("e_invoice_url")
                        ' url_map must be present in the model; if it is missing, indexing into it
                        ' throws.
                        Dim ofd_url As String = modelrs("url_map")("ofd_url")
                        Dim xml_url As String = modelrs("url_map")("xml_url")

                        ' The three links are written together in one update.
                        G_objService.DB_ExecUpdateSQL("update SvcInvoice set ServicePdfUrl='" & Replace(e_invoice_url, "'", "''") & "',ServiceOFDUrl='" & Replace(ofd_url, "'", "''") & "',ServiceXMLUrl='" & Replace(xml_url, "'", "''") & "' where InvoiceID=" & lInvoiceID & "", False)
                        ' Clearing the message is the signal that the issue callers test to know
                        ' the links were stored.
                        oResult.ErrorMessage = ""
                    Else
                        ' With no model, the service message replaces the default and is handed
                        ' back to the calling issue function.
                        oResult.ErrorMessage = return_message
                    End If
                    ' As in the issue call, status 1 records only that the HTTP post succeeded.
                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!" & return_message, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 1)
                Else
                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!" & oResultHTTP.ErrorMessage, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 0)
                End If
                ' The return value reflects only the HTTP post. Whether links were stored shows
                ' only through ErrorMessage.
                Return blnResult
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Requests a red (credit) confirmation for lInvoiceID, based on the blue invoice in
    ''' OldAccountCode. Each confirmation in state 01 or 04 is issued at once through
    ''' SubEDI_baiwang_output_invoice_issue_red, which in turn fetches the file links.
    ''' </summary>
    Public Function SubEDI_baiwang_output_redinvoice_add(ByVal G_objService As AWSysBase.SysServer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType, ByVal lInvoiceID As Integer) As Boolean

        oResult.OK = False
        ' The red confirmation starts from the same failed state and push-failure text as the
        ' other calls.
        oResult.ErrorMessage = "推送数据失败"
        Try
            Dim objEDI As New AWSysPrevlige.SysEDIOpMain
            objEDI.SetService(G_objService)

            Dim writer As New StringWriter
            Dim jWriter = New JsonTextWriter(writer)

            Dim strTaxNO = ""
            ' scontactname is the seller's ObjectNameC from the same MTObject row. It is sent as
            ' seller_tax_name.
            Dim scontactname As String = ""
            ' Both totals accumulate across the fee lines in the loop below and are rounded once
            ' the loop ends.
            Dim decTotalTax As Double = 0
            Dim decTotalPrice As Double = 0
            Dim rsTemp As ADODB.Recordset
            rsTemp = G_objService.DB_ExecSelectSQL("select TaxCode,ObjectNameC from MTObject where ObjectNo=0791", False)
            If Not rsTemp.EOF Then
                strTaxNO = G_objService.SB_MyTrim(rsTemp.Fields("TaxCode").Value)
                scontactname = G_objService.SB_MyTrim(rsTemp.Fields("ObjectNameC").Value)
            End If
            Dim rsMain As ADODB.Recordset
            rsMain = G_objService.DB_ExecSelectSQL("select * from SvcInvoice where InvoiceID=" & lInvoiceID & "", False)
            If Not rsMain.BOF Then

                ' Unlike the issue requests, this body has no "data" wrapper. Every field, the
                ' detail list included, sits directly in the outer object.
                jWriter.WriteStartObject()

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("tax_no"))
                jWriter.WriteValue(strTaxNO)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("org_code"))
                jWriter.WriteValue("")

                ' The original paper invoice number and code are always sent empty, which fits
                ' origin_invoice_is_paper being "N".
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("original_paper_invoice_no"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("original_paper_invoice_code"))
                jWriter.WriteValue("")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_tax_name"))
                ' buyer_tax_name carries the invoice's ObjectName.
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("ObjectName").Value))
                '发票明细
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("red_confirm_detail_req_entity_list"))
                jWriter.WriteStartArray()
                Dim rsDetail As ADODB.Recordset
                ' InvoiceFeeID is not selected here because the confirmation request does no
                ' discount pairing.
                Dim strsqlDetail As String = "Select SvcInvoiceFee.PrintFeeName,SvcInvoiceFee.UnitPrice,SvcInvoiceFee.Unit,SvcInvoiceFee.UnitTypeName,InvFeeMKPsn.EmployeeNameC,round(FeeAmount,2) TotalMount,"
                strsqlDetail = strsqlDetail & " round((case when SvcInvoiceFee.TaxAmount>0 then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT)) else 0 end)+ISNULL(TaxDifference,0),2) TaxMount,"
                strsqlDetail = strsqlDetail & " round((case when SvcInvoiceFee.TaxAmount>0 then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT) else SvcInvoiceFee.FeeAmount end)-ISNULL(TaxDifference,0),2) NoTaxMount,"
                strsqlDetail = strsqlDetail & "SvcInvoiceFee.TaxAmount, SvcInvoiceFee.LatestDate, SvcInvoiceFee.FeeNote From SvcInvoiceFee left join MTEmployee As InvFeeMKPsn on SvcInvoiceFee.MakingPersonNo = InvFeeMKPsn.EmployeeNo"
                strsqlDetail = strsqlDetail & " Where SvcInvoiceFee.InvoiceID=" & lInvoiceID & ""
                Dim i As Integer = 0

                rsDetail = G_objService.DB_ExecSelectSQL(strsqlDetail, False)
                While Not rsDetail.EOF
                    jWriter.WriteStartObject()

                    ' i is raised before use, so both the line number and the original line number
                    ' start at 1.
                    i = i + 1
                    ' Original line numbers are positional and 1-based, in the order the fee rows
                    ' come back, so they must line up with the blue invoice's lines.
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("original_invoice_detail_no"))
                    jWriter.WriteValue(i)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_line_no"))
                    jWriter.WriteValue(i)
                    Dim code_temp As String = ""
                    Dim goodsname As String = ""
                    Dim rs_code As ADODB.Recordset
                    ' goods_name and project_name come from SysBillingConfiguration.name, not
                    ' PrintFeeName. They are empty when no row matches.
                    rs_code = G_objService.DB_ExecSelectSQL("select name,Code from SysBillingConfiguration where NameNo='" & Replace(G_objService.SB_MyTrim(rsDetail.Fields("PrintFeeName").Value), "'", "''") & "'", False)
                    If Not rs_code.EOF Then
                        ' Both code and name come from the same configuration row. When
                        ' PrintFeeName has no match, both stay empty.
                        code_temp = G_objService.SB_MyTrim(rs_code.Fields("Code").Value)
                        goodsname = G_objService.SB_MyTrim(rs_code.Fields("name").Value)
                    End If
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_code"))
                    jWriter.WriteValue(code_temp)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_name"))
                    jWriter.WriteValue(goodsname)
                    ' goods_simple_name is always sent empty.
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_simple_name"))
                    jWriter.WriteValue("")
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("project_name"))
                    jWriter.WriteValue(goodsname)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_specification"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("FeeNote").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_unit"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("UnitTypeName").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_quantity"))
                    ' Quantity is read through SB_MyVal. The same value serves as the divisor for
                    ' the unit price below.
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("Unit").Value))
                    ' The unit price is the net amount divided by quantity, rounded to 13 places.
                    ' For example, −100.00 over 3 gives −33.3333333333333. A quantity of 0 sends
                    ' the stored UnitPrice instead, which avoids a division by zero.
                    Dim DWjg As Double = 0
                    If G_objService.SB_MyVal(rsDetail.Fields("Unit").Value) = 0 Then
                        DWjg = G_objService.SB_MyVal(rsDetail.Fields("UnitPrice").Value)
                    Else
                        DWjg = Math.Round(G_objService.SB_MyVal(rsDetail.Fields("NoTaxMount").Value) / G_objService.SB_MyVal(rsDetail.Fields("Unit").Value), 13)
                    End If
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_price"))
                    jWriter.WriteValue(DWjg)

                    ' Same rate rule as the normal issue: 1130 / 1000 − 1 = 0.13.
                    Dim Sjsl As Double = Math.Round(G_objService.SB_MyVal(rsDetail.Fields("TaxAmount").Value) / 1000 - 1, 2)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_tax_rate"))
                    jWriter.WriteValue(Sjsl)

                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_total_price"))
                    ' NoTaxMount and TaxMount are already rounded to two places by the query.
                    ' Rounding again here only keeps the Double at two places.
                    jWriter.WriteValue(Math.Round(G_objService.SB_MyVal(rsDetail.Fields("NoTaxMount").Value), 2))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_total_tax"))
                    jWriter.WriteValue(Math.Round(G_objService.SB_MyVal(rsDetail.Fields("TaxMount").Value), 2))
                    jWriter.WriteEndObject()

                    ' decTotalPrice sums NoTaxMount, the net amounts, and decTotalTax sums
                    ' TaxMount. Both are already rounded per line, and rounding the sums again
                    ' removes float drift: 0.1 + 0.2 = 0.30000000000000004 becomes 0.3.
                    decTotalPrice = decTotalPrice + G_objService.SB_MyVal(rsDetail.Fields("NoTaxMount").Value)
                    decTotalTax = decTotalTax + G_objService.SB_MyVal(rsDetail.Fields("TaxMount").Value)
                    rsDetail.MoveNext()
                End While
                jWriter.WriteEndArray()

                ' These rounded totals feed both the signed invoice totals and the absolute origin
                ' totals, so the two pairs always agree in magnitude.
                Dim decTotalTax1 As Double = Math.Round(decTotalTax, 2)
                Dim decTotalPrice1 As Double = Math.Round(decTotalPrice, 2)

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("original_invoice_no"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("OldAccountCode").Value))  '蓝字发票电子发票号

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("seller_tax_name"))
                jWriter.WriteValue(scontactname) '开票单位名称
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("entry_identity"))
                ' entry_identity, origin_invoice_is_paper and invoice_source are fixed for every
                ' confirmation.
                jWriter.WriteValue("01")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("origin_invoice_is_paper"))
                jWriter.WriteValue("N")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_source"))
                jWriter.WriteValue("2") '默认：2:接口

                Dim strInvoiceTypeName As String = ""
                ' The same InvoiceType mapping as the issue requests: 1 gives "01", and anything
                ' else gives "02".
                If G_objService.SB_MyVal(rsMain.Fields("InvoiceType").Value) = 1 Then
                    strInvoiceTypeName = "01"
                Else
                    strInvoiceTypeName = "02"
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("origin_invoice_type"))
                jWriter.WriteValue(strInvoiceTypeName)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_tax"))
                ' The totals keep their sign. Example: net lines of −50.00 and −30.00 send
                ' invoice_total_price −80, while origin_invoice_total_price below sends 80.
                jWriter.WriteValue(decTotalTax1)

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_price"))
                jWriter.WriteValue(decTotalPrice1)
                Dim strBillingDate As String = ""
                ' The original invoice date is read from the invoice whose AccountCode equals this
                ' invoice's OldAccountCode. If none is found, an empty string is sent.
                ' DateTime.Parse uses the current culture.
                Dim strsql_date As String = " select InvoiceDate from SvcInvoice where AccountCode ='" & Replace(G_objService.SB_MyTrim(rsMain.Fields("OldAccountCode").Value), "'", "''") & "' "
                Dim rs_date As ADODB.Recordset
                rs_date = G_objService.DB_ExecSelectSQL(strsql_date, False)
                If Not rs_date.EOF Then
                    ' If the matched InvoiceDate does not parse as a date, DateTime.Parse throws,
                    ' and the exception reaches the caller.
                    strBillingDate = DateTime.Parse(G_objService.SB_MyTrim(rs_date.Fields("InvoiceDate").Value)).ToString("yyyy-MM-dd HH:mm:ss")
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("origin_invoice_date"))
                jWriter.WriteValue(strBillingDate)
                ' Only the buyer tax number is resolved here, from the invoice or else the account
                ' object. Unlike the issue requests, no bank or address fields are sent.
                Dim strBuyer_tax_number As String = ""
                If G_objService.SB_MyTrim(rsMain.Fields("TaxCode").Value) <> "" Then
                    strBuyer_tax_number = G_objService.SB_MyTrim(rsMain.Fields("TaxCode").Value)
                Else
                    If G_objService.SB_MyTrim(rsMain.Fields("AccountObjectNo").Value) <> "" Then
                        Dim strsql As String
                        strsql = " select * from MTObject where ObjectNo ='" & Replace(G_objService.SB_MyTrim(rsMain.Fields("AccountObjectNo").Value), "'", "''") & "' "
                        Dim rs_temp As ADODB.Recordset
                        rs_temp = G_objService.DB_ExecSelectSQL(strsql, False)
                        If Not rs_temp.EOF Then
                            strBuyer_tax_number = G_objService.SB_MyTrim(rs_temp.Fields("TaxCode").Value)
                        End If
                    End If
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_tax_no"))
                jWriter.WriteValue(strBuyer_tax_number)

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("red_invoice_label"))
                ' red_invoice_label is always "01".
                jWriter.WriteValue("01")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("origin_invoice_total_price"))
                ' Math.Abs makes the origin totals positive whatever sign the fee lines carry. The
                ' invoice totals above keep their sign.
                jWriter.WriteValue(Math.Abs((decTotalPrice1)))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("origin_invoice_total_tax"))
                jWriter.WriteValue(Math.Abs((decTotalTax1)))

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("seller_tax_no"))
                ' seller_tax_no repeats the strTaxNO sent as tax_no at the top of the body.
                jWriter.WriteValue(strTaxNO)

                ' The confirmation serial is this invoice's InvoiceCode, the same value the issue
                ' calls send as serial_no.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("red_confirm_serial_no"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("auto_issue_switch"))
                ' auto_issue_switch is "N". The red invoice is issued by this function itself,
                ' through the nested call below, when a confirmation state allows it.
                jWriter.WriteValue("N")

                Dim strServiceType As String = ""
                Dim ServiceType As Integer = G_objService.SB_MyVal(rsMain.Fields("InvoiceServiceType").Value)
                ' Unlike the issue calls, types other than 4 send an empty string here, not "00".
                If ServiceType = 4 Then
                    strServiceType = "04"
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("origin_invoice_set_code"))
                jWriter.WriteValue(strServiceType)

                ' A single WriteEndObject closes the whole body, since no nested "data" object was
                ' opened.
                jWriter.WriteEndObject()
                jWriter.Flush()
                Dim postContent = writer.GetStringBuilder().ToString()

                oResult.OK = True
                oResult.DataContent = postContent
                oResult.MainID = lInvoiceID
                ' MainKey is the trimmed InvoiceCode, the same value sent as
                ' red_confirm_serial_no.
                oResult.MainKey = G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value)

                Dim oHTTPGuid As Guid = Guid.NewGuid
                Dim oResultHTTP As New EDIResult
                ' As in the other calls, a fresh Guid suffix makes each logged URL unique.
                Dim blnResult As Boolean = modHTTP.SubBaiwangHTTPPost(oEDIOpType.MTSendURL & oHTTPGuid.ToString, postContent, oResultHTTP)

                If blnResult = True Then
                    Dim result As Object

                    ' A response body that is not valid JSON throws here, and the exception
                    ' reaches the caller.
                    result = JsonConvert.DeserializeObject(oResultHTTP.DataContent)
                    Dim request_id As String = result("request_id")
                    Dim IS_success As Boolean = result("success")
                    Dim return_message As String = Replace(result(modEDICommon.SubMakeInKeyWord("message")).ToString, vbCrLf, "")
                    Dim return_model As String = result(modEDICommon.SubMakeInKeyWord("model")).ToString

                    ' A model of 5 characters or fewer is treated as empty. An empty array
                    ' serialises as "[]", so it takes the else branch.
                    If return_model.Length > 5 Then '数据返回不为空时增加发票号，状态批量修改
                        Dim modelrs As JArray
                        ' Here the model is itself the array, not an object holding a "success"
                        ' array as in the issue responses.
                        modelrs = JsonConvert.DeserializeObject(return_model)

                        For Each item As JToken In modelrs
                            Dim red_confirm_no As String = item("red_confirm_no")
                            Dim strRedConfirmSerialNo As String = item("red_confirm_serial_no")
                            Dim uuid As String = item("red_confirm_uuid")
                            Dim strConfirmState As String = item("confirm_state")
                            Dim red_einvoice_no As String = item("red_invoice_no")
                            ' Each entry overwrites AccountCode with the red invoice number and
                            ' ServiceRedCode with the confirmation number on the same invoice row.
                            G_objService.DB_ExecUpdateSQL("update SvcInvoice set AccountCode='" & Replace(red_einvoice_no, "'", "''") & "',ServiceRedCode='" & Replace(red_confirm_no, "'", "''") & "' where InvoiceID=" & lInvoiceID & "", False)
                            ' The message is cleared for each entry before its state is checked.
                            ' The outcome of the last entry therefore decides what the caller
                            ' sees.
                            oResult.ErrorMessage = ""
                            If strConfirmState = "01" Or strConfirmState = "04" Then  '01 --> 发票开具成功 04 -->已开具 允许开票
                                '自动审核开具
                                Dim oResultEdi As New EDIResult
                                Dim objEDIFormat As New AWSysPrevlige.SysEDIOpMTType
                                objEDIFormat.SetService(G_objService)
                                ' The red invoice is issued through the configuration row of the
                                ' normal issue method, so it goes to that row's URL.
                                Dim strsqlget As String = "Select EDIOpMTTypeID,MTSendURL From SysEDIOpMTType Where EDIOpMethod='baiwang.output.invoice.issue'"
                                rsDetail = G_objService.DB_ExecSelectSQL(strsqlget, False)
                                If Not rsDetail.EOF Then
                                    objEDIFormat.LoadFromDB(rsDetail.Fields("EDIOpMTTypeID").Value)
                                Else
                                    ' When no configuration row exists, the unloaded objEDIFormat
                                    ' is still passed to the red issue call below.
                                    oResultEdi.OK = False : oResultEdi.ErrorCode = "001" : oResultEdi.ErrorMessage = "未找到对应的接口参数，请检查!"
                                End If
                                ' The confirmation number and uuid from this response are what the
                                ' red issue request sends as red_info_no and red_confirm_uuid.
                                SubEDI_baiwang_output_invoice_issue_red(G_objService, oResultEdi, objEDIFormat, lInvoiceID, red_confirm_no, uuid)
                                If oResultEdi.ErrorMessage <> "" Then
                                    ' The nested red issue's message replaces this one. It is
                                    ' empty only when that call's own format_create request stored
                                    ' the links.
                                    oResult.ErrorMessage = oResultEdi.ErrorMessage
                                Else
                                    oResult.ErrorMessage = ""
                                End If
                            Else
                                ' This message remains if the last entry is not in state 01 or 04,
                                ' even when an earlier entry was issued.
                                oResult.ErrorMessage = "发票开具失败，还需确认!"
                            End If
                        Next

                    Else
                        ' A short or empty model hands the service message back as the error text.
                        oResult.ErrorMessage = return_message
                    End If

                    ' As in the other calls, status 1 records only that the HTTP post succeeded,
                    ' with the service message appended.
                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!" & return_message, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 1)

                Else
                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!" & oResultHTTP.ErrorMessage, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 0)
                End If

                ' The return value reflects only the confirmation post, not whether the nested red
                ' issue succeeded.
                Return blnResult
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Issues the red invoice for a confirmed red request, using strRedinfoNO and strRedConfirmUUID
    ''' from the confirmation response. It then stores the number and date and fetches the file
    ''' links, just as the normal issue does.
    ''' </summary>
    Public Function SubEDI_baiwang_output_invoice_issue_red(ByVal G_objService As AWSysBase.SysServer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType, ByVal lInvoiceID As Integer, ByVal strRedinfoNO As String, ByVal strRedConfirmUUID As String) As Boolean

        oResult.OK = False
        ' The red issue starts from the same failed state and default message as the normal issue.
        oResult.ErrorMessage = "推送数据失败"
        Try
            Dim objEDI As New AWSysPrevlige.SysEDIOpMain
            objEDI.SetService(G_objService)

            Dim writer As New StringWriter
            Dim jWriter = New JsonTextWriter(writer)

            Dim strTaxNO = ""
            Dim rsTemp As ADODB.Recordset
            rsTemp = G_objService.DB_ExecSelectSQL("select TaxCode from MTObject where ObjectNo=0791", False)
            If Not rsTemp.EOF Then
                strTaxNO = G_objService.SB_MyTrim(rsTemp.Fields("TaxCode").Value)
            End If
            Dim rsMain As ADODB.Recordset
            rsMain = G_objService.DB_ExecSelectSQL("select * from SvcInvoice where InvoiceID=" & lInvoiceID & "", False)
            If Not rsMain.BOF Then
                jWriter.WriteStartObject()

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("tax_no"))
                jWriter.WriteValue(strTaxNO)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("org_code"))
                jWriter.WriteValue("")
                ' The top-level flags match the normal issue exactly. Only the "data" contents
                ' differ.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("format_generate"))
                jWriter.WriteValue("true")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("format_push_type"))
                jWriter.WriteValue("true")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("completion_custom"))
                jWriter.WriteValue("0")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("tax_user_name"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("data"))
                jWriter.WriteStartObject()
                Dim InvoiceTypeName As String = ""
                If G_objService.SB_MyVal(rsMain.Fields("InvoiceType").Value) = 1 Then
                    InvoiceTypeName = "01"
                Else
                    InvoiceTypeName = "02"
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_type_code"))
                jWriter.WriteValue(InvoiceTypeName)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_type"))
                ' This sends "1" where the normal issue sends "0".
                jWriter.WriteValue("1")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("red_info_no"))
                ' red_info_no and red_confirm_uuid are passed in by the caller, taken from the
                ' confirmation response, and sent unchanged.
                jWriter.WriteValue(strRedinfoNO)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("red_confirm_uuid"))
                jWriter.WriteValue(strRedConfirmUUID)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("original_einvoice_no"))
                ' original_einvoice_no is the blue invoice's number held in OldAccountCode, the
                ' same value the confirmation sent as original_invoice_no.
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("OldAccountCode").Value))   '蓝字发票电子发票号

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("red_issue_reason"))  '默认手工开具说明
                ' red_issue_reason is always sent empty.
                jWriter.WriteValue("")

                Dim strServiceType As String = "00" '1代表正常、2代表差额征收、3代表全差额征收
                Dim ServiceType As Integer = G_objService.SB_MyVal(rsMain.Fields("InvoiceServiceType").Value)
                ' The transport list rule is the same as for the normal issue: only type 4 writes
                ' it, and mark "00" is used otherwise.
                If ServiceType = 4 Then
                    strServiceType = "04"
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_special_info_list"))
                    jWriter.WriteStartArray()
                    Dim strsql As String = "Select SvcInvoiceServiceDetail.TransportType,SysConst.Language0,SvcInvoiceServiceDetail.TransportNumberPlate,SvcInvoiceServiceDetail.DeparturePlace," _
                                      & "SvcInvoiceServiceDetail.ArrivePlace,SvcInvoiceServiceDetail.FreightTransName From SvcInvoiceServiceDetail left join SysConst on ConvertIdx = 7000302 and ConstValue= SvcInvoiceServiceDetail.TransportType" _
                                      & " Where InvoiceID=" & lInvoiceID & ""

                    Dim rs As ADODB.Recordset
                    rs = G_objService.DB_ExecSelectSQL(strsql, False)
                    While Not rs.EOF
                        jWriter.WriteStartObject()
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_departure"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("DeparturePlace").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_arrive"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("ArrivePlace").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_tool_type"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("Language0").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_tool_num"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("TransportNumberPlate").Value))
                        jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("transport_goods_name"))
                        jWriter.WriteValue(G_objService.SB_MyTrim(rs.Fields("FreightTransName").Value))
                        jWriter.WriteEndObject()
                        rs.MoveNext()
                    End While
                    jWriter.WriteEndArray()
                End If

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_special_mark"))
                jWriter.WriteValue(strServiceType)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("taxation_method"))
                jWriter.WriteValue("0")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("price_tax_mark"))
                jWriter.WriteValue("1")
                ' serial_no is again the invoice's InvoiceCode, matching red_confirm_serial_no in
                ' the confirmation request.
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("serial_no"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value))
                Dim strBuyer_tax_number As String = ""
                Dim strBuyerBankName As String = ""
                Dim strBuyerBankNumber As String = ""
                Dim strBuyerAddress As String = ""
                If G_objService.SB_MyTrim(rsMain.Fields("TaxCode").Value) <> "" Then
                    strBuyer_tax_number = G_objService.SB_MyTrim(rsMain.Fields("TaxCode").Value)
                    strBuyerBankName = G_objService.SB_MyTrim(rsMain.Fields("RMBBankName").Value)
                    strBuyerBankNumber = G_objService.SB_MyTrim(rsMain.Fields("RMBBankCode").Value)
                    strBuyerAddress = G_objService.SB_MyTrim(rsMain.Fields("TaxAddress").Value)
                Else
                    If G_objService.SB_MyTrim(rsMain.Fields("AccountObjectNo").Value) <> "" Then
                        Dim strsql As String
                        strsql = " select * from MTObject where ObjectNo ='" & Replace(G_objService.SB_MyTrim(rsMain.Fields("AccountObjectNo").Value), "'", "''") & "' "
                        Dim rs_temp As ADODB.Recordset
                        rs_temp = G_objService.DB_ExecSelectSQL(strsql, False)
                        If Not rs_temp.EOF Then
                            strBuyer_tax_number = G_objService.SB_MyTrim(rs_temp.Fields("TaxCode").Value)
                            strBuyerBankName = G_objService.SB_MyTrim(rs_temp.Fields("RMBBankName").Value)
                            strBuyerBankNumber = G_objService.SB_MyTrim(rs_temp.Fields("RMBBankCode").Value)
                            strBuyerAddress = G_objService.SB_MyTrim(rs_temp.Fields("EMail3").Value)
                        End If
                    End If
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_tax_no"))
                jWriter.WriteValue(strBuyer_tax_number)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_name"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("ObjectName").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_natural_person"))
                jWriter.WriteValue("N")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("drawer"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceIssuedPsnName").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("checker"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCheckedPsnName").Value))
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("payee"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceCashPsnName").Value))

                Dim rsmain1 As ADODB.Recordset
                ' This is the same totals query as the normal issue. The header totals again leave
                ' out TaxDifference, and they are written only when fee rows exist.
                rsmain1 = G_objService.DB_ExecSelectSQL("select distinct invoiceid,sum(FeeAmountTotal) over(partition by invoiceid) FeeAmountTotal,SUM(FeeTotal) over(partition by invoiceid) FeeTotal from (select invoiceid,round(case when TaxAmount>1000 then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT) else SvcInvoiceFee.FeeAmount end,2) FeeAmountTotal,round(case when SvcInvoiceFee.TaxAmount>1000 then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT)) else 0 end,2) FeeTotal from SvcInvoiceFee where INVOICEID=" & lInvoiceID & ") tab", False)
                If Not rsmain1.EOF Then
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_price"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsmain1.Fields("FeeAmountTotal").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_tax"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsmain1.Fields("FeeTotal").Value))
                End If
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_total_price_tax"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("TotalFeeAmount").Value))

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("remarks"))
                jWriter.WriteValue(G_objService.SB_MyTrim(rsMain.Fields("InvoiceNote").Value))

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("system_name"))
                jWriter.WriteValue("用友")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("system_id"))
                jWriter.WriteValue("U8")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_email"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_phone"))
                jWriter.WriteValue("")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_bank_name"))
                jWriter.WriteValue(strBuyerBankName)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_bank_number"))
                jWriter.WriteValue(strBuyerBankNumber)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_address"))
                jWriter.WriteValue(strBuyerAddress)
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("buyer_telphone"))
                jWriter.WriteValue("")

                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("paper_invoice_flag"))
                jWriter.WriteValue("N")
                jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_details_list"))
                jWriter.WriteStartArray()
                Dim rsDetail As ADODB.Recordset
                ' The detail query matches the normal issue's, minus InvoiceFeeID, which is not
                ' needed without discount pairing.
                Dim strsqlDetail As String = "Select SvcInvoiceFee.PrintFeeName,SvcInvoiceFee.UnitPrice,SvcInvoiceFee.Unit,SvcInvoiceFee.UnitTypeName,InvFeeMKPsn.EmployeeNameC,round(FeeAmount,2) TotalMount,"
                strsqlDetail = strsqlDetail & " round((case when SvcInvoiceFee.TaxAmount>0 then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT)) else 0 end)+ISNULL(TaxDifference,0),2) TaxMount,"
                strsqlDetail = strsqlDetail & " round((case when SvcInvoiceFee.TaxAmount>0 then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT) else SvcInvoiceFee.FeeAmount end)-ISNULL(TaxDifference,0),2) NoTaxMount,"
                strsqlDetail = strsqlDetail & "SvcInvoiceFee.TaxAmount, SvcInvoiceFee.LatestDate, SvcInvoiceFee.FeeNote From SvcInvoiceFee left join MTEmployee As InvFeeMKPsn on SvcInvoiceFee.MakingPersonNo = InvFeeMKPsn.EmployeeNo"
                strsqlDetail = strsqlDetail & " Where SvcInvoiceFee.InvoiceID=" & lInvoiceID & ""
                Dim i As Integer = 0
                rsDetail = G_objService.DB_ExecSelectSQL(strsqlDetail, False)
                While Not rsDetail.EOF
                    jWriter.WriteStartObject()

                    i = i + 1
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_line_no"))
                    jWriter.WriteValue(i)
                    ' goods_original_line_no equals goods_line_no. The lines must therefore come
                    ' back in the same order as the blue invoice's lines, as in the confirmation
                    ' request.
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_original_line_no"))
                    jWriter.WriteValue(i)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_line_nature"))
                    ' Every line goes out with nature "0". No discount pairing is done for red
                    ' invoices.
                    jWriter.WriteValue("0")
                    Dim code_temp As String = ""
                    Dim rs_code As ADODB.Recordset
                    rs_code = G_objService.DB_ExecSelectSQL("select Code from SysBillingConfiguration where NameNo='" & Replace(G_objService.SB_MyTrim(rsDetail.Fields("PrintFeeName").Value), "'", "''") & "'", False)
                    If Not rs_code.EOF Then
                        code_temp = G_objService.SB_MyTrim(rs_code.Fields("Code").Value)
                    End If
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_code"))
                    jWriter.WriteValue(code_temp)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_personal_code"))
                    jWriter.WriteValue("")
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_name"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("PrintFeeName").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_specification"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("FeeNote").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_unit"))
                    jWriter.WriteValue(G_objService.SB_MyTrim(rsDetail.Fields("UnitTypeName").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_quantity"))
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("Unit").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_price"))
                    ' goods_price here is the stored UnitPrice. The confirmation request derives
                    ' its price from NoTaxMount divided by quantity, so the two requests can carry
                    ' different prices for the same line.
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("UnitPrice").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_total_price"))
                    ' As in the normal issue, goods_total_price carries the gross TotalMount.
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("TotalMount").Value))
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_total_tax"))
                    jWriter.WriteValue(G_objService.SB_MyVal(rsDetail.Fields("TaxMount").Value))

                    Dim taxAmount As Double = Math.Round(G_objService.SB_MyVal(rsDetail.Fields("TaxAmount").Value) / 1000 - 1, 2)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("goods_tax_rate"))
                    jWriter.WriteValue(taxAmount)
                    Dim iPreferentialFlag As Integer = 0 '优惠政策标识
                    Dim strVatSpecialManagement As String = ""
                    ' The same goods code check as in the normal issue sets the preferential flag
                    ' and 免税.
                    If code_temp = "3040802010200000000" Then
                        iPreferentialFlag = 1
                        strVatSpecialManagement = "免税"
                    End If

                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("preferential_mark_flag"))
                    jWriter.WriteValue(iPreferentialFlag)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("vat_special_management"))
                    jWriter.WriteValue(strVatSpecialManagement)
                    jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("free_tax_mark"))
                    jWriter.WriteValue("")

                    jWriter.WriteEndObject()
                    rsDetail.MoveNext()
                End While
                jWriter.WriteEndArray()

                ' This closes "data". The next call closes the outer object.
                jWriter.WriteEndObject()
                jWriter.WriteEndObject()
                jWriter.Flush()
                Dim postContent = writer.GetStringBuilder().ToString()

                oResult.OK = True
                oResult.DataContent = postContent
                oResult.MainID = lInvoiceID
                ' MainKey is the trimmed InvoiceCode, as in the other invoice-bound calls.
                oResult.MainKey = G_objService.SB_MyTrim(rsMain.Fields("InvoiceCode").Value)

                Dim oHTTPGuid As Guid = Guid.NewGuid
                Dim oResultHTTP As New EDIResult
                Dim blnResult As Boolean = modHTTP.SubBaiwangHTTPPost(oEDIOpType.MTSendURL & oHTTPGuid.ToString, postContent, oResultHTTP)

                If blnResult = True Then
                    Dim result As Object

                    ' A response body that is not valid JSON throws here, and the exception
                    ' reaches the caller.
                    result = JsonConvert.DeserializeObject(oResultHTTP.DataContent)
                    Dim request_id As String = result("request_id")
                    Dim IS_success As Boolean = result("success")
                    Dim return_message As String = Replace(result(modEDICommon.SubMakeInKeyWord("message")).ToString, vbCrLf, "")
                    Dim return_model As String = result(modEDICommon.SubMakeInKeyWord("model")).ToString
                    If return_model.Length > 0 Then
                        Dim modelrs As JArray
                        ' The response has the same shape as the normal issue: model holds a
                        ' "success" array of issued invoices.
                        modelrs = JsonConvert.DeserializeObject(return_model)("success")

                        For Each item As JToken In modelrs
                            Dim strEInvoiceNo As String = item("einvoice_no")
                            Dim ddate As String = item("invoice_date")

                            Dim invdate As DateTime
                            Dim invoicedate As String = ""
                            If ddate IsNot Nothing Then
                                invdate = DateTime.ParseExact(ddate, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
                                invoicedate = invdate.ToString("yyyy-MM-dd HH:mm:ss")
                            End If
                            ' As in the normal issue, AccountCode must be stored before
                            ' format_create reads it back.
                            G_objService.DB_ExecUpdateSQL("update SvcInvoice set AccountCode='" & Replace(strEInvoiceNo, "'", "''") & "',InvoiceDate='" & invoicedate & "' where InvoiceID=" & lInvoiceID & "", False)
                            ' An empty red invoice number still clears AccountCode above, but
                            ' skips the link request.
                            If strEInvoiceNo.Length > 0 Then
                                Dim oResultEdi As New EDIResult
                                Dim objEDIFormat As New AWSysPrevlige.SysEDIOpMTType
                                objEDIFormat.SetService(G_objService)
                                Dim strsqlget As String = "Select EDIOpMTTypeID,MTSendURL From SysEDIOpMTType Where EDIOpMethod='baiwang.output.format.create'"
                                rsDetail = G_objService.DB_ExecSelectSQL(strsqlget, False)
                                If Not rsDetail.EOF Then
                                    objEDIFormat.LoadFromDB(rsDetail.Fields("EDIOpMTTypeID").Value)
                                Else
                                    oResultEdi.OK = False : oResultEdi.ErrorCode = "001" : oResultEdi.ErrorMessage = "未找到对应的接口参数，请检查!"
                                End If
                                SubEDI_baiwang_output_format_create(G_objService, oResultEdi, objEDIFormat, lInvoiceID)
                                If oResultEdi.ErrorMessage <> "" Then
                                    oResult.ErrorMessage = oResultEdi.ErrorMessage
                                Else
                                    oResult.ErrorMessage = ""
                                End If
                            End If
                        Next
                    Else
                        ' With no model, the service message becomes the caller's error text.
                        oResult.ErrorMessage = return_message
                    End If

                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!" & return_message, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 1)
                Else
                    objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!" & oResultHTTP.ErrorMessage, lInvoiceID, -1, oResult.MainKey,
                                         postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 0)
                End If
                ' The return value is the HTTP outcome of the red issue post alone.
                Return blnResult
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Imports supplier (input) invoices in a billing-date range into SvcInvoiceSupplierTB,
    ''' skipping any already stored. Dates are passed as text in yyyy-MM-dd form.
    ''' </summary>
    Public Function SubEDI_baiwang_input_invoice_queryinvoicepool(ByVal G_objService As AWSysBase.SysServer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType, ByVal startdate As String, ByVal enddate As String) As Boolean

        oResult.OK = False
        ' The default here reads as a query failure, not a push failure. It survives when nothing
        ' new is saved.
        oResult.ErrorMessage = "查询数据失败"
        Try
            ' The default window applies only when both dates are empty. On day D it covers D−6 to
            ' D+1. If only one date is given, the other is sent empty.
            If startdate.Length = 0 And enddate.Length = 0 Then
                startdate = DateTime.Now.AddDays(-6).ToString("yyyy-MM-dd")
                enddate = DateTime.Now.AddDays(1).ToString("yyyy-MM-dd")
            End If
            ' The current timestamp is captured once, before the request is built, and sent as
            ' end_time.
            Dim strNowTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
            Dim objEDI As New AWSysPrevlige.SysEDIOpMain
            objEDI.SetService(G_objService)

            Dim writer As New StringWriter
            Dim jWriter = New JsonTextWriter(writer)

            Dim strTaxNO = ""
            Dim rsTemp As ADODB.Recordset
            rsTemp = G_objService.DB_ExecSelectSQL("select TaxCode from MTObject where ObjectNo=0791", False)
            If Not rsTemp.EOF Then
                strTaxNO = G_objService.SB_MyTrim(rsTemp.Fields("TaxCode").Value)
            End If
            ' The query body is a single flat object with no "data" wrapper and no invoice lookup.
            jWriter.WriteStartObject()

            jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("tax_no"))
            jWriter.WriteValue(strTaxNO)
            jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("start_time"))
            ' start_time and billing_date_start both carry startdate, in the yyyy-MM-dd form the
            ' defaults produce.
            jWriter.WriteValue(startdate)
            jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("end_time"))
            ' end_time is always the current timestamp, whatever enddate is. enddate bounds only
            ' billing_date_end.
            jWriter.WriteValue(strNowTime)
            jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("billing_date_start"))
            jWriter.WriteValue(startdate)
            jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("billing_date_end"))
            jWriter.WriteValue(enddate)
            jWriter.WritePropertyName(modEDICommon.SubMakeOutKeyWord("invoice_type"))
            ' invoice_type is sent empty, so the query is not limited by type.
            jWriter.WriteValue("")

            jWriter.WriteEndObject()
            jWriter.Flush()
            Dim postContent = writer.GetStringBuilder().ToString()

            oResult.OK = True
            oResult.DataContent = postContent
            ' MainID −1 and an empty MainKey mark that this result is not tied to one invoice.
            oResult.MainID = -1
            oResult.MainKey = ""
            Dim oHTTPGuid As Guid = Guid.NewGuid
            Dim oResultHTTP As New EDIResult
            ' As in the other calls, the URL gets a fresh Guid suffix, and the same URL is logged.
            Dim blnResult As Boolean = modHTTP.SubBaiwangHTTPPost(oEDIOpType.MTSendURL & oHTTPGuid.ToString, postContent, oResultHTTP)

            If blnResult = True Then
                Dim result As Object

                ' A response body that is not valid JSON throws here, and the exception reaches
                ' the caller.
                result = JsonConvert.DeserializeObject(oResultHTTP.DataContent)
                Dim request_id As String = result("request_id")
                Dim IS_success As Boolean = result("success")
                Dim return_message As String = Replace(result(modEDICommon.SubMakeInKeyWord("message")).ToString, vbCrLf, "")
                Dim return_model As String = result(modEDICommon.SubMakeInKeyWord("model")).ToString
                ' Here the service's success flag decides, not the length of the model.
                If IS_success Then
                    Dim modeleinvoice_list As JArray
                    '返回的是发票列表
                    modeleinvoice_list = JsonConvert.DeserializeObject(return_model)("invoice_list")

                    For Each item As JToken In modeleinvoice_list
                        ' check_code is the duplicate key, falling back to invoice_number when the
                        ' service omits it. The same value is stored as CheckCode, so a later run
                        ' over an overlapping range skips invoices already imported.
                        Dim check_number As String = ""
                        If item("check_code") IsNot Nothing Then
                            check_number = item("check_code")
                        Else
                            check_number = item("invoice_number")
                        End If
                        Dim strsqlcheck As String = "Select SupInvoiceID,CheckCode From SvcInvoiceSupplierTB Where CheckCode='" & Replace(check_number, "'", "''") & "'"
                        Dim rs As DataTable
                        ' The check returns a DataTable, and only its row count matters here.
                        rs = G_objService.DB_ExecSelectSQLTable(strsqlcheck, False)
                        ' Only check codes not yet stored create a record. A stored invoice is
                        ' never updated, even if a later query reports a different state.
                        If rs.Rows.Count = 0 Then
                            Dim objEDIService As New AWFinMain.SvcInvoiceSupplierTB
                            objEDIService.SetService(G_objService)
                            ' invoice_code is optional in the response, and a missing value is
                            ' stored as an empty string.
                            If item("invoice_code") IsNot Nothing Then
                                objEDIService.SupInvoiceCode = item("invoice_code")
                            Else
                                objEDIService.SupInvoiceCode = ""
                            End If
                            ' AccountCode always takes invoice_number, even when check_code serves
                            ' as the duplicate key.
                            objEDIService.AccountCode = item("invoice_number")
                            objEDIService.CheckCode = check_number
                            ' The service's two-digit type code is stored as a display name.
                            ' Unknown codes are stored as an empty string.
                            objEDIService.InvoiceType = GetInvoiceTypeName(item("invoice_type"))
                            ' billing_date is parsed with the current culture's rules. Text that
                            ' does not parse throws, and the exception reaches the caller.
                            objEDIService.InvoiceDate = DateTime.Parse(item("billing_date"))
                            ' The deduction result and state are converted to Int32, and the three
                            ' amounts to Double, straight from the JSON values.
                            objEDIService.InvoiceDeduResult = Convert.ToInt32(item("inv_dedu_result"))
                            objEDIService.SalesTaxNo = item("sales_tax_no")
                            objEDIService.SalesName = item("sales_name")
                            objEDIService.SalesBank = item("sales_bank")
                            objEDIService.SalesAddress = item("sales_address_phone")
                            ' AmountTax, TotalTax and TotalAmount come from amount_tax, total_tax
                            ' and total_amount respectively.
                            objEDIService.AmountTax = Convert.ToDouble(item("amount_tax"))
                            objEDIService.TotalTax = Convert.ToDouble(item("total_tax"))
                            objEDIService.TotalAmount = Convert.ToDouble(item("total_amount"))
                            objEDIService.Remarks = item("remarks")
                            objEDIService.State = Convert.ToInt32(item("state"))
                            objEDIService.SigninStatus = 0  '初始签收 0未签收 1已签收
                            Dim tax_rate As String = ""  '采用最后一行明细的税率作为进项发票的税率
                            ' Without a detail_list, tax_rate stays empty and is stored as 0%.
                            If item("detail_list") IsNot Nothing Then
                                Dim items_detail As JArray
                                items_detail = item("detail_list")
                                For Each item_detail As JToken In items_detail
                                    ' Each pass overwrites tax_rate, so after the loop only the
                                    ' last detail line's rate remains. An empty list leaves it
                                    ' empty.
                                    tax_rate = item_detail("tax_rate")
                                Next
                            End If
                            ' The rate text must match a listed value exactly. A missing detail
                            ' list or any other form, such as "0.130", is stored as 0%.
                            objEDIService.TaxRate = GetTaxRateName(tax_rate)
                            ' Each save overwrites the message, so it reflects only the last
                            ' invoice saved. When nothing new is saved, the default query-failure
                            ' text remains.
                            If objEDIService.SaveToDB = True Then
                                oResult.ErrorMessage = ""
                            Else
                                oResult.ErrorMessage = objEDIService.ErrorMessage
                            End If
                        End If
                    Next
                Else
                    ' When the service reports failure, its message replaces the default, and no
                    ' records are written.
                    oResult.ErrorMessage = return_message
                End If
                ' Query logs carry −1 as the record ID, since they are not tied to a single
                ' invoice.
                objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "查询数据成功!" & return_message, -1, -1, oResult.MainKey,
                                     postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 1)
            Else
                ' A failed post logs status 0 with the transport error, and the default
                ' query-failure text stays on oResult.
                objEDI.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "查询数据失败!" & oResultHTTP.ErrorMessage, -1, -1, oResult.MainKey,
                                     postContent, oResultHTTP.DataContent, "URL:" & oEDIOpType.MTSendURL & oHTTPGuid.ToString, 0)
            End If
            ' The return value is the HTTP outcome. A caller must check ErrorMessage to learn
            ' whether the service accepted the query.
            Return blnResult

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Maps the service's two-digit invoice type code to its Chinese name. Any code not listed
    ''' returns an empty string.
    ''' </summary>
    Public Function GetInvoiceTypeName(ByVal InvoiceType As String) As String
        ' Assigning to the function name sets the return value, so the empty string is returned
        ' unless a case below replaces it.
        GetInvoiceTypeName = ""
        ' Codes match as exact strings. "1" does not match "01" and returns an empty string.
        Select Case InvoiceType
            Case "01"
                GetInvoiceTypeName = "增值税专用发票"
            Case "03"
                GetInvoiceTypeName = "机动车销售统一发票"
            Case "04"
                GetInvoiceTypeName = "增值税普通发票"
            Case "08"
                GetInvoiceTypeName = "增值税电子专用发票"
            Case "10"
                GetInvoiceTypeName = "增值税电子普通发票"
            Case "11"
                GetInvoiceTypeName = "增值税普通发票(卷式)"
            Case "14"
                GetInvoiceTypeName = "道路通行费电子普通发票"
            Case "15"
                GetInvoiceTypeName = "二手车销售统一发票"
            Case "31"
                GetInvoiceTypeName = "数电票（增值税专用发票）"
            Case "32"
                GetInvoiceTypeName = "数电票（普通发票）"
            Case "51"
                GetInvoiceTypeName = "数电票（铁路电子客票)"
            Case "61"
                GetInvoiceTypeName = "数电票（航空运输电子客票行程单）"
            Case "83"
                GetInvoiceTypeName = "数电票（机动车销售统一发票）"
            Case "84"
                GetInvoiceTypeName = "数电票（二手车销售统一发票）"
            Case "85"
                GetInvoiceTypeName = "数电纸质发票（增值税专用发票）"
            Case "86"
                GetInvoiceTypeName = "数电纸质发票（普通发票）"
            Case "87"
                GetInvoiceTypeName = "数电纸质发票（机动车销售统一发票）"
            Case "88"
                GetInvoiceTypeName = "数电纸质发票（二手车销售统一发票）"
        End Select
    End Function
    ''' <summary>
    ''' Maps a decimal rate string such as "0.13" to a percent label such as "13%". Anything not
    ''' listed, including an empty string, returns "0%".
    ''' </summary>
    Public Function GetTaxRateName(ByVal strTaxRate As String) As String
        ' The default "0%" also covers an empty rate and any rate of zero however it is written,
        ' because none of those has its own case.
        GetTaxRateName = "0%"
        ' The rate must equal one of the listed strings character for character. "0.06" gives
        ' "6%", while "0.060" falls back to "0%".
        Select Case strTaxRate
            Case "0.06"
                GetTaxRateName = "6%"
            Case "0.09"
                GetTaxRateName = "9%"
            Case "0.13"
                GetTaxRateName = "13%"
            Case "0.03"
                GetTaxRateName = "3%"
            Case "0.05"
                GetTaxRateName = "5%"
            Case "0.01"
                GetTaxRateName = "1%"
        End Select
    End Function
End Module
