' Stand-in for the e-invoicing platform, which cannot be had here. The path names the method (the
' request id the code appends to MTSendURL comes as the query string); the body is the JSON the code
' posts. It keeps what it is sent -- the invoices it issues, the red confirmations, the invoice bodies
' pushed to it -- and answers from that with request_id, success, message and model, in the shape
' modBaiWang reads. A request it cannot take is refused: success false, its reason in message, model null.
' GET /file/<number>.<pdf|ofd|xml> gives the held invoice, GET /ZT.PushInvoice the bodies pushed.
Public Class EInvoicePlatform
    Inherits PartnerServer

    Private ReadOnly strBaseURL As String
    ''' <summary>Issued invoices by einvoice_no: the request's data plus number, date and seller.</summary>
    Private ReadOnly dicInvoices As New Dictionary(Of String, JObject)
    ''' <summary>Red confirmations by red_confirm_no.</summary>
    Private ReadOnly dicConfirms As New Dictionary(Of String, JObject)
    ''' <summary>Taxpayer names by tax number, as the requests name them.</summary>
    Private ReadOnly dicNames As New Dictionary(Of String, String)
    Private ReadOnly lstPushed As New JArray
    Private lCounter As Integer

    Public Sub New(ByVal lPort As Integer)
        MyBase.New(lPort)
        strBaseURL = "http://127.0.0.1:" & lPort
    End Sub

    Protected Overrides Function Answer(ByVal strMethod As String, ByVal strPath As String, ByVal q As Specialized.NameValueCollection, ByVal strBody As String) As String
        Dim strName As String = strPath.Trim("/"c)
        If strMethod = "GET" Then Return GetHeld(strName)
        Dim o As JObject
        Try
            ' ZT.PushInvoice posts "data_content=<json>".
            o = JObject.Parse(Text.RegularExpressions.Regex.Replace(strBody, "^\w+=", ""))
        Catch ex As Newtonsoft.Json.JsonException
            Return Refuse(q, "body is not a JSON object: " & ex.Message)
        End Try
        Select Case strName
            Case "baiwang.output.invoice.issue" : Return Issue(q, o)
            Case "baiwang.output.format.create" : Return FormatCreate(q, o)
            Case "baiwang.output.redinvoice.add" : Return RedInvoiceAdd(q, o)
            Case "baiwang.input.invoice.queryinvoicepool" : Return QueryInvoicePool(q, o)
            Case "ZT.PushInvoice" : Return PushInvoice(q, o)
        End Select
        Return Refuse(q, "unknown method " & strName)
    End Function

    Private Shared Function Reply(ByVal q As Specialized.NameValueCollection, ByVal oModel As JToken) As String
        Return New JObject From {{"request_id", q("request_id")}, {"success", True}, {"message", "success"}, {"model", oModel}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function Refuse(ByVal q As Specialized.NameValueCollection, ByVal strMessage As String) As String
        Return New JObject From {{"request_id", q("request_id")}, {"success", False}, {"message", strMessage}, {"model", JValue.CreateNull()}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function Num(ByVal v As JToken) As Decimal
        Dim d As Decimal
        Decimal.TryParse(If(v Is Nothing, "", v.ToString()), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
        Return d
    End Function

    Private Sub Learn(ByVal v As JToken, ByVal vName As JToken)
        If CStr(v) <> "" AndAlso CStr(vName) <> "" Then dicNames(CStr(v)) = CStr(vName)
    End Sub

    ''' <summary>A 20-digit number: time of issue and a counter, so numbers stay unique across restarts.</summary>
    Private Function NewNumber() As String
        lCounter += 1
        Return Now.ToString("yyMMddHHmmssfff") & (lCounter Mod 100000).ToString("D5")
    End Function

    ''' <summary>Issues a blue invoice (invoice_type 0) or, against a held red confirmation, a red one (1).</summary>
    Private Function Issue(ByVal q As Specialized.NameValueCollection, ByVal o As JObject) As String
        Dim d As JObject = TryCast(o("data"), JObject)
        If d Is Nothing Then Return Refuse(q, "data is missing")
        If CStr(o("tax_no")) = "" Then Return Refuse(q, "tax_no is empty: the seller is not known")
        Dim arrLines As JArray = TryCast(d("invoice_details_list"), JArray)
        If arrLines Is Nothing OrElse arrLines.Count = 0 Then Return Refuse(q, "invoice_details_list is empty")
        Dim decLines As Decimal = arrLines.Sum(Function(l) Num(l("goods_total_price")))
        If Math.Abs(decLines - Num(d("invoice_total_price_tax"))) > 0.01D Then
            Return Refuse(q, "invoice_total_price_tax " & CStr(d("invoice_total_price_tax")) & " differs from the lines' total " & decLines)
        End If
        Dim strSerial As String = CStr(d("serial_no"))
        Dim oSame As JObject = dicInvoices.Values.FirstOrDefault(Function(i) CStr(i("tax_no")) = CStr(o("tax_no")) AndAlso CStr(i("serial_no")) = strSerial)
        If strSerial <> "" AndAlso oSame IsNot Nothing Then Return Refuse(q, "serial_no " & strSerial & " was issued as " & CStr(oSame("einvoice_no")))
        Dim oConfirm As JObject = Nothing
        If CStr(d("invoice_type")) = "1" Then
            If Not dicConfirms.TryGetValue(If(CStr(d("red_info_no")), ""), oConfirm) OrElse CStr(oConfirm("red_confirm_uuid")) <> CStr(d("red_confirm_uuid")) Then
                Return Refuse(q, "red confirmation " & CStr(d("red_info_no")) & " is not known")
            End If
            If CStr(oConfirm("original_invoice_no")) <> CStr(d("original_einvoice_no")) Then Return Refuse(q, "red confirmation " & CStr(d("red_info_no")) & " is for invoice " & CStr(oConfirm("original_invoice_no")))
            If CStr(oConfirm("red_invoice_no")) <> "" Then Return Refuse(q, "red confirmation " & CStr(d("red_info_no")) & " was issued as " & CStr(oConfirm("red_invoice_no")))
        End If
        Dim oInvoice As JObject = CType(d.DeepClone(), JObject)
        oInvoice("tax_no") = CStr(o("tax_no"))
        oInvoice("einvoice_no") = NewNumber()
        oInvoice("invoice_date") = Now.ToString("yyyyMMddHHmmss")
        dicInvoices(CStr(oInvoice("einvoice_no"))) = oInvoice
        If oConfirm IsNot Nothing Then
            oConfirm("red_invoice_no") = oInvoice("einvoice_no")
            oConfirm("confirm_state") = "04"
        End If
        Learn(d("buyer_tax_no"), d("buyer_name"))
        Dim oIssued As New JObject From {{"serial_no", strSerial}, {"einvoice_no", oInvoice("einvoice_no")}, {"invoice_date", oInvoice("invoice_date")}}
        Return Reply(q, New JObject From {{"success", New JArray(oIssued)}, {"fail", New JArray()}})
    End Function

    ''' <summary>The addresses of the layout files of a held invoice.</summary>
    Private Function FormatCreate(ByVal q As Specialized.NameValueCollection, ByVal o As JObject) As String
        Dim d As JObject = TryCast(o("data"), JObject)
        If d Is Nothing Then Return Refuse(q, "data is missing")
        Dim oInvoice As JObject = Nothing
        If Not dicInvoices.TryGetValue(If(CStr(d("einvoice_no")), ""), oInvoice) OrElse CStr(oInvoice("tax_no")) <> CStr(o("tax_no")) Then
            Return Refuse(q, "einvoice_no '" & CStr(d("einvoice_no")) & "' was not issued for tax_no " & CStr(o("tax_no")))
        End If
        Dim strFile As String = strBaseURL & "/file/" & CStr(oInvoice("einvoice_no"))
        Dim oMap As New JObject From {{"pdf_url", strFile & ".pdf"}, {"ofd_url", strFile & ".ofd"}, {"xml_url", strFile & ".xml"}}
        Return Reply(q, New JObject From {{"einvoice_no", oInvoice("einvoice_no")}, {"e_invoice_url", strFile & ".pdf"}, {"url_map", oMap}})
    End Function

    ''' <summary>A red confirmation for a held blue invoice of the same seller, for at most its amount.</summary>
    Private Function RedInvoiceAdd(ByVal q As Specialized.NameValueCollection, ByVal o As JObject) As String
        Dim oOriginal As JObject = Nothing
        If Not dicInvoices.TryGetValue(If(CStr(o("original_invoice_no")), ""), oOriginal) OrElse CStr(oOriginal("tax_no")) <> CStr(o("tax_no")) OrElse CStr(oOriginal("invoice_type")) <> "0" Then
            Return Refuse(q, "blue invoice '" & CStr(o("original_invoice_no")) & "' was not issued for tax_no " & CStr(o("tax_no")))
        End If
        If Math.Abs(Num(o("invoice_total_price"))) > Num(oOriginal("invoice_total_price")) + 0.01D Then
            Return Refuse(q, "red amount " & CStr(o("invoice_total_price")) & " exceeds the blue invoice's " & CStr(oOriginal("invoice_total_price")))
        End If
        Learn(o("seller_tax_no"), o("seller_tax_name"))
        Learn(o("buyer_tax_no"), o("buyer_tax_name"))
        ' The seller enters it, so no confirmation by the buyer is needed (01). auto_issue_switch is
        ' "N": the red invoice is issued by a later issue request, hence no red_invoice_no yet.
        Dim oConfirm As New JObject From {{"red_confirm_no", NewNumber()}, {"red_confirm_serial_no", o("red_confirm_serial_no")},
            {"red_confirm_uuid", Guid.NewGuid().ToString("N")}, {"confirm_state", "01"}, {"red_invoice_no", ""},
            {"original_invoice_no", o("original_invoice_no")}}
        dicConfirms(CStr(oConfirm("red_confirm_no"))) = oConfirm
        Return Reply(q, New JArray(oConfirm))
    End Function

    ''' <summary>The held invoices issued to tax_no with a billing date in the range.</summary>
    Private Function QueryInvoicePool(ByVal q As Specialized.NameValueCollection, ByVal o As JObject) As String
        Dim dStart, dEnd As Date
        If CStr(o("tax_no")) = "" Then Return Refuse(q, "tax_no is empty")
        If Not Date.TryParse(CStr(o("billing_date_start")), dStart) OrElse Not Date.TryParse(CStr(o("billing_date_end")), dEnd) Then
            Return Refuse(q, "billing_date_start and billing_date_end must be dates")
        End If
        Dim arrList As New JArray
        For Each i As JObject In dicInvoices.Values
            Dim dBilling As Date = Date.ParseExact(CStr(i("invoice_date")), "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
            If CStr(i("buyer_tax_no")) <> CStr(o("tax_no")) OrElse dBilling.Date < dStart.Date OrElse dBilling.Date > dEnd.Date Then Continue For
            Dim strSeller As String = ""
            dicNames.TryGetValue(CStr(i("tax_no")), strSeller)
            arrList.Add(New JObject From {{"invoice_code", ""}, {"invoice_number", i("einvoice_no")},
                {"invoice_type", If(CStr(i("invoice_type_code")) = "01", "31", "32")}, {"billing_date", dBilling.ToString("yyyy-MM-dd HH:mm:ss")},
                {"inv_dedu_result", "0"}, {"sales_tax_no", i("tax_no")}, {"sales_name", If(strSeller, "")}, {"sales_bank", ""},
                {"sales_address_phone", ""}, {"amount_tax", Num(i("invoice_total_price"))}, {"total_tax", Num(i("invoice_total_tax"))},
                {"total_amount", Num(i("invoice_total_price_tax"))}, {"remarks", i("remarks")}, {"state", If(CStr(i("invoice_type")) = "1", "1", "0")},
                {"detail_list", New JArray(i("invoice_details_list").Select(Function(l) New JObject From {{"goods_name", l("goods_name")}, {"tax_rate", l("goods_tax_rate")}}))}})
        Next
        Return Reply(q, New JObject From {{"total", arrList.Count}, {"invoice_list", arrList}})
    End Function

    ''' <summary>Keeps an invoice body pushed to it, which must name its source order.</summary>
    Private Function PushInvoice(ByVal q As Specialized.NameValueCollection, ByVal o As JObject) As String
        If CStr(o("sourceOrder")) = "" Then Return Refuse(q, "sourceOrder is empty")
        lstPushed.Add(o)
        Return Reply(q, New JObject From {{"sourceOrder", o("sourceOrder")}, {"received", lstPushed.Count}, {"invoiceHeader", o("invoiceHeader")}})
    End Function

    ''' <summary>GET: a held invoice by file name, or the bodies pushed.</summary>
    Private Function GetHeld(ByVal strName As String) As String
        If strName = "ZT.PushInvoice" Then Return lstPushed.ToString()
        Dim oInvoice As JObject = Nothing
        If strName.StartsWith("file/") AndAlso dicInvoices.TryGetValue(IO.Path.GetFileNameWithoutExtension(strName), oInvoice) Then Return oInvoice.ToString()
        Return Refuse(New Specialized.NameValueCollection, "not found: " & strName)
    End Function
End Class
