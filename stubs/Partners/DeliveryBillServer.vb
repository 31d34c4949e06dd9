' Stand-in for the customer's TMS delivery-bill API (TMS.SetDeliverybill, TMS.DleDeliverybill,
' TMS.SignDeliverybill post to it with modHTTP.TMSSubHTTPData). It keeps in memory the delivery
' bills each customer token sends and answers {code, info, rows} computed from them:
'   POST /deliveryBill       {deliveryBill{deliveryNo, planDate, ...}, deliveryMxs[]{mxId, purOrdMxNo, ...}, token}
'                            keeps the bill, gives it a delivery number (when it has none) and each
'                            line a purchase-order line number -> rows{deliveryNo, deliveryMxs[]{purOrdMxNo, mxId}}
'   PUT  /deliveryBill       {deliveryNo, token} confirms a bill it holds -> rows{deliveryNo, billState}
'   POST /deliveryBill/sign  {startDate, endDate, token} -> rows[]{inStockNo, inStockDate, inStockMxList[]
'                            {deliveryNo, deliveryMx{matCode, matName, wagonNum, purOrdMxNo, mxId, signedQuantity}}}:
'                            the confirmed bills whose planned arrival (planDate) falls in the range, signed
'                            for in full (signedQuantity = the actualAmount sent).
' code 1 is done; code 0 with info is a refusal (unknown token or delivery number, a bill already
' confirmed, no lines, a bad date).
Public Class DeliveryBillServer
    Inherits PartnerServer

    ''' <summary>One delivery bill as sent, with the state the API gave it.</summary>
    Private Class DeliveryBill
        Public Token As String
        Public DeliveryNo As String
        Public PlanDate As Date
        Public BillState As Integer
        Public Lines As New List(Of JObject)
    End Class

    Private ReadOnly lstTokens As List(Of String)
    Private ReadOnly dicBills As New Dictionary(Of String, DeliveryBill)
    ''' <summary>Shared by every instance in the process, so that delivery numbers stay unique.</summary>
    Private Shared lLastNo As Integer = 0

    ''' <summary>Listens on lPort and accepts requests that carry one of the tokens.</summary>
    Public Sub New(ByVal lPort As Integer, ByVal ParamArray arrTokens() As String)
        MyBase.New(lPort)
        lstTokens = arrTokens.ToList()
    End Sub

    Protected Overrides Function Answer(ByVal strMethod As String, ByVal strPath As String, ByVal q As Specialized.NameValueCollection, ByVal strBody As String) As String
        Dim oRequest As JObject = JObject.Parse(strBody)
        Dim strToken As String = CStr(oRequest("token"))
        If String.IsNullOrEmpty(strToken) OrElse Not lstTokens.Contains(strToken) Then Return Refuse("token无效: " & strToken)
        Select Case strMethod & " " & strPath.TrimEnd("/"c).ToLowerInvariant()
            Case "POST /deliverybill"
                Return SetBill(strToken, oRequest)
            Case "PUT /deliverybill"
                Return ConfirmBill(strToken, CStr(oRequest("deliveryNo")))
            Case "POST /deliverybill/sign"
                Return Signed(strToken, CStr(oRequest("startDate")), CStr(oRequest("endDate")))
        End Select
        Throw New InvalidOperationException("no such request: " & strMethod & " " & strPath)
    End Function

    Private Shared Function Refuse(ByVal strInfo As String) As String
        Return New JObject From {{"code", 0}, {"info", strInfo}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function Done(ByVal oRows As JToken) As String
        Return New JObject From {{"code", 1}, {"info", ""}, {"rows", oRows}}.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>Keeps a new bill, or replaces the lines of one not yet confirmed; numbers the lines.</summary>
    Private Function SetBill(ByVal strToken As String, ByVal oRequest As JObject) As String
        Dim oHead As JObject = TryCast(oRequest("deliveryBill"), JObject)
        Dim arrLines As JArray = TryCast(oRequest("deliveryMxs"), JArray)
        If oHead Is Nothing Then Return Refuse("deliveryBill不能为空")
        If arrLines Is Nothing OrElse arrLines.Count = 0 Then Return Refuse("deliveryMxs不能为空")
        Dim strNo As String = CStr(oHead("deliveryNo"))
        Dim oBill As DeliveryBill = Nothing
        If String.IsNullOrEmpty(strNo) Then
            lLastNo += 1
            strNo = "DN" & Format(Now, "yyyyMMddHHmmss") & lLastNo.ToString("000")
        ElseIf dicBills.TryGetValue(strNo, oBill) Then
            If oBill.Token <> strToken Then Return Refuse("运单号不存在: " & strNo)
            If oBill.BillState = 1 Then Return Refuse("运单已确认，不能修改: " & strNo)
        End If
        Dim dPlan As Date
        Date.TryParse(CStr(oHead("planDate")), dPlan)
        Dim oNew As New DeliveryBill With {.Token = strToken, .DeliveryNo = strNo, .PlanDate = dPlan}
        For Each oLine As JObject In arrLines
            If String.IsNullOrEmpty(CStr(oLine("purOrdMxNo"))) AndAlso oBill IsNot Nothing Then
                ' A line sent again keeps the number it was given.
                Dim oOld As JObject = oBill.Lines.FirstOrDefault(Function(o) CStr(o("mxId")) = CStr(oLine("mxId")))
                If oOld IsNot Nothing Then oLine("purOrdMxNo") = oOld("purOrdMxNo")
            End If
        Next
        ' New lines are numbered 10, 20, ... after the highest number the bill has.
        Dim lNext As Integer = (arrLines.Select(Function(o) CInt(Val(CStr(o("purOrdMxNo"))))).Max() \ 10 + 1) * 10
        Dim arrAnswer As New JArray
        For Each oLine As JObject In arrLines
            If String.IsNullOrEmpty(CStr(oLine("purOrdMxNo"))) Then
                oLine("purOrdMxNo") = lNext.ToString()
                lNext += 10
            End If
            oNew.Lines.Add(oLine)
            arrAnswer.Add(New JObject From {{"purOrdMxNo", oLine("purOrdMxNo")}, {"mxId", oLine("mxId")}})
        Next
        dicBills(strNo) = oNew
        Return Done(New JObject From {{"deliveryNo", strNo}, {"deliveryMxs", arrAnswer}})
    End Function

    ''' <summary>Confirms a bill the token sent before.</summary>
    Private Function ConfirmBill(ByVal strToken As String, ByVal strNo As String) As String
        Dim oBill As DeliveryBill = Nothing
        If String.IsNullOrEmpty(strNo) OrElse Not dicBills.TryGetValue(strNo, oBill) OrElse oBill.Token <> strToken Then Return Refuse("运单号不存在: " & strNo)
        oBill.BillState = 1
        Return Done(New JObject From {{"deliveryNo", strNo}, {"billState", 1}})
    End Function

    ''' <summary>The confirmed bills of the token planned to arrive from strStart to strEnd (a date alone runs to its day's end).</summary>
    Private Function Signed(ByVal strToken As String, ByVal strStart As String, ByVal strEnd As String) As String
        Dim dStart, dEnd As Date
        If Not Date.TryParse(strStart, dStart) OrElse Not Date.TryParse(strEnd, dEnd) Then Return Refuse("日期格式不正确: " & strStart & " - " & strEnd)
        If dEnd.TimeOfDay = TimeSpan.Zero Then dEnd = dEnd.AddDays(1).AddSeconds(-1)
        Dim arrRows As New JArray
        For Each oBill As DeliveryBill In dicBills.Values.Where(Function(b) b.Token = strToken AndAlso b.BillState = 1 AndAlso b.PlanDate >= dStart AndAlso b.PlanDate <= dEnd).OrderBy(Function(b) b.PlanDate)
            Dim arrItems As New JArray
            For Each oLine As JObject In oBill.Lines
                arrItems.Add(New JObject From {{"deliveryNo", oBill.DeliveryNo}, {"deliveryMx", New JObject From {
                    {"matCode", oLine("matCode")}, {"matName", oLine("matName")}, {"wagonNum", oLine("wagonNum")},
                    {"purOrdMxNo", oLine("purOrdMxNo")}, {"mxId", oLine("mxId")}, {"signedQuantity", oLine("actualAmount")}}}})
            Next
            arrRows.Add(New JObject From {{"inStockNo", "RK" & oBill.DeliveryNo}, {"inStockDate", Format(oBill.PlanDate, "yyyy-MM-dd HH:mm:ss")}, {"inStockMxList", arrItems}})
        Next
        Return Done(arrRows)
    End Function
End Class
