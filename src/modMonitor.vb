Module modMonitor

    '获取用户关联的客户(MTAssociateUser)
    '  Key:
    '    OpenID:        Apikey = Sign (不传时取MainKey)
    '    CustomerName：  客户名称
    '    page：            当前页面
    '    pageSize：        每页的行数
    Public Function SubGetMonitor(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try
            Dim objJs As JObject = JsonConvert.DeserializeObject(strEDI)  '字符串转化为json对象
            If objJs Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            ' An OpenID key in the JSON takes precedence over the argument; otherwise the passed
            ' value is used.
            If objJs.Item(SubMakeInKeyWord("OpenID")) IsNot Nothing Then strMyOpenID = objJs.Item(SubMakeInKeyWord("OpenID")).ToString()
            ' The argument may be Nothing, so it is made "" before the lookup and before being
            ' stored in MainKey.
            If strMyOpenID Is Nothing Then strMyOpenID = ""
            If Not SubCheckOpenID(G_objService, strMyOpenID, oResult) Then Return False

            Dim strCustomerName As String = SubJsonText(G_objService, objJs, "CustomerName")
            Dim lstPara As New List(Of Object)
            Dim strSQL As String = ""
            strSQL += vbCrLf & "Select "
            strSQL += vbCrLf & "	MTObject.ObjectNo,"
            strSQL += vbCrLf & "	MTObject.ObjectNameC,"
            strSQL += vbCrLf & "	MTObject.CheckCode"
            strSQL += vbCrLf & "From "
            strSQL += vbCrLf & "	MTObject"
            ' The text from MakeUserAttSQL is spliced into the query rather than parameterised.
            ' Only objects whose ObjectNo appears in its CustomerNo column remain.
            strSQL += vbCrLf & "Where MTObject.ObjectNo In (Select CustomerNo From (" & MakeUserAttSQL(strMyOpenID) & ") As UserAtt)"
            ' lstPara is still empty here, so this filter becomes @p0.
            If strCustomerName <> "" Then SubAddFilter(strSQL, lstPara, "MTObject.ObjectNameC like @p", "%" & strCustomerName & "%")
            strSQL += vbCrLf & "Order By MTObject.ObjectNo"

            Return SubPagedResult(G_objService, strSQL, lstPara, objJs, strMyOpenID, oResult)
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口API.GetMonitor数据异常！" & ex.Message
            Return False
        End Try
    End Function

    '获取关联客户的订单(FlowNo为客户编号,须是用户关联的客户)
    '  Key:
    '    OpenID:        Apikey = Sign (不传时取MainKey)
    '    OBLInnerType：  业务类型(182 TMS,200 入库,250 出库)
    '    OrderBillCode： 委托单编号
    '    StartMakingDate：开始日期
    '    EndMakingDate：  结束日期
    '    page：            当前页面
    '    pageSize：        每页的行数
    Public Function SubGetMonitorObject(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByVal strFlowNo As String, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try
            Dim objJs As JObject = JsonConvert.DeserializeObject(strEDI)  '字符串转化为json对象
            If objJs Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            If objJs.Item(SubMakeInKeyWord("OpenID")) IsNot Nothing Then strMyOpenID = objJs.Item(SubMakeInKeyWord("OpenID")).ToString()
            If strMyOpenID Is Nothing Then strMyOpenID = ""
            If Not SubCheckOpenID(G_objService, strMyOpenID, oResult) Then Return False

            Dim strOBLInnerType As String = SubJsonText(G_objService, objJs, "OBLInnerType")
            Dim strOrderBillCode As String = SubJsonText(G_objService, objJs, "OrderBillCode")
            Dim strStartMakingDate As String = SubJsonText(G_objService, objJs, "StartMakingDate")
            Dim strEndMakingDate As String = SubJsonText(G_objService, objJs, "EndMakingDate")
            ' FlowNo is seeded first so that it owns @p0, which the condition below uses. Later
            ' filters therefore start at @p1. For example, sending OBLInnerType and OrderBillCode
            ' yields @p1 as an Integer and @p2 as "%code%".
            Dim lstPara As New List(Of Object) From {G_objService.SB_MyTrim(strFlowNo)}
            Dim strSQL As String = ""
            strSQL += vbCrLf & "Select "
            strSQL += vbCrLf & "	SvcOrderBill.OrderBillID,"
            strSQL += vbCrLf & "	SvcOrderBill.OBLInnerType,"
            strSQL += vbCrLf & "	SvcOrderBill.OrderBillCode,"
            strSQL += vbCrLf & "	SvcOrderBill.SubOrderBillCode,"
            strSQL += vbCrLf & "	SvcOrderCustomer.CustomerCode,"
            strSQL += vbCrLf & "	CONVERT(varchar(100),SvcOrderBill.MakingDate, 23) As MakingDate,"
            ' The status column is NULL when no SysConst row in list 8000001 matches the bill's
            ' status value.
            strSQL += vbCrLf & "	(select Language0 from SysConst where ListIdx=8000001 and ConstValue=SvcOrderBill.StatusOrderBillType) as 'status',"
            strSQL += vbCrLf & "	SvcOrderBill.MBLCloseFlag,"
            strSQL += vbCrLf & "	SvcOrderBill.OverFlag"
            strSQL += vbCrLf & "From "
            strSQL += vbCrLf & "	SvcOrderBill"
            strSQL += vbCrLf & "	Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID"
            ' Both conditions must hold. A FlowNo that is not among the user's customers gives an
            ' empty page rather than an error.
            strSQL += vbCrLf & "Where SvcOrderCustomer.CustomerNo In (Select CustomerNo From (" & MakeUserAttSQL(strMyOpenID) & ") As UserAtt)"
            strSQL += vbCrLf & "	And SvcOrderCustomer.CustomerNo=@p0"
            ' The type is compared as an Integer, not with like, so only an exact type matches.
            If strOBLInnerType <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.OBLInnerType=@p", CInt(G_objService.SB_MyVal(strOBLInnerType)))
            If strOrderBillCode <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.OrderBillCode like @p", "%" & strOrderBillCode & "%")
            If strStartMakingDate <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.MakingDate>=@p", strStartMakingDate)
            If strEndMakingDate <> "" Then SubAddFilter(strSQL, lstPara, "SvcOrderBill.MakingDate<=@p", strEndMakingDate)
            strSQL += vbCrLf & "Order By SvcOrderBill.OrderBillID Desc"

            Return SubPagedResult(G_objService, strSQL, lstPara, objJs, strMyOpenID, oResult)
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口API.GetMonitorObject数据异常！" & ex.Message
            Return False
        End Try
    End Function

    '校验OpenID(MP_User),未找到时写入错误
    Friend Function SubCheckOpenID(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByRef oResult As EDIResult) As Boolean
        ' Only the existence of a row matters; the columns are not read.
        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable("Select * From MP_User Where Openid=@p0", False, strMyOpenID)
        If dt.Rows.Count > 0 Then Return True
        oResult.OK = False
        oResult.MainKey = strMyOpenID
        oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
        Return False
    End Function

    'Json中一个键的文本(不存在时为空)
    Friend Function SubJsonText(ByVal G_objService As AWSysBase.SysServer, ByVal objJs As JObject, ByVal strKey As String) As String
        ' The actual lookup key comes from SubMakeInKeyWord, so callers pass the plain name.
        Dim oJSONToken As JToken = objJs.Item(SubMakeInKeyWord(strKey))
        ' Callers treat "" as "not sent", which is why a missing key never adds a filter.
        If oJSONToken Is Nothing Then Return ""
        Return G_objService.SB_MyTrim(oJSONToken.ToString())
    End Function

    Friend Function SubJsonInt(ByVal G_objService As AWSysBase.SysServer, ByVal objJs As JObject, ByVal strKey As String) As Integer
        Return CInt(G_objService.SB_MyVal(SubJsonText(G_objService, objJs, strKey)))
    End Function

    '分页查询(page,pageSize)的结果写入oResult
    Friend Function SubPagedResult(ByVal G_objService As AWSysBase.SysServer, ByVal strSQL As String, ByVal lstPara As List(Of Object), ByVal objJs As JObject, ByVal strMyOpenID As String, ByRef oResult As EDIResult) As Boolean
        ' The query has no paging clause, so the full result is loaded first. GetPagedTable then
        ' takes the page using the page and pageSize keys.
        Dim dt As DataTable = GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False, lstPara.ToArray()), SubJsonInt(G_objService, objJs, "page"), SubJsonInt(G_objService, objJs, "pageSize"))
        oResult.OK = True
        oResult.MainKey = strMyOpenID
        ' Newtonsoft serialises a DataTable as a JSON array with one object per row.
        oResult.DataContent = JsonConvert.SerializeObject(dt)
        ' Nothing is caught here; any exception reaches the caller's Catch, which sets its own
        ' message.
        oResult.MainID = 1
        Return True
    End Function

    '追加一个条件,其中的@p为下一个参数
    Friend Sub SubAddFilter(ByRef strSQL As String, ByVal lstPara As List(Of Object), ByVal strCondition As String, ByVal vValue As Object)
        ' Every "@p" in the condition gets the current count. The Replace must therefore happen
        ' before the Add: with one value already in the list, "x=@p" becomes "x=@p1" and the new
        ' value sits at index 1. Conditions must contain only the bare @p.
        strSQL += vbCrLf & "	And " & strCondition.Replace("@p", "@p" & lstPara.Count)
        lstPara.Add(vValue)
    End Sub
End Module
