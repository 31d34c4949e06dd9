' Receives a trip as JSON from an external transport system, saves it with its stock loadings, and
' pushes its status to another database. A second function repeats that push for a trip that is
' already stored. The receive path parses the JSON and either loads an existing trip by code or
' fills a new one. It then matches each listed cargo line to a stock item with enough remaining
' weight and collects the matches into four parallel comma-separated lists. Only after every line
' matches is the trip saved, the lists replayed into loadings, the status written to the other
' database, and each linked order logged and updated.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Math
Imports System.IO

Partial Module ModTMSCarBill

    '********************************************************************************
    '车次处理接口开始
    '********************************************************************************
    Public Function SubEDI_TMSToZTCarBillReceive(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        ' Any exception in the body is caught below, including a bad cast of the parsed JSON, a
        ' CInt, CDate or CDec on text that does not convert, or a failed database call. It is
        ' logged together with the raw EDI text, and the function returns False with the exception
        ' message in oResult.
        Try
            Dim oJT As JObject = DirectCast(JsonConvert.DeserializeObject(strEDI), JObject)
            ' The DirectCast only guards against a non-object root by throwing. This check covers
            ' deserialization yielding Nothing, which returns before any database work.
            If oJT Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If

            ' One trip object is filled field by field. Each JSON key is passed through
            ' SubMakeInKeyWord before lookup, and a key that is absent leaves that property
            ' untouched. For an existing trip this keeps the loaded value, and for a new one it
            ' keeps the fresh object's default.
            Dim objCarBill As New Fennoza.AWTruckMain.TrkCarBill
            objCarBill.SetService(G_objService)
            Dim oJValue As JToken = Nothing

            ' The incoming CarBillFlowNo value is matched against, and stored into, the
            ' CarBillCode column. If a trip with that code already exists it is loaded first, so
            ' this message overwrites only the fields it carries. Otherwise a new trip is filled.
            oJValue = oJT.Item(SubMakeInKeyWord("CarBillFlowNo"))
            If Not oJValue Is Nothing Then
                Dim strWhere As String = ""
                strWhere = "Select TrkCarBillID From TrkCarBill where CarBillCode='" & Replace(oJValue.ToString, "'", "''") & "'"
                Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strWhere, False)
                If dt.Rows.Count > 0 Then
                    ' Only the first matching row is loaded. When several trips share a code, the
                    ' others are not touched.
                    objCarBill.LoadFromDB(dt.Rows(0).Item("TrkCarBillID"))
                End If
                objCarBill.CarBillCode = oJValue.ToString
            End If

            oJValue = oJT.Item(SubMakeInKeyWord("CarBillStatus"))
            If Not oJValue Is Nothing Then objCarBill.CarBillStatus = CInt(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("TruckCarrierNo"))
            ' Carrier, department, fee group, load and destination cities, and line all go through
            ' CvtNameCToNo with the maintenance type that matches the field. Every other text
            ' field is copied as given.
            If Not oJValue Is Nothing Then objCarBill.TruckCarrierNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.MTCarrier, oJValue.ToString, True)

            oJValue = oJT.Item(SubMakeInKeyWord("DepartmentNo"))
            If Not oJValue Is Nothing Then objCarBill.DepartmentNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.MTDepartment, oJValue.ToString, True)  '这里的dept指的车辆所属车队(自己人）

            oJValue = oJT.Item(SubMakeInKeyWord("CostFeeGrpNo"))
            If Not oJValue Is Nothing Then objCarBill.CostFeeGrpNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.MTFeeSort, oJValue.ToString, True)

            oJValue = oJT.Item(SubMakeInKeyWord("LocLoadNo"))
            If Not oJValue Is Nothing Then objCarBill.LocLoadNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.MTCity, oJValue.ToString, True)

            oJValue = oJT.Item(SubMakeInKeyWord("LocDestNo"))
            If Not oJValue Is Nothing Then objCarBill.LocDestNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.MTCity, oJValue.ToString, True)

            oJValue = oJT.Item(SubMakeInKeyWord("CarBillLinerNo"))
            If Not oJValue Is Nothing Then objCarBill.CarBillLinerNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.MTLine, oJValue.ToString, True)

            oJValue = oJT.Item(SubMakeInKeyWord("ReceiptType"))
            If Not oJValue Is Nothing Then objCarBill.ReceiptType = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("TruckContact"))
            If Not oJValue Is Nothing Then objCarBill.TruckContact = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("TruckTel"))
            If Not oJValue Is Nothing Then objCarBill.TruckTel = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("TruckEmail"))
            If Not oJValue Is Nothing Then objCarBill.TruckEmail = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarSealCode"))
            If Not oJValue Is Nothing Then objCarBill.CarSealCode = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarCode"))
            If Not oJValue Is Nothing Then objCarBill.CarCode = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarBodyCode"))
            If Not oJValue Is Nothing Then objCarBill.CarBodyCode = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarTypeNo"))
            If Not oJValue Is Nothing Then objCarBill.CarTypeNo = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("EscortNo"))
            If Not oJValue Is Nothing Then objCarBill.EscortNo = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("DriverNo"))
            If Not oJValue Is Nothing Then objCarBill.DriverNo = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("DriverMobile"))
            If Not oJValue Is Nothing Then objCarBill.DriverMobile = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("ReceiptCode"))
            If Not oJValue Is Nothing Then objCarBill.ReceiptCode = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("SubDriverNo"))
            If Not oJValue Is Nothing Then objCarBill.SubDriverNo = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarTotalQty"))
            If Not oJValue Is Nothing Then objCarBill.CarTotalQty = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarTotalWT"))
            If Not oJValue Is Nothing Then objCarBill.CarTotalWT = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarTotalVol"))
            If Not oJValue Is Nothing Then objCarBill.CarTotalVol = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarTotalPkg"))
            If Not oJValue Is Nothing Then objCarBill.CarTotalPkg = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("CarPreDepartDate"))
            ' Every date field uses CDate on the JSON text, so the value must be in a format CDate
            ' accepts under the current culture. Otherwise the Catch block handles it.
            If Not oJValue Is Nothing Then objCarBill.CarPreDepartDate = CDate(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarActDepartDate"))
            If Not oJValue Is Nothing Then objCarBill.CarActDepartDate = CDate(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarPreArrDate"))
            If Not oJValue Is Nothing Then objCarBill.CarPreArrDate = CDate(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarActArrDate"))
            If Not oJValue Is Nothing Then objCarBill.CarActArrDate = CDate(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarPreOutStkDate"))
            If Not oJValue Is Nothing Then objCarBill.CarPreOutStkDate = CDate(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarBillType"))
            If Not oJValue Is Nothing Then objCarBill.CarBillType = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("MakingDate"))
            If Not oJValue Is Nothing Then objCarBill.MakingDate = CDate(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("MakingPersonNo"))
            If Not oJValue Is Nothing Then objCarBill.MakingPersonNo = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("StowageFlag"))
            If Not oJValue Is Nothing Then objCarBill.StowageFlag = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("StowagePersonNo"))
            If Not oJValue Is Nothing Then objCarBill.StowagePersonNo = oJValue.ToString

            oJValue = oJT.Item(SubMakeInKeyWord("StowageDate"))
            If Not oJValue Is Nothing Then objCarBill.StowageDate = CDate(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarRoadType"))
            If Not oJValue Is Nothing Then objCarBill.CarRoadType = CInt(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarBillOpType"))
            If Not oJValue Is Nothing Then objCarBill.CarBillOpType = CInt(oJValue.ToString)

            oJValue = oJT.Item(SubMakeInKeyWord("CarBillNote"))
            If Not oJValue Is Nothing Then objCarBill.CarBillNote = oJValue.ToString

            Dim objGetItem As New Fennoza.AWTruckMain.TrkStockItem
            objGetItem.SetService(G_objService)

            '此处是已推送信息
            Dim strTrkStockItemIDListWill As String = ""
            Dim strTrkQtyListWill As String = ""
            Dim strTrkWTListWill As String = ""
            Dim strTrkVolListWill As String = ""

            ' The optional TrkTransBillItem array lists the cargo lines to load onto this trip.
            ' Each element is cast to a JObject, so an element of any other kind throws and ends
            ' the call in the Catch block.
            Dim oJArray As JArray = DirectCast(oJT.Item(SubMakeInKeyWord("TrkTransBillItem")), JArray)
            If Not oJArray Is Nothing Then
                For i As Integer = 0 To oJArray.Count - 1
                    objGetItem = New Fennoza.AWTruckMain.TrkStockItem
                    objGetItem.SetService(G_objService)

                    Dim oJT2 As JObject = DirectCast(oJArray(i), JObject)

                    ' lOrderBillID stays 0 when an element has no SubOrderBillCode. Such an
                    ' element is then skipped without error and adds nothing to the lists.
                    Dim lOrderBillID As Integer = 0
                    Dim strOrderBillCode As String = ""

                    oJValue = oJT2.Item(SubMakeInKeyWord("SubOrderBillCode"))
                    Dim strWhere As String = ""
                    Dim dt2 As DataTable = Nothing
                    If Not oJValue Is Nothing Then
                        strWhere = "Select SvcOrderBill.OrderBillID From SvcOrderBill where OrderBillCode='" & Replace(oJValue.ToString, "'", "''") & "'"
                        dt2 = G_objService.DB_ExecSelectSQLTable(strWhere, False)
                        ' An unknown order code stops the whole receive before SaveToDB. Nothing
                        ' is saved for the trip, and MainKey names the missing order.
                        If Not dt2.Rows.Count > 0 Then
                            oResult.OK = False
                            oResult.MainKey = oJValue.ToString
                            oResult.ErrorMessage = "未查询到该订单 " & oJValue.ToString & " 信息！"
                            Return False
                        Else
                            lOrderBillID = G_objService.SB_MyVal(dt2.Rows(0).Item("OrderBillID"))
                            strOrderBillCode = oJValue.ToString
                        End If
                    End If

                    ' Cargo name and style default to empty text and the amounts default to 0 when
                    ' absent. The stock lookup then matches a cargo item whose name or style is
                    ' literally empty.
                    If lOrderBillID > 0 Then
                        Dim strCargoName As String = ""
                        Dim strCargoItemStyleNo As String = ""

                        Dim decTransItemQty As Decimal = 0
                        Dim decTransItemWT As Decimal = 0
                        Dim decTransItemVol As Decimal = 0

                        oJValue = oJT2.Item(SubMakeInKeyWord("TrkCargoName"))
                        If Not oJValue Is Nothing Then strCargoName = oJValue.ToString

                        oJValue = oJT2.Item(SubMakeInKeyWord("CargoItemStyleNo"))
                        If Not oJValue Is Nothing Then strCargoItemStyleNo = oJValue.ToString

                        oJValue = oJT2.Item(SubMakeInKeyWord("TransItemQty"))
                        If Not oJValue Is Nothing Then decTransItemQty = CDec(oJValue.ToString)

                        oJValue = oJT2.Item(SubMakeInKeyWord("TransItemWT"))
                        If Not oJValue Is Nothing Then decTransItemWT = CDec(oJValue.ToString)

                        oJValue = oJT2.Item(SubMakeInKeyWord("TransItemVol"))
                        If Not oJValue Is Nothing Then decTransItemVol = CDec(oJValue.ToString)


                        ' Finds a stock item for the same order, cargo name and cargo style whose
                        ' remaining weight (StockItemInWT minus StockItemOutWT) is positive and at
                        ' least the requested weight. For example, In 1000 and Out 400 leave 600,
                        ' so a request of 500 matches and a request of 700 does not.
                        strWhere = ""
                        strWhere &= vbCrLf & "Select"
                        strWhere &= vbCrLf & vbTab & "TrkStockItem.TrkStockItemID"
                        strWhere &= vbCrLf & "From "
                        strWhere &= vbCrLf & vbTab & "SvcOrderBill "
                        strWhere &= vbCrLf & vbTab & "Inner Join TrkCargoItem On SvcOrderBill.OrderBillID = TrkCargoItem.OrderBillID"
                        strWhere = strWhere & vbCrLf & vbTab & "And SvcOrderBill.OrderBillID=" & lOrderBillID
                        strWhere = strWhere & vbCrLf & vbTab & "And TrkCargoItem.TrkCargoName='" & Replace(strCargoName, "'", "''") & "'"
                        strWhere = strWhere & vbCrLf & vbTab & "And TrkCargoItem.CargoItemStyleNo='" & Replace(strCargoItemStyleNo, "'", "''") & "'"
                        strWhere &= vbCrLf & vbTab & "Inner Join TrkStock On SvcOrderBill.OrderBillID = TrkStock.OrderBillID"
                        strWhere &= vbCrLf & vbTab & "Inner Join TrkStockItem On TrkStock.TrkStockID = TrkStockItem.TrkStockID"
                        strWhere &= vbCrLf & vbTab & "And TrkStockItem.TrkCargoItemID = TrkCargoItem.TrkCargoItemID"
                        strWhere &= vbCrLf & "Where "
                        strWhere &= vbCrLf & "    TrkStockItem.StockItemInWT-TrkStockItem.StockItemOutWT>0 "
                        strWhere = strWhere & vbCrLf & vbTab & "And TrkStockItem.StockItemInWT-TrkStockItem.StockItemOutWT >=" & decTransItemWT

                        ' With no qualifying stock item, the receive fails before saving and
                        ' writes the SQL to the debug log. When several rows qualify, only the
                        ' first returned is used. Two JSON lines for the same cargo can pick the
                        ' same stock item, because the remaining weight is checked per line, not
                        ' against what earlier lines took.
                        dt2 = G_objService.DB_ExecSelectSQLTable(strWhere, False)
                        If Not dt2.Rows.Count > 0 Then
                            oResult.OK = False
                            oResult.MainKey = strOrderBillCode
                            oResult.ErrorMessage = "查询该订单 " & strOrderBillCode & " 信息出现错误！"
                            G_objService.Sys_WriteDebug("错误SQL", strWhere)
                            Return False
                        Else
                            ' The four lists grow in step, one entry per matched line, so position
                            ' i in each refers to the same loading. For example, stock items 101
                            ' and 205 with quantities 3 and 5 give "101,205" and "3,5". The
                            ' Decimal amounts become text through the implicit string conversion.
                            If strTrkStockItemIDListWill.Length = 0 Then
                                strTrkStockItemIDListWill = dt2.Rows(0).Item("TrkStockItemID")
                            Else
                                strTrkStockItemIDListWill = strTrkStockItemIDListWill & "," & dt2.Rows(0).Item("TrkStockItemID")
                            End If

                            If strTrkQtyListWill.Length = 0 Then
                                strTrkQtyListWill = decTransItemQty
                            Else
                                strTrkQtyListWill = strTrkQtyListWill & "," & decTransItemQty
                            End If

                            If strTrkWTListWill.Length = 0 Then
                                strTrkWTListWill = decTransItemWT
                            Else
                                strTrkWTListWill = strTrkWTListWill & "," & decTransItemWT
                            End If

                            If strTrkVolListWill.Length = 0 Then
                                strTrkVolListWill = decTransItemVol
                            Else
                                strTrkVolListWill = strTrkVolListWill & "," & decTransItemVol
                            End If
                        End If
                    End If

                Next

            End If

            ' SaveToDB runs only after every listed line has matched a stock item. This gives the
            ' trip its TrkCarBillID, which the node log, the loadings and the order lookup below
            ' all need.
            If objCarBill.SaveToDB() Then
                Dim objNode As New Fennoza.AWTruckMain.SvcOrderNode
                objNode.SetService(G_objService)
                ' Records a trip-creation node against the saved trip. The first argument is
                ' passed as -1 rather than an order ID.
                objNode.MakeEachSave(-1, objCarBill.TrkCarBillID, AWSysPrevlige.SysAccLog.LogType.LTOpCBNew, Now(), "")

                Dim bLoadFailed As Boolean = False
                ' This depends only on the array being present. If no element matched, the lists
                ' are empty and the loop runs for whatever count the empty list yields.
                If Not oJArray Is Nothing Then  '如有配载
                    ' The lists are read back by position, starting at 1 and going up to the
                    ' returned count. The four values at one position are parsed with CInt and
                    ' CDec, turning the text built above back into numbers.
                    Dim lCount As Integer = CInt(G_objService.SB_SeperateGetCount(strTrkStockItemIDListWill, ","))
                    For i As Integer = 1 To lCount
                        Dim lTrkStockItemID As Integer = CInt(G_objService.SB_SeperateGetItem(strTrkStockItemIDListWill, i, ","))
                        Dim decIQty As Decimal = CDec(G_objService.SB_SeperateGetItem(strTrkQtyListWill, i, ","))
                        Dim decIWT As Decimal = CDec(G_objService.SB_SeperateGetItem(strTrkWTListWill, i, ","))
                        Dim decIVol As Decimal = CDec(G_objService.SB_SeperateGetItem(strTrkVolListWill, i, ","))

                        ' A return of 0 means the loading failed. The error is logged and recorded
                        ' in oResult, the remaining items are still processed, and the function
                        ' returns False.
                        If objCarBill.SubMakeCarStockItem(objCarBill.TrkCarBillID, lTrkStockItemID, decIQty, decIWT, decIVol) = 0 Then
                            G_objService.Sys_WriteDebug(" 运单配载错误", objCarBill.ErrorMessage)
                            bLoadFailed = True

                            oResult.OK = False
                            oResult.MainKey = objCarBill.CarBillFlowNo
                            oResult.ErrorMessage = objCarBill.ErrorMessage
                        End If
                    Next
                End If


                Dim strCBsql As String = ""
                Dim dt As DataTable = Nothing
                Dim strSqlupdate2 As String = ""
                ' The partner database is matched on this trip's CarBillCode. If no row is found
                ' there, the function returns False without changing oResult, and the trip and
                ' loadings saved above remain.
                strCBsql = "Select TrkCarBillID From AWCargoWebZT.dbo.TrkCarBill  Where CarBillCode='" & Replace(objCarBill.CarBillCode, "'", "''") & "'"
                dt = G_objService.DB_ExecSelectSQLTable(strCBsql, False)
                If dt.Rows.Count > 0 Then
                    Dim TrkCarBillID As Integer = dt.Rows(0).Item("TrkCarBillID")
                    ' The other database's row is found by its own TrkCarBillID and receives the
                    ' CarBillStatus just saved. The statement text is handed to
                    ' MakeEDIUpdateCarBillInfo together with the local trip ID.
                    strSqlupdate2 = "Update AWCargoWebZT.dbo.TrkCarBill  Set CarBillStatus=" & CInt(objCarBill.CarBillStatus) & " where  TrkCarBillID=" & TrkCarBillID
                    MakeEDIUpdateCarBillInfo(G_objService, objCarBill.TrkCarBillID, strSqlupdate2)


                    ' The orders linked to this trip are read through TrkTransBill rows carrying
                    ' the local trip ID. Each one gets an access-log entry and an order update
                    ' pushed with its StatusOrderBillType.
                    Dim strReveSQL As String = "Select TrkTransBill.OrderBillID,SvcOrderBill.StatusOrderBillType From TrkTransBill Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID where TrkTransBill.TrkCarBillID=" & objCarBill.TrkCarBillID
                    Dim dt1 As DataTable = G_objService.DB_ExecSelectSQLTable(strReveSQL, False)

                    Dim objTruckAccLog As New AWSysPrevlige.SysAccLog
                    objTruckAccLog.SetService(G_objService)

                    If dt1.Rows.Count > 0 Then
                        For i As Integer = 0 To dt1.Rows.Count - 1
                            ' One log object is reused for every row. ClearData resets it before
                            ' each new entry is filled and saved.
                            objTruckAccLog.ClearData(False)
                            objTruckAccLog.OperateDate = Now()
                            objTruckAccLog.OperatePersonNo = G_objService.LG_GetParaStr(AWSysPrevlige.SysConst.Paras.LoginSerialNo)
                            objTruckAccLog.OperateNote = "运输单" & objCarBill.CarBillFlowNo & " 装车车操作，数据已推送至远帆"
                            objTruckAccLog.OrderBillID = dt1.Rows(i).Item("OrderBillID")
                            ' This log type and the note text are the same as in the departure
                            ' push below, except for the note naming the loading step.
                            objTruckAccLog.AccLogType = 182
                            objTruckAccLog.SaveToDB()

                            MakeEDIUpdateOrderBillInfo(G_objService, dt1.Rows(i).Item("OrderBillID"), dt1.Rows(i).Item("StatusOrderBillType"))
                        Next

                    End If
                Else
                    Return False
                End If
                ' A failed loading is reported only after the status push and the order logs have
                ' already run. oResult then keeps the error of the last loading that failed.
                If bLoadFailed Then Return False

                ' On success, oResult carries the local trip ID in MainID and the trip's flow
                ' number in MainKey.
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = objCarBill.TrkCarBillID
                oResult.MainKey = objCarBill.CarBillFlowNo
                Return True

            Else
                ' When SaveToDB fails, no loadings or pushes happen. The object's ErrorMessage is
                ' logged and returned in oResult.
                G_objService.Sys_WriteDebug(" 运单保存错误", objCarBill.ErrorMessage)
                oResult.OK = False
                oResult.MainKey = objCarBill.CarBillFlowNo
                oResult.ErrorMessage = objCarBill.ErrorMessage
                Return False
            End If
        Catch ex As Exception
            G_objService.Sys_WriteDebug("SubEDI_TMSToZTCarBillReceive", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            Return False
        End Try
    End Function

    '向系统推送数据接口1-车辆发车操作
    Public Function SubEDI_TMSToZTCarBillDepPush(ByVal strMethod As String, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String, ByVal lMyInCarBillID As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean

        '推送模式- Execute  调用  Notify 通知
        ' Pushes a trip's stored status to the partner database and logs the push on each linked
        ' order. It returns False if the trip does not load or has no partner row.

        Dim objTruckCarBill As New Fennoza.AWTruckMain.TrkCarBill
        ' The service must be set on the trip object before LoadFromDB, as in the receive
        ' function.
        objTruckCarBill.SetService(G_objService)

        Dim strSqlupdate As String = ""

        ' An ID that does not load returns False straight away, and nothing is written anywhere.
        If objTruckCarBill.LoadFromDB(lMyInCarBillID) Then

            '更新CarBillStatus[ 0-车辆配载 1-车辆装车 2-车辆发车 ]
            Dim strCBsql As String = "Select TrkCarBillID From AWCargoWebZT.dbo.TrkCarBill  Where CarBillCode='" & Replace(objTruckCarBill.CarBillFlowNo, "'", "''") & "'"
            Dim dt1 As DataTable = G_objService.DB_ExecSelectSQLTable(strCBsql, False)
            If dt1.Rows.Count > 0 Then
                Dim TrkCarBillID As Integer = dt1.Rows(0).Item("TrkCarBillID")
                ' The status written is whatever is stored on the trip when it is loaded. This
                ' push does not change it.
                strSqlupdate = "Update AWCargoWebZT.dbo.TrkCarBill  Set CarBillStatus=" & CInt(objTruckCarBill.CarBillStatus) & " where TrkCarBillID=" & TrkCarBillID
                MakeEDIUpdateCarBillInfo(G_objService, lMyInCarBillID, strSqlupdate)

                ' This is the same order lookup and logging sequence as after a receive, keyed by
                ' the passed trip ID. Only the note text differs.
                Dim strReveSQL As String = "Select TrkTransBill.OrderBillID,SvcOrderBill.StatusOrderBillType From TrkTransBill Inner Join SvcOrderBill On TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID where TrkTransBill.TrkCarBillID=" & lMyInCarBillID
                Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strReveSQL, False)

                Dim objTruckAccLog As New AWSysPrevlige.SysAccLog
                objTruckAccLog.SetService(G_objService)

                ' When no orders are linked, no logs are written and the function still returns
                ' True once the status update has been issued.
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        objTruckAccLog.ClearData(False)
                        objTruckAccLog.OperateDate = Now()
                        objTruckAccLog.OperatePersonNo = G_objService.LG_GetParaStr(AWSysPrevlige.SysConst.Paras.LoginSerialNo)
                        ' Each linked order gets its own log entry naming the trip's flow number.
                        ' MakeEDIUpdateOrderBillInfo is then called with that order's current
                        ' StatusOrderBillType.
                        objTruckAccLog.OperateNote = "运输单" & objTruckCarBill.CarBillFlowNo & " 发车操作，数据已推送至远帆"
                        objTruckAccLog.OrderBillID = dt.Rows(i).Item("OrderBillID")
                        objTruckAccLog.AccLogType = 182
                        objTruckAccLog.SaveToDB()

                        MakeEDIUpdateOrderBillInfo(G_objService, dt.Rows(i).Item("OrderBillID"), dt.Rows(i).Item("StatusOrderBillType"))
                    Next

                End If
            Else
                Return False
            End If
            ' True means the trip loaded, a row was found in the other database, and the status
            ' update and order updates were issued. The outcome of those individual calls is not
            ' checked here.
            Return True


        Else
            Return False
        End If
    End Function

    '********************************************************************************
    '车次处理接口结束
    '********************************************************************************


End Module
