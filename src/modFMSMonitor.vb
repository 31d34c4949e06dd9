''' <summary>
''' Searches freight-forwarding order bills, meaning every bill whose OBLInnerType is not 182, 200
''' or 250, and returns them as JSON in oResult. SubGetFMS handles a filtered, paged list. It parses
''' the request JSON, checks the OpenID, and turns each non-empty filter key into an And condition
''' through SubAddFilter. It then appends a descending order and hands the query to SubPagedResult.
''' SubGetFMSItem fetches one bill by OrderBillID, with extra detail columns. Both build on
''' SubFMSSQL, whose query ends in a Where clause so conditions can be appended, and in both the
''' Boolean return matches oResult.OK.
''' </summary>
Module modFMSMonitor

    '获取FMS订单信息(货代订单:不属TMS 182、入库200、出库250的订单)
    '  Key:
    '    OpenID:        Apikey = Sign
    '    CustomerName：  客户名称
    '    OrderBillCode： 委托单编号
    '    CustomerCode:   客户订单编号
    '    FMSCode：       FMS单号（订舱单号）
    '    BLCode：        BL号
    '    StartMakingDate：开始日期
    '    EndMakingDate：  结束日期
    '    page：            当前页面
    '    pageSize：        每页的行数
    Public Function SubGetFMS(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Dim strOpenID As String = ""
        Try
            Dim objJs As JObject = JsonConvert.DeserializeObject(strEDI)  '字符串转化为json对象
            If objJs Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            ' When the key is absent, strOpenID stays "" and that empty value is what
            ' SubCheckOpenID looks up in MP_User.
            If objJs.Item(SubMakeInKeyWord("OpenID")) IsNot Nothing Then strOpenID = objJs.Item(SubMakeInKeyWord("OpenID")).ToString()
            ' SubCheckOpenID has already written the failure into oResult, so this only returns.
            If Not SubCheckOpenID(G_objService, strOpenID, oResult) Then Return False

            ' SubJsonText returns "" for a missing key, so each filter below applies only when its
            ' key was sent.
            Dim strCustomerName As String = SubJsonText(G_objService, objJs, "CustomerName")
            Dim strOrderBillCode As String = SubJsonText(G_objService, objJs, "OrderBillCode")
            Dim strCustomerCode As String = SubJsonText(G_objService, objJs, "CustomerCode")
            Dim strFMSCode As String = SubJsonText(G_objService, objJs, "FMSCode")
            Dim strBLCode As String = SubJsonText(G_objService, objJs, "BLCode")
            Dim strStartMakingDate As String = SubJsonText(G_objService, objJs, "StartMakingDate")
            Dim strEndMakingDate As String = SubJsonText(G_objService, objJs, "EndMakingDate")
            Dim lstPara As New List(Of Object)
            ' The False argument leaves out the detail columns.
            Dim strSQL As String = SubFMSSQL(False)
            ' Each value is wrapped in % for a substring match and passed as a parameter, not
            ' spliced into the SQL. If only CustomerName and BLCode are sent, the conditions
            ' become "like @p0" and "like @p1", with lstPara = {"%name%", "%bl%"}.
            If strCustomerName <> "" Then SubAddFilter(strSQL, lstPara, "ObjCustomer.ObjectNameC like @p", "%" & strCustomerName & "%")
            If strOrderBillCode <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.OrderBillCode like @p", "%" & strOrderBillCode & "%")
            If strCustomerCode <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderCustomer.CustomerCode like @p", "%" & strCustomerCode & "%")
            If strFMSCode <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.SubOrderBillCode like @p", "%" & strFMSCode & "%")
            If strBLCode <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.DRCode like @p", "%" & strBLCode & "%")
            ' Both date bounds are inclusive, and the text is passed exactly as received.
            If strStartMakingDate <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.MakingDate>=@p", strStartMakingDate)
            If strEndMakingDate <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.MakingDate<=@p", strEndMakingDate)
            ' This must come after every SubAddFilter call, because each call appends "And ..." to
            ' the end of the string.
            strSQL += vbCrLf & "Order By SvcOrderBill.OrderBillID Desc"

            Return SubPagedResult(G_objService, strSQL, lstPara, objJs, strOpenID, oResult)
        Catch ex As Exception
            oResult.OK = False
            ' MainKey is cleared here rather than set to the OpenID, unlike the other error paths.
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.FMS数据异常！" & ex.Message
            Return False
        End Try
    End Function

    '获取FMS订单信息(传入列表主键ID OrderBillID)
    Public Function SubGetFMSItem(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByVal strFlowNo As String, ByRef oResult As EDIResult) As Boolean
        Try
            If Not SubCheckOpenID(G_objService, strMyOpenID, oResult) Then Return False

            ' The single parameter means the placeholder is fixed at @p0 rather than added through
            ' SubAddFilter.
            Dim strSQL As String = SubFMSSQL(True) & vbCrLf & "	And SvcOrderBill.OrderBillID=@p0"
            ' Val reads the leading numeric part of the text, so "12abc" looks up 12 and
            ' non-numeric text looks up 0. A number too large for Long throws and ends in the
            ' Catch below.
            Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False, CLng(Val(strFlowNo)))
            ' An ID that matches no row, or whose bill has an excluded type, is reported as not
            ' found.
            If dt.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "未查询到数据！"
                Return False
            End If
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = JsonConvert.SerializeObject(dt)
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口API.FMSItem数据异常！" & ex.Message
            Return False
        End Try
    End Function

    'FMS订单的查询(bItem时加明细字段),其后可追加And条件
    Private Function SubFMSSQL(ByVal bItem As Boolean) As String
        Dim strSQL As String = ""
        strSQL += vbCrLf & "Select "
        strSQL += vbCrLf & "	SvcOrderBill.OrderBillID,"
        strSQL += vbCrLf & "	SvcOrderBill.OrderBillCode,"
        strSQL += vbCrLf & "	SvcOrderBill.SubOrderBillCode As 'FMSCode',"
        strSQL += vbCrLf & "	SvcOrderBill.DRCode As 'BLCode',"
        strSQL += vbCrLf & "	SvcOrderCustomer.CustomerCode,"
        strSQL += vbCrLf & "	ISNULL(ObjCustomer.ObjectNameC,'') As CustomerName,"
        strSQL += vbCrLf & "	SvcOrderBill.VessleName As 'VesselName',"
        strSQL += vbCrLf & "	SvcOrderBill.Voyage,"
        ' Style 23 renders dates as yyyy-mm-dd text.
        strSQL += vbCrLf & "	CONVERT(varchar(100),SvcOrderBill.ShippingDate, 23) As ShippingDate,"
        strSQL += vbCrLf & "	CONVERT(varchar(100),SvcOrderBill.MakingDate, 23) As MakingDate,"
        strSQL += vbCrLf & "	ISNULL(LoadCity.CityNameC,'') As LoadCityName,"
        strSQL += vbCrLf & "	ISNULL(DestCity.CityNameC,'') As DestCityName,"
        strSQL += vbCrLf & "	SvcOrderQuantity.QuantityCount,"
        strSQL += vbCrLf & "	SvcOrderQuantity.WeightCount,"
        strSQL += vbCrLf & "	SvcOrderQuantity.VolumnCount,"
        ' These columns each end in a comma because OverFlag follows them. OverFlag must therefore
        ' stay last and have no trailing comma.
        If bItem Then
            strSQL += vbCrLf & "	SvcOrderBill.ImExType,"
            strSQL += vbCrLf & "	SvcOrderBill.AirSeaType,"
            strSQL += vbCrLf & "	SvcOrderBill.VessleNo,"
            strSQL += vbCrLf & "	SvcOrderBill.MBLNote,"
            strSQL += vbCrLf & "	ISNULL(SvcOrderCustom.DocGetContactor,'') As 'CustomCode',"
        End If
        strSQL += vbCrLf & "	SvcOrderBill.OverFlag"
        strSQL += vbCrLf & "From "
        strSQL += vbCrLf & "	SvcOrderBill"
        ' The inner joins drop bills that lack a customer, port or quantity row. The left joins
        ' keep bills even when the custom row, customer object or cities are missing, and ISNULL
        ' turns those missing names into ''.
        strSQL += vbCrLf & "	Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID"
        strSQL += vbCrLf & "	Inner Join SvcOrderPort On SvcOrderBill.OrderPortID = SvcOrderPort.OrderPortID"
        strSQL += vbCrLf & "	Inner Join SvcOrderQuantity On SvcOrderBill.OrderQuantityID = SvcOrderQuantity.OrderQuantityID"
        strSQL += vbCrLf & "	Left Join SvcOrderCustom On SvcOrderBill.OrderCustomID = SvcOrderCustom.OrderCustomID"
        strSQL += vbCrLf & "	Left Join MTObject As ObjCustomer On SvcOrderCustomer.CustomerNo = ObjCustomer.ObjectNo"
        strSQL += vbCrLf & "	Left Join MTCity As LoadCity On SvcOrderPort.LoadCityNo = LoadCity.CityNo"
        strSQL += vbCrLf & "	Left Join MTCity As DestCity On SvcOrderPort.DestCityNo = DestCity.CityNo"
        ' The query ends here so callers can append "And" conditions directly.
        strSQL += vbCrLf & "Where SvcOrderBill.OBLInnerType Not In (182, 200, 250)"
        Return strSQL
    End Function
End Module
