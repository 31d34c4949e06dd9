' Builds a JSON upload of one truck carrier bill and its transported cargo items, posts it over
' HTTP, and records the outcome. The function loads the bill by ID, writes its header fields plus
' a TrkTransBillItem array filled from a joined query, then passes the text to SubHTTPPostData
' with the URL and parameters carried by the EDI operation type. The JSON and the bill's flow
' number go into the caller's oResult before the post, while the HTTP reply goes to a separate
' EDIResult. SysEDIOpMain records success or failure, and only a successful post writes access-log
' rows for the linked orders.
Partial Module ModTMSCarBill
    '=================================================
    '车队结算运输单指令上传 - 按成都格式,
    '车队是出发立即上传

    Function SubEDI_TMSToZTCarBillPush(ByVal strMethod As String, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String, ByVal lMyInCarBillID As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean
        ' Used only after the HTTP post to record the send outcome, and it shares the caller's
        ' service connection.
        Dim objEDIOpMain As New AWSysPrevlige.SysEDIOpMain
        Call objEDIOpMain.SetService(G_objService)

        ' The car bill supplies the header fields, and its flow number becomes the result key and
        ' part of the access-log note.
        Dim objMainData As New AWTruckMain.TrkCarBill
        Call objMainData.SetService(G_objService)
        ' The JSON writer buffers into this StringWriter, whose text is read back after Flush at
        ' the end of the object.
        Dim stringwriter = New IO.StringWriter
        Dim jsonwriter = New Newtonsoft.Json.JsonTextWriter(stringwriter)

        ' When the bill cannot be loaded, nothing is written or posted and the function returns
        ' False. Every bill that does load returns True whatever the HTTP outcome.
        If objMainData.LoadFromDB(lMyInCarBillID) Then
            With jsonwriter
                .WriteStartObject()
                .WritePropertyName("CarBillFlowNo") : .WriteValue(objMainData.CarBillFlowNo)
                .WritePropertyName("CarBillStatus") : .WriteValue(objMainData.CarBillStatus)
                ' Carrier and department are written as fixed text rather than taken from the
                ' bill, and both carry the same value.
                .WritePropertyName("TruckCarrierNo") : .WriteValue("样例承运商")
                .WritePropertyName("DepartmentNo") : .WriteValue("样例承运商")
                ' These four codes are converted to display names through CvtNoToNameC with the
                ' matching maintain-type constant. The other header fields go out as stored on the
                ' bill.
                .WritePropertyName("CostFeeGrpNo") : .WriteValue(CvtNoToNameC(G_objService, AWSysBase.SysConst.MaintainTypeConstants.ConstCostFeeGrp, objMainData.CostFeeGrpNo))
                .WritePropertyName("LocLoadNo") : .WriteValue(CvtNoToNameC(G_objService, AWSysBase.SysConst.MaintainTypeConstants.ConstLocation, objMainData.LocLoadNo))
                .WritePropertyName("LocDestNo") : .WriteValue(CvtNoToNameC(G_objService, AWSysBase.SysConst.MaintainTypeConstants.ConstLocation, objMainData.LocDestNo))
                .WritePropertyName("CarBillLinerNo") : .WriteValue(CvtNoToNameC(G_objService, AWSysBase.SysConst.MaintainTypeConstants.ConstLinerNo, objMainData.CarBillLinerNo))
                .WritePropertyName("ReceiptType") : .WriteValue(objMainData.ReceiptType)
                .WritePropertyName("TruckContact") : .WriteValue(objMainData.TruckContact)
                .WritePropertyName("TruckTel") : .WriteValue(objMainData.TruckTel)
                .WritePropertyName("TruckEmail") : .WriteValue(objMainData.TruckEmail)
                .WritePropertyName("CarSealCode") : .WriteValue(objMainData.CarSealCode)
                .WritePropertyName("CarCode") : .WriteValue(objMainData.CarCode)
                .WritePropertyName("CarBodyCode") : .WriteValue(objMainData.CarBodyCode)
                .WritePropertyName("CarTypeNo") : .WriteValue(objMainData.CarTypeNo)
                .WritePropertyName("EscortNo") : .WriteValue(objMainData.EscortNo)
                .WritePropertyName("DriverNo") : .WriteValue(objMainData.DriverNo)
                .WritePropertyName("DriverMobile") : .WriteValue(objMainData.DriverMobile)
                .WritePropertyName("ReceiptCode") : .WriteValue(objMainData.ReceiptCode)
                .WritePropertyName("SubDriverNo") : .WriteValue(objMainData.SubDriverNo)
                .WritePropertyName("CarTotalQty") : .WriteValue(objMainData.CarTotalQty)
                .WritePropertyName("CarTotalWT") : .WriteValue(objMainData.CarTotalWT)
                .WritePropertyName("CarTotalVol") : .WriteValue(objMainData.CarTotalVol)
                .WritePropertyName("CarTotalPkg") : .WriteValue(objMainData.CarTotalPkg)
                .WritePropertyName("CarPreDepartDate") : .WriteValue(objMainData.CarPreDepartDate)
                .WritePropertyName("CarActDepartDate") : .WriteValue(objMainData.CarActDepartDate)
                .WritePropertyName("CarPreArrDate") : .WriteValue(objMainData.CarPreArrDate)
                .WritePropertyName("CarActArrDate") : .WriteValue(objMainData.CarActArrDate)
                .WritePropertyName("CarPreOutStkDate") : .WriteValue(objMainData.CarPreOutStkDate)
                .WritePropertyName("CarBillType") : .WriteValue(objMainData.CarBillType)
                .WritePropertyName("MakingDate") : .WriteValue(objMainData.MakingDate)
                .WritePropertyName("MakingPersonNo") : .WriteValue(objMainData.MakingPersonNo)
                .WritePropertyName("StowageFlag") : .WriteValue(objMainData.StowageFlag)
                .WritePropertyName("StowagePersonNo") : .WriteValue(objMainData.StowagePersonNo)
                .WritePropertyName("StowageDate") : .WriteValue(objMainData.StowageDate)
                .WritePropertyName("CarRoadType") : .WriteValue(objMainData.CarRoadType)
                .WritePropertyName("CarBillOpType") : .WriteValue(objMainData.CarBillOpType)
                .WritePropertyName("CarBillNote") : .WriteValue(objMainData.CarBillNote)

                ' The item array is always opened and closed, so a bill with no matching rows
                ' still sends an empty TrkTransBillItem list.
                .WritePropertyName("TrkTransBillItem") : .WriteStartArray() ''循环
                ' Each row pairs a transport item with its cargo item and sub-order code. The
                ' cargo item must belong to the same order bill as the transport bill, and only
                ' orders whose customer has the fixed number in the join are included.
                Dim strSQL As String = ""
                strSQL &= vbCrLf & " Select"
                strSQL &= vbCrLf & " 	SvcOrderBill.SubOrderBillCode"
                strSQL &= vbCrLf & " 	,TrkCargoItem.TrkCargoName"
                strSQL &= vbCrLf & " 	,TrkCargoItem.CargoItemStyleNo"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemQty"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemWT"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemVol"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransArriQty"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransArriWT"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransArriVol"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemBadQty"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemBadWT"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemBadVol"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemSmallQty"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemSmallWT"
                strSQL &= vbCrLf & " 	,TrkTransItem.TransItemSmallVol"
                strSQL &= vbCrLf & " From "
                strSQL &= vbCrLf & " 	TrkTransBill Inner Join TrkTransItem On TrkTransBill.TrkTransBillID = TrkTransItem.TrkTransBillID"
                strSQL &= vbCrLf & " 	Inner Join TrkCargoItem On TrkTransItem.TrkCargoItemID = TrkCargoItem.TrkCargoItemID"
                strSQL &= vbCrLf & " 	Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID"
                strSQL &= vbCrLf & " 	And SvcOrderBill.OrderBillID = TrkCargoItem.OrderBillID"
                strSQL &= vbCrLf & " 	Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID"
                strSQL &= vbCrLf & " 	And SvcOrderCustomer.CustomerNo='0791'"
                strSQL &= vbCrLf & " Where "
                ' The car bill ID is concatenated into the SQL text as an integer, which ties
                ' every row to this one car bill.
                strSQL &= vbCrLf & " 	TrkTransBill.TrkCarBillID=" & lMyInCarBillID
                Dim dtMain As DataTable
                dtMain = G_objService.DB_ExecSelectSQLTable(strSQL, False)

                If dtMain.Rows.Count > 0 Then
                    Dim i As Integer
                    For i = 0 To dtMain.Rows.Count - 1
                        .WriteStartObject()
                        ' Text columns go through SB_MyTrim and quantity and weight columns
                        ' through SB_MyVal. All four volume columns also pass through SB_MyTrim,
                        ' so their JSON type follows what that call returns.
                        .WritePropertyName("SubOrderBillCode") : .WriteValue(G_objService.SB_MyTrim(dtMain.Rows(i)("SubOrderBillCode")))
                        .WritePropertyName("TrkCargoName") : .WriteValue(G_objService.SB_MyTrim(dtMain.Rows(i)("TrkCargoName")))
                        .WritePropertyName("CargoItemStyleNo") : .WriteValue(G_objService.SB_MyTrim(dtMain.Rows(i)("CargoItemStyleNo")))
                        .WritePropertyName("TransItemQty") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransItemQty")))
                        .WritePropertyName("TransItemWT") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransItemWT")))
                        .WritePropertyName("TransItemVol") : .WriteValue(G_objService.SB_MyTrim(dtMain.Rows(i)("TransItemVol")))
                        .WritePropertyName("TransArriQty") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransArriQty")))
                        .WritePropertyName("TransArriWT") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransArriWT")))
                        .WritePropertyName("TransArriVol") : .WriteValue(G_objService.SB_MyTrim(dtMain.Rows(i)("TransArriVol")))
                        .WritePropertyName("TransItemBadQty") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransItemBadQty")))
                        .WritePropertyName("TransItemBadWT") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransItemBadWT")))
                        .WritePropertyName("TransItemBadVol") : .WriteValue(G_objService.SB_MyTrim(dtMain.Rows(i)("TransItemBadVol")))
                        .WritePropertyName("TransItemSmallQty") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransItemSmallQty")))
                        .WritePropertyName("TransItemSmallWT") : .WriteValue(G_objService.SB_MyVal(dtMain.Rows(i)("TransItemSmallWT")))
                        .WritePropertyName("TransItemSmallVol") : .WriteValue(G_objService.SB_MyTrim(dtMain.Rows(i)("TransItemSmallVol")))
                        .WriteEndObject()
                    Next
                End If
                .WriteEndArray()

                .WriteEndObject()
                ' Flush pushes anything the JSON writer still holds into the StringWriter before
                ' its buffer is read.
                .Flush()
                Dim sResult As String = stringwriter.GetStringBuilder().ToString()
                ' Once the outer object is written the text is non-empty, so oResult is marked OK
                ' with the JSON, bill ID and flow number before the post happens. A failed post
                ' does not reset these values.
                If sResult.Length > 0 Then
                    With oResult
                        .OK = True
                        .DataContent = sResult
                        .MainID = lMyInCarBillID
                        .MainKey = objMainData.CarBillFlowNo
                    End With
                End If

                ' The HTTP reply is kept apart from oResult: the caller's result holds the request
                ' JSON, while the reply content goes only into the EDI record.
                Dim oResultCB As New EDIResult
                Dim bOKCB = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, sResult, oResultCB)

                If bOKCB Then
                    ' On success the record stores the request JSON, the reply content and the
                    ' target URL, with the numeric arguments set to 1. The failure branch passes
                    ' the same fields with 0.
                    Call objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx,
                                       True, 1, "生成数据成功!",
                                       lMyInCarBillID, -1, oResult.MainKey,
                                       sResult,
                                       oResultCB.DataContent,
                                       "URL:" & oEDIOpType.MTSendURL,
                                       1)

                    If bOKCB Then
                        '更新 记录 与客户提货签单相关的日志 有加装车日志
                        Dim strSQLAccLog As String = "Select TrkTransBill.OrderBillID From TrkTransBill where TrkTransBill.TrkCarBillID=" & lMyInCarBillID
                        Dim dt As DataTable
                        dt = G_objService.DB_ExecSelectSQLTable(strSQLAccLog, False)
                        Dim objAccLog As New AWSysPrevlige.SysAccLog
                        Call objAccLog.SetService(G_objService)

                        If dt.Rows.Count > 0 Then
                            Dim ia As Integer
                            For ia = 0 To dt.Rows.Count - 1
                                ' ClearData resets the log object before each row, so no field
                                ' from the previous order carries over into the next save.
                                Call objAccLog.ClearData(False)

                                objAccLog.OperateDate = Now()
                                ' The operator comes from the logged-in person parameter, and the
                                ' note embeds the car bill flow number.
                                objAccLog.OperatePersonNo = G_objService.LG_GetParaStr(AWSysBase.SysConst.ParaMenuDataConstants.ConstPersonNo)
                                objAccLog.OperateNote = "运输单" & objMainData.CarBillFlowNo & " 装车操作，数据已推送至示例客户"
                                objAccLog.OrderBillID = dt.Rows(ia)("OrderBillID")
                                objAccLog.AccLogType = AWSysBase.SysConst.AccLogConstants.ConstAcc_CD_ZCPTZT

                                Call objAccLog.SaveToDB()
                            Next
                        End If
                    End If

                Else
                    ' No access log is written when the post fails, but the function still returns
                    ' True below.
                    Call objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx,
                               True, 0, "上传数据失败!",
                               lMyInCarBillID, -1, oResult.MainKey,
                               sResult,
                               oResultCB.DataContent,
                               "URL:" & oEDIOpType.MTSendURL,
                               0)
                End If

                ' True here means only that the bill was loaded and sent. The HTTP outcome is
                ' visible only in the EDI record, since oResult.OK was already set.
                Return True
            End With
        End If
        ' Reached only when LoadFromDB fails, and oResult is left untouched in that case.
        Return False
    End Function

End Module
