' Moves car-bill events between the local truck tables and the ZT records as EDI steps. The arrive
' push reads a loaded car bill's inbound stock items and writes them as a JSON object holding a
' TrkStockItem array. It posts that JSON over HTTP and, if the post succeeds, logs and refreshes
' every order on the car bill. The arrive receive reads such an array back, books each row into
' stock against a matching transport item, and then copies the HS car bill and order statuses onto
' the ZT records. The sign push copies the local car bill status to the ZT car bill and refreshes
' its orders. The departure receive stores the status and stowage fields from a JSON object on the
' car bill it names.
Imports AWSysBase
Imports AWSvcBase
Imports AWUserBase
Imports AWFinBase

Imports AWFMSBase
Imports AWFMSMainBase
Imports AWFMSMain

Imports AWSvcMain

Imports AWWMSMainBase

Imports AWTruckBase
Imports AWTruckMain

Imports Newtonsoft.Json

Partial Module ModTMSCarBill

    '推送『到站(A)』
    Public Function SubEDI_TMSToZTCarBillArrivePush(ByVal strMethod As String, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String,
                                            ByVal lMyInCarBillID As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean

        '功能：接口收发 EDI 操作链表主要存放在此

        Dim oEDIMain As New AWSysPrevlige.SysEDIOpMain
        ' oEDIMain is used only after the HTTP post, to record its outcome through MakeEDIResult.
        oEDIMain.SetService(G_objService)

        '信息体及分项对象
        Dim oMainInfo As New AWTruckMain.TrkCarBill
        oMainInfo.SetService(G_objService)

        ' The JSON is built by hand in a string buffer. The object and the TrkStockItem array
        ' opened here are closed only inside the rows > 0 branch, so when no rows are found no
        ' text is produced and nothing is posted.
        Dim JSONString As New System.IO.StringWriter()
        Dim JSON As New JsonTextWriter(JSONString)
        JSON.WriteStartObject()
        JSON.WritePropertyName("TrkStockItem")
        JSON.WriteStartArray()

        Dim strSqlPara As String = ""
        Dim dtSelect As DataTable = Nothing

        ' A failed load is the only path that returns False. Once the car bill loads, the method
        ' returns True whether or not rows were found or the post succeeded, so callers must read
        ' oResult and the EDI result record for the real outcome.
        If oMainInfo.LoadFromDB(lMyInCarBillID) Then
            '//读取对照信息，可以直接从明细表里整合

            '原始数据取值顺序为：
            '第一优先：内部表格     --这是核心基础信息
            '第二优先：外部参考表格 --这是补充附加信息
            '第三优先：脚本描述文件，从全局基础参数库中开辟参数，定死业务接口中的基数              
            strSqlPara = ""
            ' Selects this car bill's inbound stock items: stock details with StockDtlInOutType 0
            ' and stock items with StockItemOutWT 0, whose stock belongs to the same order bill as
            ' the transport bill, limited to orders of customer 0791. The selected column names
            ' become the JSON keys below, and the receive method looks up the same keys.
            strSqlPara += vbCrLf + "Select"
            strSqlPara += vbCrLf + "	TrkCarBill.CarBillFlowNo"
            strSqlPara += vbCrLf + "	,SvcOrderBill.SubOrderBillCode"
            strSqlPara += vbCrLf + "	,TrkStock.StockSiteNo"
            strSqlPara += vbCrLf + "	,TrkStock.StockSiteType"
            strSqlPara += vbCrLf + "	,TrkStockItem.TrkStockItemID"
            strSqlPara += vbCrLf + "	,TrkStockItem.StockItemInQty"
            strSqlPara += vbCrLf + "	,TrkStockItem.StockItemInWT"
            strSqlPara += vbCrLf + "	,TrkStockItem.StockItemInVol"
            strSqlPara += vbCrLf + "	,TrkStockItem.StockItemBadInQty"
            strSqlPara += vbCrLf + "	,TrkStockItem.StockItemBadInQWT"
            strSqlPara += vbCrLf + "	,TrkStockItem.StockItemBadInVol"
            strSqlPara += vbCrLf + "From "
            strSqlPara += vbCrLf + "	TrkCarBill Inner Join "
            strSqlPara += vbCrLf + "	TrkTransBill On TrkCarBill.TrkCarBillID = TrkTransBill.TrkCarBillID"
            strSqlPara += vbCrLf + "	Inner Join TrkTransItem On TrkTransBill.TrkTransBillID = TrkTransItem.TrkTransBillID"
            strSqlPara += vbCrLf + "	Inner Join TrkStockDetail On TrkStockDetail.TrkTransItemID = TrkTransItem.TrkTransItemID"
            strSqlPara += vbCrLf + "	And StockDtlInOutType=0"
            strSqlPara += vbCrLf + "	Inner Join TrkStockItem On TrkStockDetail.TrkStockItemID = TrkStockItem.TrkStockItemID"
            strSqlPara += vbCrLf + "	And StockItemOutWT=0"
            strSqlPara += vbCrLf + "	Inner JOin TrkStock On TrkStockItem.TrkStockID = TrkStock.TrkStockID"
            strSqlPara += vbCrLf + "	Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID"
            strSqlPara += vbCrLf + "	And TrkStock.OrderBillID = SvcOrderBill.OrderBillID"
            strSqlPara += vbCrLf + "	Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID"
            strSqlPara += vbCrLf + "	And SvcOrderCustomer.CustomerNo='0791'"
            strSqlPara += vbCrLf + "Where"
            strSqlPara += vbCrLf + "	TrkCarBill.TrkCarBillID=" + CStr(lMyInCarBillID)

            ' The query ends with WHERE TrkCarBill.TrkCarBillID= and the numeric car bill ID (for
            ' example 42) taken from lMyInCarBillID; this query and the one at 129 are both keyed
            ' on that ID, and only the `.Rows` of the results are used here.
            dtSelect = G_objService.DB_ExecSelectSQLTable(strSqlPara, False)
            If dtSelect.Rows.Count > 0 Then
                ' Each row becomes one object in the array, with one property per selected column
                ' in the same order. WriteValue keeps each column's value type. For example, two
                ' matching stock items give {"TrkStockItem":[{...},{...}]}.
                For i = 0 To dtSelect.Rows.Count - 1
                    JSON.WriteStartObject()
                    JSON.WritePropertyName("CarBillFlowNo")
                    JSON.WriteValue(dtSelect.Rows(i)("CarBillFlowNo"))
                    JSON.WritePropertyName("SubOrderBillCode")
                    JSON.WriteValue(dtSelect.Rows(i)("SubOrderBillCode"))
                    JSON.WritePropertyName("StockSiteNo")
                    JSON.WriteValue(dtSelect.Rows(i)("StockSiteNo"))
                    JSON.WritePropertyName("StockSiteType")
                    JSON.WriteValue(dtSelect.Rows(i)("StockSiteType"))
                    JSON.WritePropertyName("TrkStockItemID")
                    JSON.WriteValue(dtSelect.Rows(i)("TrkStockItemID"))
                    JSON.WritePropertyName("StockItemInQty")
                    JSON.WriteValue(dtSelect.Rows(i)("StockItemInQty"))
                    JSON.WritePropertyName("StockItemInWT")
                    JSON.WriteValue(dtSelect.Rows(i)("StockItemInWT"))
                    JSON.WritePropertyName("StockItemInVol")
                    JSON.WriteValue(dtSelect.Rows(i)("StockItemInVol"))
                    JSON.WritePropertyName("StockItemBadInQty")
                    JSON.WriteValue(dtSelect.Rows(i)("StockItemBadInQty"))
                    JSON.WritePropertyName("StockItemBadInQWT")
                    JSON.WriteValue(dtSelect.Rows(i)("StockItemBadInQWT"))
                    JSON.WritePropertyName("StockItemBadInVol")
                    JSON.WriteValue(dtSelect.Rows(i)("StockItemBadInVol"))
                    JSON.WriteEndObject()
                Next
                JSON.WriteEndArray()
                JSON.WriteEndObject()
                ' Flush pushes any buffered tokens into the StringWriter before its text is read.
                JSON.Flush()

                Dim strRetData As String

                strRetData = JSONString.GetStringBuilder().ToString()

                ' oResult is filled only when text was produced. Its MainKey is the car bill's
                ' CarBillFlowNo, and that key is reused in both EDI result records below.
                If strRetData.Length > 0 Then
                    oResult.OK = True
                    oResult.DataContent = strRetData
                    oResult.MainID = lMyInCarBillID
                    oResult.MainKey = oMainInfo.CarBillFlowNo
                End If

                Dim oHTTPResult As New EDIResult
                ' The post uses the operation type's URL and its two parameter settings, with the
                ' JSON as the body. The reply text arrives in oHTTPResult.DataContent and is
                ' stored next to the sent JSON in the result record.
                Dim bOK As Boolean = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, strRetData, oHTTPResult)
                If bOK Then
                    oEDIMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!",
                                                    lMyInCarBillID, -1, oResult.MainKey, strRetData, oHTTPResult.DataContent,
                                                    "URL:" & oEDIOpType.MTSendURL, 1)
                    ' After a successful post, each order bill on this car bill gets an access-log
                    ' entry of type 182 and is passed with its current status to
                    ' MakeEDIUpdateOrderBillInfo. One oAcc object is reused for every row, so
                    ' ClearData runs before each row is filled.
                    strSqlPara = "Select TrkTransBill.OrderBillID,SvcOrderBill.StatusOrderBillType From TrkTransBill Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID where TrkTransBill.TrkCarBillID=" + CStr(lMyInCarBillID)
                    Dim dtList As DataTable = G_objService.DB_ExecSelectSQLTable(strSqlPara, False)
                    Dim oAcc As New AWSysPrevlige.SysAccLog
                    oAcc.SetService(G_objService)
                    If dtList.Rows.Count > 0 Then
                        For j = 0 To dtList.Rows.Count - 1
                            oAcc.ClearData()
                            oAcc.OperateDate = Now
                            oAcc.OperatePersonNo = G_objService.LG_GetParaStr(101)
                            oAcc.OperateNote = "运输单" + oMainInfo.CarBillFlowNo + " 到站操作，数据已推送至远航"
                            oAcc.OrderBillID = CInt(dtList.Rows(j)("OrderBillID"))
                            oAcc.AccLogType = 182
                            oAcc.SaveToDB()
                            MakeEDIUpdateOrderBillInfo(G_objService, CInt(dtList.Rows(j)("OrderBillID")), CInt(dtList.Rows(j)("StatusOrderBillType")))
                        Next
                    End If
                Else

                    ' A failed post is recorded with result flag 0 and the reply text, but the
                    ' method still returns True.
                    oEDIMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!",
                                                     lMyInCarBillID, -1, oResult.MainKey, strRetData, oHTTPResult.DataContent,
                                                     "URL:" & oEDIOpType.MTSendURL, 0)
                End If

            End If

            Return True
        Else
            '没有读到信息，那就是脏数据，标识失败！
            Return False
        End If

    End Function

    '接收『到站(A)返回』
    Public Function SubEDI_TMSToZTCarBillArriveReceive(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        ' Any exception from parsing, type conversion or database calls is caught at the end,
        ' logged with the raw input, and returned as False.
        Try


            ' JSON null deserializes to Nothing and is handled just below. Text that deserializes
            ' to something other than an object, such as an array, fails this assignment and goes
            ' to the Catch.
            Dim objJson As Linq.JObject = JsonConvert.DeserializeObject(strEDI)

            If objJson Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If

            '信息体及分项对象
            Dim oMainInfo As New AWTruckMain.TrkCarBill
            Dim oStock As New AWTruckMain.TrkStock

            oMainInfo.SetService(G_objService)
            oStock.SetService(G_objService)

            '运单号
            Dim strCarBillFlowNo As String = ""
            '分拨单号
            Dim strOrderBillCode As String = ""
            '查询库存信息点
            Dim strStockSiteNo As String = ""
            Dim strStockSiteType As String = ""
            '运单到站的数量
            Dim dStockItemInQty As Decimal = 0
            Dim dStockItemInWT As Decimal = 0
            Dim dStockItemInVol As Decimal = 0
            Dim dStockItemBadInQty As Decimal = 0
            Dim dStockItemBadInQWT As Decimal = 0
            Dim dStockItemBadInVol As Decimal = 0

            Dim strSQL As String = ""

            Dim dt As DataTable = Nothing
            Dim lTrkCarBillId As Integer = 0

            '订单号
            Dim lTrkTransItemID As Integer


            Dim objToken As Linq.JToken = Nothing
            ' If the TrkStockItem array is missing, all the work is skipped and the function
            ' reaches its end without an explicit Return. It then yields False and leaves oResult
            ' unchanged.
            Dim objJsonPo As Linq.JArray = objJson(SubMakeInKeyWord("TrkStockItem"))


            If Not objJsonPo Is Nothing Then

                '按照行数执行EDI业务
                Dim iCount As Integer
                ' The row values live in variables declared outside the loop. A row that omits a
                ' key therefore reuses the previous row's value for that key, not zero.
                For iCount = 0 To objJsonPo.Count - 1
                    Dim rowPo As Linq.JObject = objJsonPo(iCount)

                    ' The car bill ID is found by matching CarBillCode against the received
                    ' CarBillFlowNo. If nothing matches, lTrkCarBillId keeps its earlier value,
                    ' which is 0 before any match. That value later becomes the target of the ZT
                    ' status update and the reported MainID.
                    objToken = rowPo(SubMakeInKeyWord("CarBillFlowNo"))
                    If (Not objToken Is Nothing) Then
                        strSQL = ""
                        strSQL = "Select TrkCarBillID From TrkCarBill where CarBillCode='" + objToken.ToString().Replace("'", "''") + "'"
                        Dim dtSQL As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                        If dtSQL.Rows.Count > 0 Then
                            lTrkCarBillId = CInt(dtSQL.Rows(0)("TrkCarBillID"))
                        End If
                        strCarBillFlowNo = objToken.ToString()
                    End If

                    objToken = rowPo(SubMakeInKeyWord("SubOrderBillCode"))
                    If (Not objToken Is Nothing) Then strOrderBillCode = objToken.ToString()

                    objToken = rowPo(SubMakeInKeyWord("StockSiteNo"))
                    If (Not objToken Is Nothing) Then strStockSiteNo = objToken.ToString()

                    objToken = rowPo(SubMakeInKeyWord("StockSiteType"))
                    If (Not objToken Is Nothing) Then strStockSiteType = objToken.ToString()

                    objToken = rowPo(SubMakeInKeyWord("StockItemInQty"))
                    ' CDec here, and CInt on the site type below, throw on non-numeric text, which
                    ' ends the whole call in the Catch.
                    If (Not objToken Is Nothing) Then dStockItemInQty = CDec(objToken.ToString())

                    objToken = rowPo(SubMakeInKeyWord("StockItemInWT"))
                    If (Not objToken Is Nothing) Then dStockItemInWT = CDec(objToken.ToString())

                    objToken = rowPo(SubMakeInKeyWord("StockItemInVol"))
                    If (Not objToken Is Nothing) Then dStockItemInVol = CDec(objToken.ToString())

                    objToken = rowPo(SubMakeInKeyWord("StockItemBadInQty"))
                    If (Not objToken Is Nothing) Then dStockItemBadInQty = CDec(objToken.ToString())

                    objToken = rowPo(SubMakeInKeyWord("StockItemBadInQWT"))
                    If (Not objToken Is Nothing) Then dStockItemBadInQWT = CDec(objToken.ToString())

                    objToken = rowPo(SubMakeInKeyWord("StockItemBadInVol"))
                    If (Not objToken Is Nothing) Then dStockItemBadInVol = CDec(objToken.ToString())

                    ' Finds a transport item of this car bill whose order's OrderBillCode equals
                    ' the received SubOrderBillCode and whose remaining weight (TransItemWT minus
                    ' TransArriWT) can take the incoming weight. For example, with 100 shipped and
                    ' 40 arrived, an incoming 50 matches and an incoming 70 does not. Only the
                    ' first matching row is used.
                    strSQL = ""
                    strSQL += vbCrLf + "Select"
                    strSQL += vbCrLf + "	TrkTransItem.TrkTransItemID"
                    strSQL += vbCrLf + "From "
                    strSQL += vbCrLf + "	TrkCarBill Inner Join TrkTransBill On TrkCarBill.TrkCarBillID = TrkTransBill.TrkCarBillID"
                    strSQL += vbCrLf + "	Inner Join TrkTransItem On TrkTransBill.TrkTransBillID = TrkTransItem.TrkTransBillID"
                    strSQL += vbCrLf + "	Inner Join TrkStockDetail On TrkStockDetail.TrkTransItemID = TrkTransItem.TrkTransItemID"
                    strSQL += vbCrLf + "	Inner Join TrkStockItem On TrkStockDetail.TrkStockItemID = TrkStockItem.TrkStockItemID "
                    strSQL += vbCrLf + "	Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID "
                    strSQL += vbCrLf + "Where"
                    strSQL += vbCrLf + "	TrkCarBill.CarBillCode='" + strCarBillFlowNo.Replace("'", "''") + "'"
                    strSQL += vbCrLf + "	And SvcOrderBill.OrderBillCode='" + strOrderBillCode.Replace("'", "''") + "'"
                    strSQL += vbCrLf + "    And  TransItemWT-TransArriWT>=" + CStr(dStockItemInWT)
                    dt = G_objService.DB_ExecSelectSQLTable(strSQL, False)

                    If dt.Rows.Count > 0 Then
                        '查询库存信息
                        lTrkTransItemID = CInt(dt.Rows(0)("TrkTransItemID"))
                        ' The three trailing amounts are always passed as zero. On failure the
                        ' loop stops and returns False. This method opens no transaction, so stock
                        ' booked for earlier rows is not undone here.
                        If oStock.MakeStkInTransItem(strStockSiteNo, CInt(strStockSiteType), lTrkTransItemID, dStockItemInQty, dStockItemInWT, dStockItemInVol, dStockItemBadInQty, dStockItemBadInQWT, dStockItemBadInVol, 0D, 0D, 0D) Then
                        Else
                            G_objService.Sys_WriteDebug(" 运单入库失败", oStock.ErrorMessage)
                            oResult.OK = False
                            oResult.MainKey = strCarBillFlowNo
                            oResult.ErrorMessage = "该运单" + strCarBillFlowNo + " 下的订单" + strOrderBillCode + " 入库失败，" + oStock.ErrorMessage
                            Return False
                        End If
                    Else
                        oResult.OK = False
                        oResult.MainKey = strCarBillFlowNo
                        oResult.ErrorMessage = "该运单" + strCarBillFlowNo + " 未查询到库存信息"
                        Return False
                    End If
                Next

                Dim strSQLbyzt As String = ""
                ' After all rows are processed, the car bill is looked up in the HS database by
                ' the last row's CarBillFlowNo. Its status is copied onto the ZT car bill found
                ' earlier; for example, HS status 5 produces "...Set CarBillStatus=5 where
                ' TrkCarBillID=<ZT id>". That statement is handed to MakeEDIUpdateZTCarBillInfo.
                strSQL = "Select TrkCarBillID,CarBillStatus From AWCargoWebHS.dbo.TrkCarBill  Where CarBillFlowNo='" + strCarBillFlowNo.Replace("'", "''") + "'"
                dt = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If dt.Rows.Count > 0 Then
                    Dim lHSTrkCarBillID As Integer = CInt(dt.Rows(0)("TrkCarBillID"))
                    strSQLbyzt = "Update AWCargoWebZT.dbo.TrkCarBill  Set CarBillStatus=" & dt.Rows(0)("CarBillStatus") & " where TrkCarBillID=" & lTrkCarBillId
                    MakeEDIUpdateZTCarBillInfo(G_objService, lTrkCarBillId, strSQLbyzt)

                    '开始更新相关单信息
                    strSQL = ""
                    strSQL += vbCrLf + "Select "
                    strSQL += vbCrLf + "	AWCargoWebZT.dbo.SvcOrderBill.OrderBillID,AWCargoWebHS.dbo.SvcOrderBill.StatusOrderBillType "
                    strSQL += vbCrLf + "From "
                    strSQL += vbCrLf + "	AWCargoWebHS.dbo.TrkTransBill "
                    strSQL += vbCrLf + "	Inner Join AWCargoWebHS.dbo.SvcOrderBill On AWCargoWebHS.dbo.TrkTransBill.OrderBillID = AWCargoWebHS.dbo.SvcOrderBill.OrderBillID"
                    strSQL += vbCrLf + "	Inner Join AWCargoWebZT.dbo.SvcOrderBill On AWCargoWebZT.dbo.SvcOrderBill.OrderBillCode = AWCargoWebHS.dbo.SvcOrderBill.SubOrderBillCode"
                    ' For each order of the HS car bill, the ZT order it was made from (its
                    ' SubOrderBillCode) takes the HS status, one order at a time.
                    strSQL = strSQL + vbCrLf + "where AWCargoWebHS.dbo.TrkTransBill.TrkCarBillID=" + CStr(lHSTrkCarBillID)
                    Dim dtOrder As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                    If dtOrder.Rows.Count > 0 Then
                        For ii = 0 To dtOrder.Rows.Count - 1
                            MakeEDIUpdateZTOrderBillInfo(G_objService, CInt(dtOrder.Rows(ii)("OrderBillID")), CInt(dtOrder.Rows(ii)("StatusOrderBillType")))
                        Next
                    End If
                Else
                    ' If no HS car bill is found, the method returns False without setting
                    ' oResult, even though the stock bookings above have already been made.
                    Return False
                End If
                ' Success is reported only after every row has been booked and the status updates
                ' have been handed off.
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = lTrkCarBillId
                oResult.MainKey = strCarBillFlowNo
                Return True
            End If
        Catch ex As Exception
            ' The log tag here is the same one the departure receive uses, so entries from the two
            ' methods cannot be told apart by tag.
            G_objService.Sys_WriteDebug("SubEDI_TMSToZTCarBillReceive", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            Return False
        End Try
    End Function


    '推送『签收(V)』
    Public Function SubEDI_TMSToZTCarBillSignPush(ByVal strMethod As String, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String,
                                            ByVal lMyInCarBillID As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean

        '功能：接口收发 EDI 操作链表主要存放在此

        '信息体及分项对象
        Dim oMainInfo As New AWTruckMain.TrkCarBill

        ' No HTTP request is made in this method. Its effects come from the update helpers and the
        ' access log.
        oMainInfo.SetService(G_objService)

        Dim strSqlPara As String = ""
        Dim dtSelect As DataTable = Nothing
        Dim strMain As String = ""

        ' Returns False when the local car bill does not load, or when no ZT car bill has a
        ' CarBillCode equal to the local CarBillFlowNo.
        If oMainInfo.LoadFromDB(lMyInCarBillID) Then
            '//读取对照信息，可以直接从明细表里整合

            '原始数据取值顺序为：
            '第一优先：内部表格     --这是核心基础信息
            '第二优先：外部参考表格 --这是补充附加信息
            '第三优先：脚本描述文件，从全局基础参数库中开辟参数，定死业务接口中的基数

            '开始更新相关单信息
            '先更新主单信息
            strSqlPara = "Select TrkCarBillID From AWCargoWebZT.dbo.TrkCarBill  Where CarBillCode='" + oMainInfo.CarBillFlowNo.Replace("'", "''") + "'"
            dtSelect = G_objService.DB_ExecSelectSQLTable(strSqlPara, False)
            If dtSelect.Rows.Count > 0 Then
                Dim lTrkCarBillId As Integer = CInt(dtSelect.Rows(0)("TrkCarBillID"))
                ' The ZT car bill takes the local CarBillStatus through an update statement. That
                ' statement is passed to MakeEDIUpdateCarBillInfo together with the local car bill
                ' ID, not the ZT one.
                strMain = "Update AWCargoWebZT.dbo.TrkCarBill  Set CarBillStatus=" + CStr(oMainInfo.CarBillStatus) + " where TrkCarBillID=" + CStr(lTrkCarBillId)
                MakeEDIUpdateCarBillInfo(G_objService, lMyInCarBillID, strMain)

                ' Each order on the local car bill gets a type-182 access-log entry and a call to
                ' MakeEDIUpdateOrderBillInfo with its current status. The reused oAcc object is
                ' cleared before each row, as in the arrive push.
                strSqlPara = "Select TrkTransBill.OrderBillID,SvcOrderBill.StatusOrderBillType From TrkTransBill Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID where TrkTransBill.TrkCarBillID=" + CStr(lMyInCarBillID)
                Dim dtOrder As DataTable = G_objService.DB_ExecSelectSQLTable(strSqlPara, False)
                Dim oAcc As New AWSysPrevlige.SysAccLog
                oAcc.SetService(G_objService)
                If dtOrder.Rows.Count > 0 Then
                    For ii = 0 To dtOrder.Rows.Count - 1
                        oAcc.ClearData()
                        oAcc.OperateDate = Now
                        oAcc.OperatePersonNo = G_objService.LG_GetParaStr(101)
                        oAcc.OperateNote = "运输单" + oMainInfo.CarBillFlowNo + " 签收操作，数据已推送至远航"
                        oAcc.OrderBillID = CInt(dtOrder.Rows(ii)("OrderBillID"))
                        oAcc.AccLogType = 182
                        oAcc.SaveToDB()
                        MakeEDIUpdateOrderBillInfo(G_objService, CInt(dtOrder.Rows(ii)("OrderBillID")), CInt(dtOrder.Rows(ii)("StatusOrderBillType")))
                    Next
                End If

            Else
                Return False
            End If

            Return True
        Else
            '没有读到信息，那就是脏数据，标识失败！
            Return False
        End If

    End Function


    '接受『发车（S）返回』
    Public Function SubEDI_TMSToZTCarBillDepReceive(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        ' Parse failures and conversion errors are caught at the end and returned as False with
        ' the exception text.
        Try


            Dim objJson As Linq.JObject = JsonConvert.DeserializeObject(strEDI)

            If objJson Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If

            '信息体及分项对象
            Dim oMainInfo As New AWTruckMain.TrkCarBill
            oMainInfo.SetService(G_objService)

            Dim objToken As Linq.JToken = Nothing

            ' The car bill is found by a CarBillCode equal to the received CarBillFlowNo, then
            ' loaded. If nothing matches, oMainInfo stays unloaded but still receives CarBillCode
            ' and the other supplied fields before SaveToDB.
            objToken = objJson(SubMakeInKeyWord("CarBillFlowNo"))
            If (Not objToken Is Nothing) Then

                Dim strSQL As String = ""
                strSQL = "Select TrkCarBillID From TrkCarBill where CarBillCode='" + objToken.ToString().Replace("'", "''") + "'"
                Dim dtSQL As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If dtSQL.Rows.Count > 0 Then
                    oMainInfo.LoadFromDB(CInt(dtSQL.Rows(0)("TrkCarBillID")))
                End If
                oMainInfo.CarBillCode = objToken.ToString()
            End If
            ' Each field is optional, and an absent key leaves the loaded value as it was. CInt
            ' and CDate throw on text they cannot convert, and that exception goes to the Catch.
            objToken = objJson(SubMakeInKeyWord("CarBillStatus"))
            If (Not objToken Is Nothing) Then oMainInfo.CarBillStatus = CInt(objToken.ToString())
            objToken = objJson(SubMakeInKeyWord("StowageFlag"))
            If (Not objToken Is Nothing) Then oMainInfo.StowageFlag = CInt(objToken.ToString())
            objToken = objJson(SubMakeInKeyWord("StowagePersonNo"))
            If (Not objToken Is Nothing) Then oMainInfo.StowagePersonNo = objToken.ToString()
            objToken = objJson(SubMakeInKeyWord("StowageDate"))
            If (Not objToken Is Nothing) Then oMainInfo.StowageDate = CDate(objToken.ToString())

            ' On success, the reported key is CarBillCode. The failure branch reports
            ' CarBillFlowNo instead.
            If oMainInfo.SaveToDB Then
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = oMainInfo.TrkCarBillID
                oResult.MainKey = oMainInfo.CarBillCode
                Return True
            Else
                G_objService.Sys_WriteDebug(" 运单保存错误", oMainInfo.ErrorMessage)
                oResult.OK = False
                oResult.MainKey = oMainInfo.CarBillFlowNo
                oResult.ErrorMessage = oMainInfo.ErrorMessage
                Return False
            End If
        Catch ex As Exception
            G_objService.Sys_WriteDebug("SubEDI_TMSToZTCarBillReceive", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            Return False
        End Try
    End Function

End Module
