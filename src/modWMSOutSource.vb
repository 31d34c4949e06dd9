' Four EDI routines exchange warehouse orders with an outside warehouse as JSON. The two import
' routines parse an incoming message, find the order bill it names and act on it. One builds an
' inbound main whose items must each match a pre-advised item on that bill. The other builds an
' outbound plan and runs automatic allocation. The two export routines load a whole bill, refuse
' it while its close flag is 0, write the header and its pre-advised items as JSON, post the text
' through SubHTTPPostData and mark the bill as sent when the post succeeds. Every routine reports
' through the ByRef EDIResult, and a SysEDIOpMain log entry is written at the end of the normal
' path, on a JSON parse failure and in the Catch blocks.
Option Strict Off
Option Explicit On
Imports AWSysBase
Imports ADODB
Imports Fennoza.AWSysPrevlige
Imports Fennoza.AWWMSMain
Imports AWSvcMain
Imports System.IO
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Module modWMSOutSource
    ''' <summary>
    ''' Returns oResult.OK and fills oResult with the outcome. The steps run in this order: parse,
    ''' find the bill by OrderCode, create an inbound main, set its date, reload it, read the item
    ''' array, check every item, save the items, then assign pallet locations. lEDIOpTypeIdx and
    ''' strNote are only passed on to the EDI log entry.
    ''' </summary>
    Public Function SubEDI_WMSOSImpReceived(ByRef G_objService As SysServer, ByVal strEDI As String, ByRef oResult As EDIResult, ByVal lEDIOpTypeIdx As Integer, ByVal strNote As String) As Boolean
        Dim oEDIOp As New SysEDIOpMain
        oEDIOp.SetService(G_objService)
        Try
            Dim jso As JObject
            Dim jsa As JArray
            Dim jst As JToken
            ' Stays -1 until an inbound main is created. The parse-failure and Catch log entries
            ' are written with -1 as the record id rather than this value.
            Dim lInMainId As Integer = -1
            Dim lOBLID As Integer
            Dim strOrderCode As String = ""
            Dim strErr As String = ""
            ' Malformed JSON makes Newtonsoft throw, which lands in the Catch below. Top-level
            ' text that is not an object fails the late-bound conversion to JObject and also ends
            ' in the Catch. Only a result of Nothing reaches the IsNothing check.
            jso = JsonConvert.DeserializeObject(strEDI)
            If IsNothing(jso) Then
                oResult.OK = False
                strErr = "解析Json错误！"
                oResult.ErrorMessage = strErr
                oEDIOp.MakeEDIResult(lEDIOpTypeIdx, True, 0, strErr, -1, -1, "", strEDI, oResult.MakeResult(0), "", 0)
                Return False
            End If
            Dim objFun As New WMSFunMain
            objFun.SetService(G_objService)
            Dim objInMain As New WMSInMain
            objInMain.SetService(G_objService)
            ' Every key is looked up through SubMakeInKeyWord. A JObject indexer yields Nothing
            ' for an absent key, which is why each field read is guarded by IsNothing.
            jst = jso(SubMakeInKeyWord("OrderCode"))
            If Not IsNothing(jst) Then
                strOrderCode = jst.ToString
                ' The message's OrderCode is compared with the CustomerCode of the bill's order
                ' customer, not with the bill code. This is the value SubEDI_WMSOSExpOBLIn sends
                ' as OrderCode. Single quotes are doubled before the value goes into the SQL text.
                ' When several bills match, only the first row is used.
                Dim rs As Recordset = G_objService.DB_ExecSelectSQL("select OrderBillID from SvcOrderBill,SvcOrderCustomer where svcorderbill.OrderCustomerID=svcordercustomer.OrderCustomerID and CustomerCode='" & Replace(strOrderCode, "'", "''") & "'", False)
                If Not rs.EOF Then
                    lOBLID = G_objService.SB_MyVal(rs.Fields("OrderBillID").Value)
                    ' The inbound main is created from the bill without items, because the items
                    ' come from the message. A result that is not greater than 0 is treated as
                    ' failure, and the error text then comes from objFun.
                    lInMainId = objFun.MakeOBLToInMainWithOutItem(lOBLID)
                    If lInMainId > 0 Then
                        jst = jso(SubMakeInKeyWord("InDate"))
                        If Not IsNothing(jst) Then
                            ' The date is written straight to the table before LoadFromDB runs.
                            ' Reloading afterwards leaves objInMain holding the stored date. If
                            ' the order were reversed, the load would not reflect this update.
                            objInMain.InMainDate = G_objService.DB_MyDate(jst.ToString)
                            G_objService.DB_ExecUpdateSQL("update WMSInMain set InMainDate='" & objInMain.InMainDate & "' where InMainID=" & lInMainId, False)
                        End If
                        ' Loading fills fields used further down, such as CustomerCode, which is
                        ' copied into each item and used in the error message of the pre-advice
                        ' check.
                        If objInMain.LoadFromDB(lInMainId) Then
                            Dim arryItems As New ArrayList
                            Dim objInItem As New WMSInItem
                            objInItem.SetService(G_objService)
                            Dim k As Integer
                            ' With no CgoItems key, jsa stays Nothing, arryItems stays empty and
                            ' both item loops do nothing. Processing then goes straight to pallet
                            ' locations.
                            jsa = jso(SubMakeInKeyWord("CgoItems"))
                            If Not IsNothing(jsa) Then
                                For k = 0 To jsa.Count - 1
                                    ' A new WMSInItem is made on every pass because the ArrayList
                                    ' holds references. Reusing one object would leave every entry
                                    ' pointing at the last item read.
                                    objInItem = New WMSInItem
                                    objInItem.SetService(G_objService)
                                    ' Each array element must be a JSON object. Any other element
                                    ' fails this conversion and the whole message ends in the
                                    ' Catch.
                                    Dim oitem As JObject = jsa(k)
                                    jst = oitem(SubMakeInKeyWord("CgoNo"))
                                    If Not IsNothing(jst) Then objInItem.InItemCargoNo = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoName"))
                                    If Not IsNothing(jst) Then objInItem.InItemCargoName = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoBarCode"))
                                    If Not IsNothing(jst) Then objInItem.InItemCode = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoQty"))
                                    If Not IsNothing(jst) Then objInItem.InItemQty = G_objService.SB_MyVal(jst.ToString)
                                    ' Runs after cargo number, name, barcode and quantity are set,
                                    ' and before the remaining fields. Any later field present in
                                    ' the message is therefore assigned after whatever this call
                                    ' fills in.
                                    objInItem.MakeDefFromMaterial()
                                    jst = oitem(SubMakeInKeyWord("CgoType"))
                                    If Not IsNothing(jst) Then objInItem.InItemStatus = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoPackage"))
                                    If Not IsNothing(jst) Then objInItem.PackageName = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoPackageNo"))
                                    If Not IsNothing(jst) Then objInItem.PackageNo = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoWt"))
                                    If Not IsNothing(jst) Then
                                        objInItem.InItemWeight = G_objService.SB_MyVal(jst.ToString)
                                        ' Total weight is quantity times unit weight, using
                                        ' InItemQty as it stands at this point. For example,
                                        ' CgoQty 10 and CgoWt 2.5 give InItemTolWt 25. Without
                                        ' CgoWt neither value is touched here.
                                        objInItem.InItemTolWt = objInItem.InItemQty * objInItem.InItemWeight
                                    End If
                                    jst = oitem(SubMakeInKeyWord("CgoVol"))
                                    If Not IsNothing(jst) Then
                                        objInItem.InItemVolumn = G_objService.SB_MyVal(jst.ToString)
                                        ' Total volume follows the same rule. For example,
                                        ' quantity 4 and CgoVol 0.5 give InItemTolVol 2.
                                        objInItem.InItemTolVol = objInItem.InItemQty * objInItem.InItemVolumn
                                    End If
                                    jst = oitem(SubMakeInKeyWord("CgoPrice"))
                                    ' Price goes through CDec instead of SB_MyVal. Text that CDec
                                    ' cannot convert throws, and the whole message ends in the
                                    ' Catch without saving anything.
                                    If Not IsNothing(jst) Then objInItem.InItemPri = CDec(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoAmount"))
                                    If Not IsNothing(jst) Then objInItem.InItemAmount = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoNote"))
                                    If Not IsNothing(jst) Then objInItem.InItemNote = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoPkgQty"))
                                    If Not IsNothing(jst) Then objInItem.InPackageQty = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoQtyPerPkg"))
                                    If Not IsNothing(jst) Then objInItem.InQtyPerPackage = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoCodeNo"))
                                    If Not IsNothing(jst) Then objInItem.InItemCodeNo = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoStyleNo"))
                                    If Not IsNothing(jst) Then objInItem.InItemStyleNo = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoMatch1Type"))
                                    If Not IsNothing(jst) Then objInItem.InItemMatch1Type = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoMatch1No"))
                                    If Not IsNothing(jst) Then objInItem.InItemMatch1No = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoMatch2No"))
                                    If Not IsNothing(jst) Then objInItem.InItemMatch2No = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoModel"))
                                    If Not IsNothing(jst) Then objInItem.InItemCargoModel = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoColor"))
                                    If Not IsNothing(jst) Then objInItem.InItemColor = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoMatch3No"))
                                    If Not IsNothing(jst) Then objInItem.InItemMatch3No = jst.ToString
                                    ' Match number 4 is always taken from the loaded inbound
                                    ' main's customer code, so a CgoMatch4No key in the message is
                                    ' never read.
                                    objInItem.InItemMatch4No = objInMain.CustomerCode
                                    jst = oitem(SubMakeInKeyWord("CgoMatch5No"))
                                    If Not IsNothing(jst) Then objInItem.InItemMatch5No = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoNetWt"))
                                    If Not IsNothing(jst) Then objInItem.InItemNetWt = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoHSCode"))
                                    If Not IsNothing(jst) Then objInItem.InItemHSCode = jst.ToString
                                    jst = oitem(SubMakeInKeyWord("CgoLossQty"))
                                    If Not IsNothing(jst) Then objInItem.InItemLossQty = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoLossWt"))
                                    If Not IsNothing(jst) Then objInItem.InItemLossWt = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoBrokenQty"))
                                    If Not IsNothing(jst) Then objInItem.InItemBrokenQty = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoActualLossQty"))
                                    If Not IsNothing(jst) Then objInItem.InItemActualLossQty = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoActualLossWt"))
                                    If Not IsNothing(jst) Then objInItem.InItemActualLossWt = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoCompensationWt"))
                                    If Not IsNothing(jst) Then objInItem.InCompensationWt = G_objService.SB_MyVal(jst.ToString)
                                    jst = oitem(SubMakeInKeyWord("CgoCompensationAmount"))
                                    If Not IsNothing(jst) Then objInItem.InCompensationAmount = G_objService.SB_MyVal(jst.ToString)
                                    arryItems.Add(objInItem)
                                Next
                            End If
                            ' Every item is checked before any item is saved. One item with no
                            ' cargo number, or with no pre-advised match, therefore rejects the
                            ' message with none of its items saved, and removes the inbound main
                            ' made above.
                            For k = 0 To arryItems.Count - 1
                                objInItem = arryItems(k)
                                If objInItem.InItemCargoNo.Length = 0 Then
                                    oResult.OK = False
                                    oResult.ErrorMessage = "商品" & objInItem.InItemCargoName & "编号不能为空！"
                                    objInMain.Delete(lInMainId)
                                    Return False
                                End If
                                ' A received item counts as pre-advised only if a WMSInPreItem row
                                ' on the same bill has the same cargo number, match number 1 and
                                ' match number 5. All three strings must match, and empty strings
                                ' only match empty strings.
                                rs = G_objService.DB_ExecSelectSQL("select InPreItemID from WMSInPreItem where InPreItemCargoNo='" & Replace(objInItem.InItemCargoNo, "'", "''") & "' and InPreItemMatch1No='" & Replace(objInItem.InItemMatch1No, "'", "''") & "' and InPreItemMatch5No='" & Replace(objInItem.InItemMatch5No, "'", "''") & "' and OrderBillID=" & lOBLID, False)
                                If rs.EOF Then
                                    oResult.OK = False
                                    oResult.ErrorMessage = "PO：" & objInMain.CustomerCode & "下没有此商品：" & objInItem.InItemCargoName & "！"
                                    objInMain.Delete(lInMainId)
                                    Return False
                                End If
                            Next
                            ' When jsa is Nothing the list is empty, so this guard makes no
                            ' difference to the count. It only skips the loop.
                            If Not IsNothing(jsa) Then
                                For k = 0 To arryItems.Count - 1
                                    objInItem = arryItems(k)
                                    ' The inbound main and bill ids are assigned only now, after
                                    ' the checks have passed. This is the only place items are
                                    ' tied to this inbound main.
                                    objInItem.InMainID = lInMainId
                                    objInItem.OrderBillID = lOBLID
                                    ' A failing save returns at once. Items saved earlier in this
                                    ' loop, and the inbound main itself, stay in the database. No
                                    ' log entry is written on this path.
                                    If Not objInItem.SaveToDB() Then
                                        oResult.OK = False
                                        oResult.ErrorMessage = strOrderCode & "收货失败！" & objInItem.ErrorMessage
                                        Return False
                                    End If
                                Next
                            End If
                            ' Pallet locations are assigned only after every item has been saved.
                            ' This call alone decides the OK flag for a message that got this far.
                            If objInMain.MakePalletDefLocation(lInMainId) Then
                                oResult.OK = True
                                oResult.ErrorMessage = strOrderCode & "收货成功！"
                            Else
                                oResult.OK = False
                                oResult.ErrorMessage = strOrderCode & "收货失败！" & objInMain.ErrorMessage
                            End If
                        Else
                            ' Reached when the reload of the inbound main fails. The result is
                            ' false, but control still falls through to the log entry below.
                            oResult.OK = False
                            oResult.ErrorMessage = strOrderCode & "装载数据错误！" & objInMain.ErrorMessage
                        End If
                    Else
                        oResult.OK = False
                        oResult.ErrorMessage = strOrderCode & "收货失败！" & objFun.ErrorMessage
                        Return False
                    End If
                Else
                    oResult.OK = False
                    oResult.ErrorMessage = strOrderCode & "未找到！" '没找到主单号
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.ErrorMessage = "报文未找到OrderCode字段！"
                Return False
            End If
            ' The status argument is 1 or 0 from oResult.OK. The created inbound main id and the
            ' order code are recorded with the raw message and the serialized result.
            oEDIOp.MakeEDIResult(lEDIOpTypeIdx, True, IIf(oResult.OK, 1, 0), strErr, lInMainId, -1, strOrderCode, strEDI, oResult.MakeResult(0), strNote, 1)
            Return oResult.OK
        Catch ex As Exception
            ' Any exception, including a failed conversion of a JSON value, is written to the
            ' debug log together with the full message text.
            G_objService.Sys_WriteDebug("SubEDI_WMSImpReceived", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            oEDIOp.MakeEDIResult(lEDIOpTypeIdx, True, 0, oResult.ErrorMessage, -1, -1, "", strEDI, oResult.MakeResult(0), strNote, 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the outbound-to-warehouse JSON for one inbound bill and posts it. The return value is
    ''' the post result. False is returned without logging when the bill does not load or its close
    ''' flag is 0.
    ''' </summary>
    Public Function SubEDI_WMSOSExpOBLIn(ByVal strMethod As String, ByRef G_objService As SysServer, ByVal strCustomerNo As String, ByVal lMyInOBLID As Integer, _
                ByRef oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        Dim MyEDIOp As New SysEDIOpMain
        MyEDIOp.SetService(G_objService)
        Dim objOBLFull As New SvcCBWholeBill
        objOBLFull.SetService(G_objService)
        ' The JSON is streamed into a StringWriter. The Flush near the end must run before the
        ' text is read back, or buffered output could be missing.
        Dim objStringWriter As New StringWriter()
        Dim objJsonWrite As New JsonTextWriter(objStringWriter)
        If objOBLFull.LoadFromDB(lMyInOBLID) Then
            ' A close flag of 0 stops the export before any JSON is written or posted, and no EDI
            ' log entry is made.
            If objOBLFull.Obj_OrderBill.MBLCloseFlag = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "入库订单未审核，不可操作!"
                Return False
            End If
            objJsonWrite.WriteStartObject()
            objJsonWrite.WritePropertyName("WareHouseNo")
            ' Warehouse and department numbers are fixed literals, not values taken from the bill.
            objJsonWrite.WriteValue("Example Warehouse Co.")
            objJsonWrite.WritePropertyName("DepartmentNo")
            objJsonWrite.WriteValue("0101")
            objJsonWrite.WritePropertyName("OrderCode")
            ' The customer code sent here is the value SubEDI_WMSOSImpReceived later looks up when
            ' the warehouse reports goods received.
            objJsonWrite.WriteValue(objOBLFull.Obj_Customer.CustomerCode)
            objJsonWrite.WritePropertyName("OrderInDate")
            ' The .NET custom pattern uses HH, so the hour is written on a 24-hour clock with
            ' seconds, for example 14:05:00.
            objJsonWrite.WriteValue(Format(objOBLFull.Obj_Stock.StockDate, "yyyy-MM-dd HH:mm:ss"))
            objJsonWrite.WritePropertyName("OrderInType")    '订单类型:0=普通入库；1=拣返入库；9=调整入库；
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("RegulatoryType")
            objJsonWrite.WriteValue(objOBLFull.Obj_Air.FreightPayType)
            objJsonWrite.WritePropertyName("SubPayModeType")
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.SubPayModeType)
            objJsonWrite.WritePropertyName("CustomerNo")
            objJsonWrite.WriteValue("Sample Client Co.")
            objJsonWrite.WritePropertyName("CustomerContactor")
            ' Numbers stored on the bill are passed through CvtNoToNameC with the matching
            ' maintain type, so the JSON receives the converted value rather than the raw number.
            objJsonWrite.WriteValue(CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.ContactorMT, objOBLFull.Obj_Customer.ContactorNo))
            objJsonWrite.WritePropertyName("CustomerTel")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("TruckCompanyNo")
            objJsonWrite.WriteValue(CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.TruckCompanyMT, objOBLFull.Obj_Truck.TruckCompanyNo))
            objJsonWrite.WritePropertyName("DriverName")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckDriverName)
            objJsonWrite.WritePropertyName("CarCode")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCode)
            objJsonWrite.WritePropertyName("CarType")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCarType)
            objJsonWrite.WritePropertyName("DriverMobile")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCompanyTel)
            objJsonWrite.WritePropertyName("OrderQty")
            objJsonWrite.WriteValue(objOBLFull.Obj_Quantity.QuantityCount)
            objJsonWrite.WritePropertyName("OrderWt")
            objJsonWrite.WriteValue(objOBLFull.Obj_Quantity.WeightCount)
            objJsonWrite.WritePropertyName("OrderVol")
            objJsonWrite.WriteValue(objOBLFull.Obj_Quantity.VolumnCount)
            objJsonWrite.WritePropertyName("FMSCode")
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.SubOrderBillCode)
            objJsonWrite.WritePropertyName("CustomCode")
            objJsonWrite.WriteValue(objOBLFull.Obj_Custom.DocGetContactor)

            objJsonWrite.WritePropertyName("BLCode")
            ' BLCode comes from DRCode for inbound bills, while the outbound export takes it from
            ' VessleCode.
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.DRCode) '主单
            objJsonWrite.WritePropertyName("VesselName")
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.VessleName) ' 用VesselName代替MBLCode
            objJsonWrite.WritePropertyName("ShippingDate")
            objJsonWrite.WriteValue(Format(objOBLFull.Obj_OrderBill.ShippingDate, "yyyy-MM-dd HH:mm:ss"))
            objJsonWrite.WritePropertyName("PortRegionNo")
            objJsonWrite.WriteValue(CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.RegionMT, objOBLFull.Obj_Port.PortRegionNo))
            objJsonWrite.WritePropertyName("AllContainerChar")
            objJsonWrite.WriteValue(objOBLFull.Obj_Sea.AllContainerChar)

            objJsonWrite.WritePropertyName("OrderNote")
            ' The note is the bill note, a slash, then the converted stock company. For example,
            ' note "Fragile" and company "North" give "Fragile/North", and an empty note gives
            ' "/North".
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.MBLNote & "/" & CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.CompanyMT, objOBLFull.Obj_Stock.StockCompanyNo))

            ' All keep type, number and note fields are always written with fixed zero or empty
            ' values.
            objJsonWrite.WritePropertyName("OrderKeepType1")
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("OrderKeepType2")
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("OrderKeepType3")
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("OrderKeepNo1")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNo2")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNo3")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNote1")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNote2")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNote3")
            objJsonWrite.WriteValue("")

            objJsonWrite.WritePropertyName("CgoItems")
            objJsonWrite.WriteStartArray()  '货物清单头
            Dim strSQL As String
            ' This is an inner join on cargo number equal to material number. A pre-advised item
            ' with no matching material row is left out of CgoItems.
            strSQL = "Select MaterialBarCode,MaterialNameC,WMSInPreItem.* From WMSInPreItem,MTMaterial"  '商品
            strSQL = strSQL & " Where WMSInPreItem.InPreItemCargoNo=MTMaterial.MaterialNo and WMSInPreItem.OrderBillID =" & lMyInOBLID
            Dim rsMyItem As Recordset = G_objService.DB_ExecSelectSQL(strSQL, False)
            ' Each pre-advised row becomes one object in the array. A bill with no rows still
            ' produces an empty CgoItems array.
            Do While Not rsMyItem.EOF
                objJsonWrite.WriteStartObject()   '每一件明细
                objJsonWrite.WritePropertyName("CgoNo")
                objJsonWrite.WriteValue(rsMyItem.Fields("InPreItemCargoNo").Value)
                objJsonWrite.WritePropertyName("CgoName")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("MaterialNameC").Value))
                objJsonWrite.WritePropertyName("CgoType")
                ' Quantity, package, weight and text fields go through SB_MyTrim, while volume,
                ' price, amount, loss and compensation fields go through SB_MyVal. The two groups
                ' may therefore reach the receiver as different JSON value types.
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemStatus").Value))
                objJsonWrite.WritePropertyName("CgoBarCode")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("MaterialBarCode").Value))
                objJsonWrite.WritePropertyName("CgoQty")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemQty").Value))
                objJsonWrite.WritePropertyName("CgoPkgQty")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPrePackageQty").Value))
                objJsonWrite.WritePropertyName("CgoQtyPerPkg")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreQtyPerPackage").Value))
                objJsonWrite.WritePropertyName("CgoPackage")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("PackageName").Value))
                objJsonWrite.WritePropertyName("CgoPackageNo")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("PackageNo").Value))
                objJsonWrite.WritePropertyName("CgoWt")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemWeight").Value))
                objJsonWrite.WritePropertyName("CgoVol")
                ' The SB_MyVal group starts here and covers volume, price, amount and every loss
                ' and compensation field that follows.
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemVolumn").Value))
                objJsonWrite.WritePropertyName("CgoPrice")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemPri").Value))
                objJsonWrite.WritePropertyName("CgoAmount")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemAmount").Value))
                objJsonWrite.WritePropertyName("CgoNote")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemNote").Value))
                objJsonWrite.WritePropertyName("CgoCodeNo")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemCodeNo").Value))
                objJsonWrite.WritePropertyName("CgoStyleNo")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemStyleNo").Value))
                objJsonWrite.WritePropertyName("CgoMatch1Type")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemMatch1Type").Value))
                objJsonWrite.WritePropertyName("CgoMatch1No")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemMatch1No").Value))
                objJsonWrite.WritePropertyName("CgoModel")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemCargoModel").Value))
                objJsonWrite.WritePropertyName("CgoColor")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemColor").Value))
                objJsonWrite.WritePropertyName("CgoMatch3No")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemMatch3No").Value))
                objJsonWrite.WritePropertyName("CgoMatch4No")
                ' Match number 4 is sent from the pre-advised row. On import, that field is
                ' overwritten with the inbound main's customer code.
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemMatch4No").Value))
                objJsonWrite.WritePropertyName("CgoMatch5No")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("InPreItemMatch5No").Value))
                objJsonWrite.WritePropertyName("CgoLossQty")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemLossQty").Value))
                objJsonWrite.WritePropertyName("CgoLossWt")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemLossWt").Value))
                objJsonWrite.WritePropertyName("CgoBrokenQty")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemBrokenQty").Value))
                objJsonWrite.WritePropertyName("CgoActualLossQty")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemActualLossQty").Value))
                objJsonWrite.WritePropertyName("CgoActualLossWt")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreItemActualLossWt").Value))
                objJsonWrite.WritePropertyName("CgoCompensationWt")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreCompensationWt").Value))
                objJsonWrite.WritePropertyName("CgoCompensationAmount")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("InPreCompensationAmount").Value))
                objJsonWrite.WriteEndObject()  '每一件明细结束
                ' Without MoveNext the loop would never reach EOF.
                rsMyItem.MoveNext()
            Loop
            objJsonWrite.WriteEndArray()  '清单体结束
            ' Closes the root object opened at the start. The calls must pair exactly with the
            ' array and object starts, or the writer raises an error.
            objJsonWrite.WriteEndObject() '货物清单头结束
            objJsonWrite.Flush()
            ' Reads the whole text written so far. This is the same string that is posted and
            ' stored in the log.
            Dim strJson As String = objStringWriter.GetStringBuilder().ToString()
            ' OK is set to true once the JSON is built, before the post. A failed upload leaves OK
            ' true, and the upload outcome appears only in the return value and the log entry.
            oResult.OK = True
            oResult.DataContent = strJson
            oResult.MainID = lMyInOBLID
            oResult.MainKey = objOBLFull.Obj_Customer.CustomerCode
            Dim o_SvcResult As New EDIResult
            Dim B_rtn As Boolean
            ' URL, extra parameters and the data parameter name all come from the EDI operation
            ' type. The service's reply is returned in o_SvcResult.DataContent and is stored in
            ' the log entry.
            B_rtn = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, _
                    oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, strJson, o_SvcResult)
            If B_rtn Then
                MyEDIOp.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!", lMyInOBLID, -1, oResult.MainKey, strJson, _
                             o_SvcResult.DataContent, "URL:" & oEDIOpType.MTSendURL, 1)
                ' The bill is marked as sent, with the database server's current time, only when
                ' the post succeeded. A failed post leaves the flag and date unchanged.
                Dim strSQL1 As String = "Update SvcOrderBill Set WebMBLFlag=1,WebMBLDate=GetDate() Where OrderBillID=" & lMyInOBLID
                G_objService.DB_ExecUpdateSQL(strSQL1, False)
            Else
                MyEDIOp.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!", lMyInOBLID, -1, oResult.MainKey, strJson, _
                             o_SvcResult.DataContent, "URL:" & oEDIOpType.MTSendURL, 0)
            End If
            Return B_rtn
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Handles a release message for an outbound bill. It finds the bill, creates an outbound plan,
    ''' then auto-allocates stock. Returns oResult.OK. The log entry at the end is written both when
    ''' allocation succeeds and when it fails.
    ''' </summary>
    Public Function SubEDI_WMSOSImpReleased(ByRef G_objService As SysServer, ByVal strEDI As String, ByRef oResult As EDIResult, ByVal lEDIOpTypeIdx As Integer, ByVal strNote As String) As Boolean
        Dim oEDIOp As New SysEDIOpMain
        oEDIOp.SetService(G_objService)
        Try
            Dim jso As JObject
            Dim jst As JToken
            Dim lOutPreMainId As Integer
            Dim lOBLID As Integer = -1
            Dim strOrderCode As String = ""
            Dim strErr As String = ""
            jso = JsonConvert.DeserializeObject(strEDI)
            If IsNothing(jso) Then
                oResult.OK = False
                strErr = "解析Json错误！"
                oResult.ErrorMessage = strErr
                oEDIOp.MakeEDIResult(lEDIOpTypeIdx, True, 0, strErr, -1, -1, "", strEDI, oResult.MakeResult(0), "", 0)
                Return False
            End If
            Dim objOutPre As New WMSOutPreMain
            objOutPre.SetService(G_objService)
            Dim objFun As New WMSFunMain
            objFun.SetService(G_objService)
            jst = jso(SubMakeInKeyWord("OrderCode"))
            If Not IsNothing(jst) Then
                strOrderCode = jst.ToString
                ' This lookup differs from the received-goods import: it compares OrderCode with
                ' the bill's own OrderBillCode and accepts only bills whose OBLInnerType is 250.
                ' The code sent by SubEDI_WMSOSExpOBLOut is OrderBillCode, so this is the value
                ' matched.
                Dim rs As Recordset = G_objService.DB_ExecSelectSQL("select OrderBillID from SvcOrderBill where OBLInnerType=250 and OrderBillCode='" & Replace(strOrderCode, "'", "''") & "'", False)
                If Not rs.EOF Then
                    lOBLID = G_objService.SB_MyVal(rs.Fields("OrderBillID").Value)
                    ' A value greater than 0 is the new outbound plan id. Anything else returns
                    ' with objFun's error text and no log entry.
                    lOutPreMainId = objFun.MakeOBLOutPreMain(0, lOBLID)
                    If lOutPreMainId > 0 Then
                        ' Allocation runs against the plan just created, with empty strings for
                        ' the three text arguments.
                        If objOutPre.MakeAllocateAuto(0, lOutPreMainId, "", "", "") Then
                            oResult.OK = True
                            oResult.ErrorMessage = strOrderCode & "自动配货成功!"
                        Else
                            oResult.OK = False
                            oResult.ErrorMessage = "生成出库计划成功，自动配货失败!" & objOutPre.ErrorMessage
                            ' After a failed allocation, whatever it left allocated is cancelled.
                            ' The outbound plan itself stays, and the result is false but still
                            ' logged below.
                            objOutPre.MakeAllocateCancel(lOutPreMainId)
                        End If
                    Else
                        oResult.OK = False
                        oResult.ErrorMessage = "生成出库计划失败!" & objFun.ErrorMessage
                        Return False
                    End If
                Else
                    oResult.OK = False
                    oResult.ErrorMessage = strOrderCode & "未找到！" '没找到主单号
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.ErrorMessage = "报文未找到OrderCode字段！"
                Return False
            End If
            ' The plan id is recorded as the record id. On the not-found and plan-failure paths
            ' this line is never reached, because those branches return earlier.
            oEDIOp.MakeEDIResult(lEDIOpTypeIdx, True, IIf(oResult.OK, 1, 0), strErr, lOutPreMainId, -1, strOrderCode, strEDI, oResult.MakeResult(0), strNote, 1)
            Return oResult.OK
        Catch ex As Exception
            G_objService.Sys_WriteDebug("SubEDI_WMSImpReceived", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            ' Any exception ends with a false result and a log entry whose record id is -1. The
            ' error text is prefixed with the JSON-content message.
            oEDIOp.MakeEDIResult(lEDIOpTypeIdx, True, 0, oResult.ErrorMessage, -1, -1, "", strEDI, oResult.MakeResult(0), strNote, 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirrors SubEDI_WMSOSExpOBLIn for an outbound bill. It adds transport type, consignee and
    ''' extra truck company fields, and it sends the bill code instead of the customer code as
    ''' OrderCode. Items are read from WMSOutPreItem.
    ''' </summary>
    Public Function SubEDI_WMSOSExpOBLOut(ByVal strMethod As String, ByRef G_objService As SysServer, ByVal strCustomerNo As String, ByVal lMyOutOBLID As Integer, _
                ByRef oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        Dim MyEDIOp As New SysEDIOpMain
        MyEDIOp.SetService(G_objService)
        Dim objOBLFull As New SvcCBWholeBill
        objOBLFull.SetService(G_objService)
        Dim objStringWriter As New StringWriter()
        Dim objJsonWrite As New JsonTextWriter(objStringWriter)
        If objOBLFull.LoadFromDB(lMyOutOBLID) Then
            ' As with the inbound export, a close flag of 0 stops the export before any JSON is
            ' built and leaves no log entry.
            If objOBLFull.Obj_OrderBill.MBLCloseFlag = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "出库订单未审核，不可操作!"
                Return False
            End If
            objJsonWrite.WriteStartObject()
            objJsonWrite.WritePropertyName("WareHouseNo")
            objJsonWrite.WriteValue("Example Warehouse Co.")
            objJsonWrite.WritePropertyName("DepartmentNo")
            objJsonWrite.WriteValue("0101")
            objJsonWrite.WritePropertyName("OrderCode")
            ' OrderBillCode is the value SubEDI_WMSOSImpReleased later matches when the warehouse
            ' sends the release message back.
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.OrderBillCode)
            objJsonWrite.WritePropertyName("OrderOutDate")
            objJsonWrite.WriteValue(Format(objOBLFull.Obj_Stock.StockDate, "yyyy-MM-dd HH:mm:ss"))
            objJsonWrite.WritePropertyName("OrderOutType")
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("RegulatoryType")
            objJsonWrite.WriteValue(objOBLFull.Obj_Air.FreightPayType)
            objJsonWrite.WritePropertyName("TranSportType")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TransportType)
            objJsonWrite.WritePropertyName("SubPayModeType")
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.SubPayModeType)
            objJsonWrite.WritePropertyName("CustomerNo")
            objJsonWrite.WriteValue("Sample Client Co.")
            objJsonWrite.WritePropertyName("CustomerContactor")
            objJsonWrite.WriteValue(CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.ContactorMT, objOBLFull.Obj_Customer.ContactorNo))
            objJsonWrite.WritePropertyName("CustomerTel")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("TruckCompanyNo")
            objJsonWrite.WriteValue(CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.TruckCompanyMT, objOBLFull.Obj_Truck.TruckCompanyNo))
            objJsonWrite.WritePropertyName("TruckCompanyTel")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCompanyEmail)
            objJsonWrite.WritePropertyName("TruckCompanyCard")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCompanyFax)
            objJsonWrite.WritePropertyName("DriverName")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckDriverName)
            objJsonWrite.WritePropertyName("CarCode")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCode)
            objJsonWrite.WritePropertyName("CarType")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCarType)
            objJsonWrite.WritePropertyName("DriverMobile")
            objJsonWrite.WriteValue(objOBLFull.Obj_Truck.TruckCompanyTel)
            objJsonWrite.WritePropertyName("ConsigneeNo")
            ' The consignee number is converted through CvtNoToNameC, while the Consignee field
            ' that follows is written as stored on the bill.
            objJsonWrite.WriteValue(CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.ConsigneeMT, objOBLFull.Obj_Shipper.ConsigneeNo))
            objJsonWrite.WritePropertyName("Consignee")
            objJsonWrite.WriteValue(objOBLFull.Obj_Shipper.Consignee)
            objJsonWrite.WritePropertyName("OrderQty")
            objJsonWrite.WriteValue(objOBLFull.Obj_Quantity.QuantityCount)
            objJsonWrite.WritePropertyName("OrderWt")
            objJsonWrite.WriteValue(objOBLFull.Obj_Quantity.WeightCount)
            objJsonWrite.WritePropertyName("OrderVol")
            objJsonWrite.WriteValue(objOBLFull.Obj_Quantity.VolumnCount)
            objJsonWrite.WritePropertyName("BLCode")
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.VessleCode)
            objJsonWrite.WritePropertyName("OrderNote")
            objJsonWrite.WriteValue(objOBLFull.Obj_OrderBill.MBLNote & "/" & CvtNoToNameC(G_objService, SysConst.MaintainTypeConstants.CompanyMT, objOBLFull.Obj_Stock.StockCompanyNo))
            objJsonWrite.WritePropertyName("OrderKeepType1")
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("OrderKeepType2")
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("OrderKeepType3")
            objJsonWrite.WriteValue(0)
            objJsonWrite.WritePropertyName("OrderKeepNo1")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNo2")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNo3")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNote1")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNote2")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("OrderKeepNote3")
            objJsonWrite.WriteValue("")
            objJsonWrite.WritePropertyName("CgoItems")
            objJsonWrite.WriteStartArray()  '货物清单头
            Dim strSQL As String
            strSQL = "Select MaterialBarCode,MaterialNameC,WMSOutPreItem.* From WMSOutPreItem,MTMaterial" '商品
            ' This is an inner join on cargo number equal to material number, limited to this
            ' bill. Rows without a material match are not sent.
            strSQL = strSQL & " Where WMSOutPreItem.OutPreItemCargoNo=MTMaterial.MaterialNo and WMSOutPreItem.OrderBillID =" & lMyOutOBLID
            Dim rsMyItem As Recordset = G_objService.DB_ExecSelectSQL(strSQL, False)
            Do While Not rsMyItem.EOF
                objJsonWrite.WriteStartObject()   '每一件明细
                objJsonWrite.WritePropertyName("CgoNo")
                ' CgoNo is always written empty for outbound items. Each item is identified to the
                ' receiver by name, barcode and match numbers only.
                objJsonWrite.WriteValue("")
                objJsonWrite.WritePropertyName("CgoName")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("MaterialNameC").Value))
                objJsonWrite.WritePropertyName("CgoType")
                ' Unlike the inbound item list, this list has no PackageNo and no loss or
                ' compensation fields.
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemStatus").Value))
                objJsonWrite.WritePropertyName("CgoBarCode")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("MaterialBarCode").Value))
                objJsonWrite.WritePropertyName("CgoQty")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemQty").Value))
                objJsonWrite.WritePropertyName("CgoPkgQty")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPrePackageQty").Value))
                objJsonWrite.WritePropertyName("CgoQtyPerPkg")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreQtyPerPackage").Value))
                objJsonWrite.WritePropertyName("CgoPackage")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("PackageName").Value))
                objJsonWrite.WritePropertyName("CgoWt")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemWeight").Value))
                objJsonWrite.WritePropertyName("CgoVol")
                ' As in the inbound export, volume, price and amount go through SB_MyVal while the
                ' other item fields go through SB_MyTrim.
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("OutPreItemVolumn").Value))
                objJsonWrite.WritePropertyName("CgoPrice")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("OutPreItemPri").Value))
                objJsonWrite.WritePropertyName("CgoAmount")
                objJsonWrite.WriteValue(G_objService.SB_MyVal(rsMyItem.Fields("OutPreItemAmount").Value))
                objJsonWrite.WritePropertyName("CgoNote")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemNote").Value))
                objJsonWrite.WritePropertyName("CgoCodeNo")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemCodeNo").Value))
                objJsonWrite.WritePropertyName("CgoStyleNo")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemStyleNo").Value))
                objJsonWrite.WritePropertyName("CgoMatch1Type")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemMatch1Type").Value))
                objJsonWrite.WritePropertyName("CgoMatch1No")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemMatch1No").Value))
                objJsonWrite.WritePropertyName("CgoModel")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemCargoModel").Value))
                objJsonWrite.WritePropertyName("CgoColor")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemColor").Value))
                objJsonWrite.WritePropertyName("CgoMatch3No")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemMatch3No").Value))
                objJsonWrite.WritePropertyName("CgoMatch4No")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemMatch4No").Value))
                objJsonWrite.WritePropertyName("CgoMatch5No")
                objJsonWrite.WriteValue(G_objService.SB_MyTrim(rsMyItem.Fields("OutPreItemMatch5No").Value))

                objJsonWrite.WriteEndObject()  '每一件明细结束
                rsMyItem.MoveNext()
            Loop
            objJsonWrite.WriteEndArray()  '清单体结束
            objJsonWrite.WriteEndObject() '货物清单头结束
            ' Flush must come before the text is read from the StringWriter.
            objJsonWrite.Flush()
            Dim strJson As String = objStringWriter.GetStringBuilder().ToString()
            ' OK again means the JSON was built. Only the returned B_rtn tells whether the post
            ' succeeded.
            oResult.OK = True
            oResult.DataContent = strJson
            oResult.MainID = lMyOutOBLID
            ' The key recorded with this export is the bill code, the same value sent as
            ' OrderCode.
            oResult.MainKey = objOBLFull.Obj_OrderBill.OrderBillCode
            Dim o_SvcResult As New EDIResult
            Dim B_rtn As Boolean
            B_rtn = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, _
                    oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, strJson, o_SvcResult)
            If B_rtn Then
                MyEDIOp.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!", lMyOutOBLID, -1, oResult.MainKey, strJson, _
                             o_SvcResult.DataContent, "URL:" & oEDIOpType.MTSendURL, 1)
                ' The same sent flag and date as the inbound export are set on SvcOrderBill, and
                ' only after a successful post.
                Dim strSQL1 As String = "Update SvcOrderBill Set WebMBLFlag=1,WebMBLDate=GetDate() Where OrderBillID=" & lMyOutOBLID
                G_objService.DB_ExecUpdateSQL(strSQL1, False)
            Else
                MyEDIOp.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!", lMyOutOBLID, -1, oResult.MainKey, strJson, _
                             o_SvcResult.DataContent, "URL:" & oEDIOpType.MTSendURL, 0)
            End If
            Return B_rtn
        Else
            Return False
        End If
    End Function
End Module
