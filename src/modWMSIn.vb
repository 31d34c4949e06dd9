' Turns JSON EDI messages into warehouse inbound orders, reports a confirmed inbound record back
' out as JSON, and attaches pictures to existing orders or express records. The import parses the
' message, fills an order-bill service object and a list of pre-item cargo objects, and validates
' them. It then saves the order first and the items after it, because each item needs the saved
' OrderBillID. The export loads one WMSInMain record, writes its header and item rows with a
' JsonTextWriter, posts the text to the configured URL and logs the outcome. The picture import
' resolves an order code to an order bill or express ID before saving, and all three functions
' report back through the EDIResult the caller passes in.
Imports System.Data.SqlClient
Imports System.Collections
Imports ADODB
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.IO

Imports AWSysBase.SysConst

''' <summary>
''' All members are module functions that take the SysServer to use as a parameter and keep their
''' working objects in locals, so nothing is shared between calls.
''' </summary>
Module modWMSIn

    '电子单据导入订单
    Public Function SubEDI_WMSImpOBLIn(ByVal G_objService As AWSysBase.SysServer, strEDI As String, oResult As EDIResult) As Boolean
        ' Every failure path sets oResult.OK to False with a message and returns False. The checks
        ' on customer, warehouse, order code, duplicates and cargo numbers all run before SaveToDB
        ' is called on the order. Malformed JSON, a top-level value that is not an object, or a
        ' CgoItems value that is not an array raises an exception, and the Catch at the end turns
        ' it into a failure result.
        Try
            ' DeserializeObject returns Nothing for input such as the JSON literal null, which
            ' this check rejects; syntax errors throw instead and end up in the Catch.
            Dim objOrderJson As JObject = JsonConvert.DeserializeObject(strEDI)
            If objOrderJson Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                SubEDI_WMSImpOBLIn = False
                Exit Function
            End If

            ' One SvcCBWholeBill carries the whole order through its Obj_ sub-objects (order bill,
            ' customer, stock, truck, port, quantity and so on); they are filled field by field
            ' below and then saved with a single SaveToDB call.
            Dim objOrderBillSvc As New AWSvcMain.SvcCBWholeBill
            objOrderBillSvc.SetService(G_objService)

            ' These type codes are fixed for every imported order and no JSON key changes them.
            ' DepartmentNo here is only a default that a DepartmentNo key in the message replaces
            ' further down.
            objOrderBillSvc.Obj_OrderBill.AirSeaType = 30
            objOrderBillSvc.Obj_OrderBill.ImExType = 0
            objOrderBillSvc.Obj_OrderBill.WholePartType = 1101
            objOrderBillSvc.Obj_OrderBill.OBLInnerType = 200
            objOrderBillSvc.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)
            objOrderBillSvc.Obj_OrderBill.MakingDate = Now
            objOrderBillSvc.Obj_OrderBill.MakingPersonNo = G_objService.DB_GetSystemValue(10217)
            objOrderBillSvc.Obj_OrderBill.SysInitTruckBill = True

            ' A new flow number is requested on every call that gets this far, including calls
            ' that later fail validation, and the same value is copied into CustomerCode.
            ' SubEDI_OrderImpPic finds orders by that CustomerCode, while the caller's own order
            ' number goes into InvoHead.
            objOrderBillSvc.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(1020, "")
            objOrderBillSvc.Obj_Customer.CustomerCode = objOrderBillSvc.Obj_OrderBill.OrderBillCode
            ' StockDate and ShippingDate start at the current time and are replaced only when
            ' OrderInDate or ShippingDate is present in the message.
            objOrderBillSvc.Obj_Stock.StockDate = Now
            objOrderBillSvc.Obj_OrderBill.ShippingDate = Now

            ' Each key goes through SubMakeInKeyWord before the lookup; a missing key makes the
            ' JObject indexer return Nothing, so the field keeps its default.
            Dim vueIn As JToken
            vueIn = objOrderJson(SubMakeInKeyWord("WareHouseNo"))
            If vueIn IsNot Nothing Then
                ' The warehouse is converted with CvtNameCToNo; an empty StockCompanyNo from this
                ' step, or no WareHouseNo key at all, is rejected by the warehouse check further
                ' down.
                objOrderBillSvc.Obj_Stock.StockCompanyNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.EnumCUSTOMER, vueIn.ToString, True)
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("DepartmentNo"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_OrderBill.DepartmentNo = vueIn.ToString
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderCode"))
            If vueIn IsNot Nothing Then
                ' The caller's order number is kept in InvoHead, which the duplicate query below
                ' searches, and it is copied into MainKey at once so failure results from here on
                ' still carry it.
                objOrderBillSvc.Obj_Customer.InvoHead = vueIn.ToString
                oResult.MainKey = objOrderBillSvc.Obj_Customer.InvoHead
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderInDate"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Stock.StockDate = G_objService.DB_MyDate(vueIn.ToString)
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderInType"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Stock.StkGetType = G_objService.SB_MyVal(vueIn.ToString)
                objOrderBillSvc.Obj_Stock.StkGetType = 13
            End If

            '起运地到装卸地的运费支付方式         0-现付 1-到付 2-月结 3-第三方付款
            vueIn = objOrderJson(SubMakeInKeyWord("RegulatoryType"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Air.FreightPayType = G_objService.SB_MyVal(vueIn.ToString)
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("SubPayModeType"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_OrderBill.SubPayModeType = G_objService.SB_MyVal(vueIn.ToString)
            End If

            '客户信息
            '委托客户
            vueIn = objOrderJson(SubMakeInKeyWord("CustomerNo"))
            If vueIn IsNot Nothing Then
                ' Only the customer, warehouse, truck company and port region go through
                ' CvtNameCToNo with the customer maintain type, and the contactor with the user
                ' type; every other header field is stored as text or through SB_MyVal.
                objOrderBillSvc.Obj_Customer.CustomerNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.EnumCUSTOMER, vueIn.ToString, True)
            End If

            '子委托客户
            vueIn = objOrderJson(SubMakeInKeyWord("SubCustomerNo"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Customer.SubCustomerNo = vueIn.ToString
            End If

            '委托联系人
            vueIn = objOrderJson(SubMakeInKeyWord("CustomerContactor"))
            If vueIn IsNot Nothing Then
                ' The contactor is resolved against users, not customers, so a contactor given as
                ' a customer name would not convert here.
                objOrderBillSvc.Obj_Customer.Contactor = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.EnumUSER, vueIn.ToString, True)
            End If

            '联系电话
            vueIn = objOrderJson(SubMakeInKeyWord("CustomerTel"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Customer.Tel = vueIn.ToString
            End If

            '传真
            vueIn = objOrderJson(SubMakeInKeyWord("CustomerFax"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Customer.Fax = vueIn.ToString
            End If

            '邮箱
            vueIn = objOrderJson(SubMakeInKeyWord("CustomerEmail"))
            If vueIn IsNot Nothing Then
            End If

            '司机信息
            '支持车队
            vueIn = objOrderJson(SubMakeInKeyWord("TruckCompanyNo"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Truck.TruckCompanyNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.EnumCUSTOMER, vueIn.ToString, True)
            End If

            '司机电话
            vueIn = objOrderJson(SubMakeInKeyWord("DriverTel"))
            If vueIn IsNot Nothing Then
            End If

            '司机名字
            vueIn = objOrderJson(SubMakeInKeyWord("DriverName"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Truck.TruckDriverName = vueIn.ToString
            End If

            '提货车牌
            vueIn = objOrderJson(SubMakeInKeyWord("CarCode"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Truck.TruckCode = vueIn.ToString
            End If


            '提货车型
            vueIn = objOrderJson(SubMakeInKeyWord("CarType"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Truck.TruckCarType = G_objService.SB_MyVal(vueIn.ToString)
            End If


            '司机手机
            vueIn = objOrderJson(SubMakeInKeyWord("DriverMobile"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Truck.TruckCompanyTel = vueIn.ToString
            End If

            '提单信息
            'FMS单号（订舱单号）
            vueIn = objOrderJson(SubMakeInKeyWord("FMSCode"))
            If vueIn IsNot Nothing Then
                ' FMSCode is stored as SubOrderBillCode and BLCode as DRCode, so code looking
                ' these orders up by those numbers has to use these fields.
                objOrderBillSvc.Obj_OrderBill.SubOrderBillCode = vueIn.ToString
            End If

            'BL号
            vueIn = objOrderJson(SubMakeInKeyWord("BLCode"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_OrderBill.DRCode = vueIn.ToString
            End If

            '报关单号
            vueIn = objOrderJson(SubMakeInKeyWord("CustomCode"))
            If vueIn IsNot Nothing Then
                ' The customs number is stored in DocGetContactor on the customs sub-object rather
                ' than in a code field of the order bill.
                objOrderBillSvc.Obj_Custom.DocGetContactor = vueIn.ToString
            End If

            '船名
            vueIn = objOrderJson(SubMakeInKeyWord("VesselName"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_OrderBill.VessleName = vueIn.ToString
            End If

            '截关时间
            vueIn = objOrderJson(SubMakeInKeyWord("ShippingDate"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_OrderBill.ShippingDate = G_objService.DB_MyDate(vueIn.ToString)
            End If

            '入货码头
            vueIn = objOrderJson(SubMakeInKeyWord("PortRegionNo"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Port.PortRegionNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.EnumCUSTOMER, vueIn.ToString, True)
            End If

            '柜型柜量
            vueIn = objOrderJson(SubMakeInKeyWord("AllContainerChar"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Sea.AllContainerChar = vueIn.ToString
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderQty"))
            If vueIn IsNot Nothing Then
                ' Header totals are taken from OrderQty, OrderWt and OrderVol as sent; they are
                ' not summed from the CgoItems rows.
                objOrderBillSvc.Obj_Quantity.QuantityCount = G_objService.SB_MyVal(vueIn.ToString)
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderWt"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Quantity.WeightCount = G_objService.SB_MyVal(vueIn.ToString)
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderVol"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_Quantity.VolumnCount = G_objService.SB_MyVal(vueIn.ToString)
            End If

            '提单备注
            vueIn = objOrderJson(SubMakeInKeyWord("OrderNote"))
            If vueIn IsNot Nothing Then
                objOrderBillSvc.Obj_OrderBill.MBLNote = vueIn.ToString
            End If

            '特殊安排，重要的几个字段1,2,3
            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepType1"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepType2"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepType3"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepNo1"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepNo2"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepNo3"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepNote1"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepNote2"))
            If vueIn IsNot Nothing Then
            End If

            vueIn = objOrderJson(SubMakeInKeyWord("OrderKeepNote3"))
            If vueIn IsNot Nothing Then
            End If


            ' The three checks run in this order, so a message missing both customer and warehouse
            ' reports only the customer error.
            If objOrderBillSvc.Obj_Customer.CustomerNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "解析没有对应的委托客户错误！"
                SubEDI_WMSImpOBLIn = False
                Exit Function
            End If

            If objOrderBillSvc.Obj_Stock.StockCompanyNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "没有对应的操作仓库！"
                SubEDI_WMSImpOBLIn = False
                Exit Function
            End If

            If objOrderBillSvc.Obj_Customer.InvoHead.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "订单号不能为空！"
                SubEDI_WMSImpOBLIn = False
                Exit Function
            End If

            '还要判断，这个单号是否已经存在
            Dim rsData As ADODB.Recordset

            ' Single quotes in the order code are doubled so the value stays within the SQL string
            ' literal. Any existing SvcOrderCustomer row with the same InvoHead rejects the
            ' message, so resending the same order fails here instead of creating a second order.
            rsData = G_objService.DB_ExecSelectSQL("SELECT CustomerCode FROM  SvcOrderCustomer  WHERE InvoHead='" & Replace(objOrderBillSvc.Obj_Customer.InvoHead, "'", "''") & "'", False)
            If rsData.EOF = False Then
                oResult.OK = False
                oResult.ErrorMessage = "订单号" & objOrderBillSvc.Obj_Customer.InvoHead & "已经存在！"
                SubEDI_WMSImpOBLIn = False
                Exit Function
            End If

            '把商品先放到一个数组中
            Dim listItems As New ArrayList

            ' Items are parsed into listItems first and saved only after the order, since each
            ' item needs the OrderBillID that exists only once the order is saved.
            Dim objWMSItemCargoSvc As New AWWMSMain.WMSInPreItem

            objWMSItemCargoSvc.SetService(G_objService)

            Dim iIdx As Integer
            ' A missing CgoItems key leaves objGoodArray Nothing, and the order is then saved with
            ' no items; an empty array has the same effect.
            Dim objGoodArray As JArray = objOrderJson(SubMakeInKeyWord("CgoItems"))
            If objGoodArray IsNot Nothing Then
                ' A fresh WMSInPreItem is created for each element because listItems holds
                ' references; reusing one object would leave every entry showing the last item's
                ' values.
                For iIdx = 0 To objGoodArray.Count - 1
                    '每一个都是一个新的
                    objWMSItemCargoSvc = New AWWMSMain.WMSInPreItem
                    objWMSItemCargoSvc.SetService(G_objService)

                    ' Each array element must be a JSON object; any other element type fails the
                    ' implicit conversion and the whole import drops to the Catch.
                    Dim jsonChild As JObject = objGoodArray(iIdx)
                    Dim vueItem As JToken
                    vueItem = jsonChild(SubMakeInKeyWord("CgoNo"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemCargoNo = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoName"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemCargoName = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoBarCode"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemCode = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoQty"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemQty = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    ' MakeDefFromMaterial runs after the cargo number, name, barcode and quantity
                    ' are set and before every other item field, so any later keys present in the
                    ' message are assigned after it has run.
                    objWMSItemCargoSvc.MakeDefFromMaterial()

                    vueItem = jsonChild(SubMakeInKeyWord("CgoType"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemStatus = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoPackage"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.PackageName = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoPackageNo"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.PackageNo = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoWt"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemWeight = G_objService.SB_MyVal(vueItem.ToString)
                        ' Total weight is quantity times unit weight, e.g. CgoQty 10 and CgoWt 2.5
                        ' give InPreItemTolWt 25. It depends on CgoQty having been read above and
                        ' is computed only when CgoWt is present.
                        objWMSItemCargoSvc.InPreItemTolWt = objWMSItemCargoSvc.InPreItemQty * objWMSItemCargoSvc.InPreItemWeight
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoVol"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemVolumn = G_objService.SB_MyVal(vueItem.ToString)
                        ' Volume follows the same rule, e.g. CgoQty 4 and CgoVol 0.3 give
                        ' InPreItemTolVol 1.2.
                        objWMSItemCargoSvc.InPreItemTolVol = objWMSItemCargoSvc.InPreItemQty * objWMSItemCargoSvc.InPreItemVolumn
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoPrice"))
                    If vueItem IsNot Nothing Then
                        ' The price is assigned as the raw token text, unlike the amount below,
                        ' which goes through SB_MyVal.
                        objWMSItemCargoSvc.InPreItemPri = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoAmount"))
                    If vueItem IsNot Nothing Then
                        ' The amount is taken as sent and is not derived from price and quantity.
                        objWMSItemCargoSvc.InPreItemAmount = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoNote"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemNote = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoPkgQty"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPrePackageQty = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoQtyPerPkg"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreQtyPerPackage = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoCodeNo"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemCodeNo = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoStyleNo"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemStyleNo = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoMatch1Type"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemMatch1Type = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoMatch1No"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemMatch1No = vueItem.ToString
                    End If


                    vueItem = jsonChild(SubMakeInKeyWord("CgoMatch2No"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemMatch2No = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoModel"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemCargoModel = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoColor"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemColor = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoMatch3No"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemMatch3No = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoMatch5No"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemMatch5No = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoNetWt"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemNetWt = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoHSCode"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemHSCode = vueItem.ToString
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoLossQty"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemLossQty = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoLossWt"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemLossWt = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoBrokenQty"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemBrokenQty = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoActualLossQty"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemActualLossQty = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoActualLossWt"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreItemActualLossWt = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoCompensationWt"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreCompensationWt = G_objService.SB_MyVal(vueItem.ToString)
                    End If

                    vueItem = jsonChild(SubMakeInKeyWord("CgoCompensationAmount"))
                    If vueItem IsNot Nothing Then
                        objWMSItemCargoSvc.InPreCompensationAmount = G_objService.SB_MyVal(vueItem.ToString)
                    End If


                    '允许不写商品编号
                    objWMSItemCargoSvc.InPreItemCode = ""


                    ' Items are appended in message order, which is also the order they are
                    ' checked and saved in below.
                    listItems.Add(objWMSItemCargoSvc)

                Next

            End If

            ' Every cargo number is checked before the order is saved, so a single item without
            ' CgoNo rejects the whole message; the error names that item by its CgoName.
            For iIdx = 0 To listItems.Count - 1
                objWMSItemCargoSvc = listItems(iIdx)
                If objWMSItemCargoSvc.InPreItemCargoNo.Length = 0 Then
                    oResult.OK = False
                    oResult.ErrorMessage = "商品" & objWMSItemCargoSvc.InPreItemCargoName & "编号不能为空！"
                    SubEDI_WMSImpOBLIn = False
                    Exit Function
                End If
            Next

            ' The order is saved first. Only on success is each item given the new OrderBillID and
            ' saved one by one, stopping at the first item that fails and passing on that item's
            ' ErrorMessage.
            If objOrderBillSvc.SaveToDB Then
                If objGoodArray IsNot Nothing Then
                    For iIdx = 0 To listItems.Count - 1
                        objWMSItemCargoSvc = listItems(iIdx)
                        objWMSItemCargoSvc.OrderBillID = objOrderBillSvc.Obj_OrderBill.OrderBillID
                        If Not objWMSItemCargoSvc.SaveToDB Then
                            oResult.OK = False
                            oResult.ErrorMessage = objWMSItemCargoSvc.ErrorMessage
                            SubEDI_WMSImpOBLIn = False
                            Exit Function
                        End If
                    Next
                End If

                ' The success result repeats MainKey and adds MainID, the new OrderBillID, so the
                ' caller can refer to the stored order.
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = objOrderBillSvc.Obj_OrderBill.OrderBillID
                oResult.MainKey = objOrderBillSvc.Obj_Customer.InvoHead

                SubEDI_WMSImpOBLIn = True
            Else
                '写错误信息

                G_objService.Sys_WriteDebug("入库订单保存错误", objOrderBillSvc.ErrorMessage)

                ' A failed order save is written to the debug log and its ErrorMessage is passed
                ' to the caller; no items are saved on this path.
                oResult.OK = False
                oResult.ErrorMessage = objOrderBillSvc.ErrorMessage
                SubEDI_WMSImpOBLIn = False
            End If
        Catch ex As Exception
            ' Any exception, including JSON syntax errors and failed casts, is logged together
            ' with the raw message text, and the caller receives a JSON content error whatever the
            ' actual cause.
            G_objService.Sys_WriteDebug("SubEDI_WMSOBLIn", ex.Message & "  " & strEDI)

            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            SubEDI_WMSImpOBLIn = False
            Return SubEDI_WMSImpOBLIn
        End Try
    End Function


    '电子单据提供入库完成记录
    Public Function SubEDI_WMSExpReceived(strMethod As String, ByVal G_objService As AWSysBase.SysServer, strCustomerNo As String, lMyInMainID As Integer,
                                          oResult As EDIResult, oEDIOpType As Fennoza.AWSysPrevlige.SysEDIOpMTType) As Boolean
        ' Builds the receipt message for one inbound record, but only once that record is
        ' confirmed. It loads WMSInMain by lMyInMainID, writes the header fields and then one
        ' object per item row into a single JSON object, stores the text in oResult, posts it to
        ' oEDIOpType.MTSendURL and logs the outcome with MakeEDIResult. oResult.OK is set to True
        ' as soon as the text is built, while the return value is the outcome of the post.
        Dim objEDIOpMaindb As New AWSysPrevlige.SysEDIOpMain
        objEDIOpMaindb.SetService(G_objService)

        Dim objWmsInMainSvc As New AWWMSMain.WMSInMain
        objWmsInMainSvc.SetService(G_objService)

        ' The JsonTextWriter writes into this StringWriter, and the finished text is read from its
        ' StringBuilder after the flush.
        Dim sWriter As New StringWriter()
        Dim jsonWriter As New JsonTextWriter(sWriter)


        ' If the record can't be loaded, the function returns False at once, before the
        ' ConfirmFlag check and without writing a log entry.
        If objWmsInMainSvc.LoadFromDB(lMyInMainID) = False Then
            Return False
        End If

        ' Records whose ConfirmFlag is 0 are refused before any JSON is written, and the refusal
        ' is still logged with MakeEDIResult under this op type and record ID.
        If objWmsInMainSvc.ConfirmFlag = 0 Then
            oResult.OK = False
            oResult.ErrorMessage = "未入库完成，不可操作!"
            objEDIOpMaindb.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, oResult.ErrorMessage, lMyInMainID, -1, "", "", "", 0, 0)
            Return False
        End If

        ' The writer must receive calls in nesting order: this object stays open until the
        ' WriteEndObject that follows the closing of the item array.
        jsonWriter.WriteStartObject()

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("WareHouseNo"))
        jsonWriter.WriteValue(objWmsInMainSvc.WareHouseNo)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("DepartmentNo"))
        jsonWriter.WriteValue(objWmsInMainSvc.DepartmentNo)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("OrderCode"))
        jsonWriter.WriteValue(objWmsInMainSvc.InvoiceCode)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("InDate"))
        ' InMainDate is sent as text in yyyy-MM-dd HH:mm:ss form with a 24-hour clock, not as a
        ' JSON date value.
        jsonWriter.WriteValue(Format(objWmsInMainSvc.InMainDate, "yyyy-MM-dd HH:mm:ss"))

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("InType"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainType)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("OrderID"))
        ' OrderID carries the internal InMainID, while OrderCode above carries InvoiceCode.
        jsonWriter.WriteValue(objWmsInMainSvc.InMainID)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("CustomerNo"))
        jsonWriter.WriteValue(objWmsInMainSvc.InCustomerNo)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("TruckCompanyNo"))
        jsonWriter.WriteValue(objWmsInMainSvc.TruckCompanyName)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("DriverTel"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainDriverTel)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("DriverName"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainDriverName)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("CarCode"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainCarNum)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("CarType"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainCarType)

        '司机手机    
        jsonWriter.WritePropertyName(SubMakeOutKeyWord("DriverMobile"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainDriverTel)

        '派车单     
        jsonWriter.WritePropertyName(SubMakeOutKeyWord("PaperCode"))
        jsonWriter.WriteValue("")

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("OrderQty"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainQty)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("OrderWt"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainWT)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("OrderVol"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainVol)

        jsonWriter.WritePropertyName(SubMakeOutKeyWord("OrderNote"))
        jsonWriter.WriteValue(objWmsInMainSvc.InMainNote)


        ' CgoItems is an array property, and every row returned by the query below adds one object
        ' to it.
        jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoItems"))
        jsonWriter.WriteStartArray()

        Dim strSQL As String
        ' The tables are joined through the WHERE clause. An item appears only if its
        ' InItemCargoNo matches an MTMaterial row, its warehouse matches an MTObject row, and
        ' WMSInMain.ConfirmFlag equals 1. Name and barcode come from MTMaterial, not from the item
        ' row.
        strSQL = "Select WMSInMain.WareHouseNo,MTObject.ObjectNameC,MaterialBarCode,MaterialNameC,WMSInItem.*  "
        strSQL = strSQL & " From WMSInItem,WMSInMain,MTMaterial,MTObject Where WMSInItem.InMainID=WMSInMain.InMainID And WMSInItem.InItemCargoNo=MTMaterial.MaterialNo"
        ' lMyInMainID is an Integer, so the concatenation adds only its digits to the SQL text.
        strSQL = strSQL & " And WMSInMain.WareHouseNo=MTObject.ObjectNo And WMSInMain.ConfirmFlag =1 And WMSInMain.InMainID=" & lMyInMainID

        Dim rsGoods As ADODB.Recordset

        rsGoods = G_objService.DB_ExecSelectSQL(strSQL, False)
        ' With no matching rows the loop body never runs, and CgoItems is written as an empty
        ' array.
        While rsGoods.EOF = False
            jsonWriter.WriteStartObject()

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoNo"))
            jsonWriter.WriteValue("")

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoName"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("MaterialNameC").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoBarCode"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("MaterialBarCode").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoQty"))
            ' Quantity, weight, volume, price and amount pass through SB_MyTrim, whereas the loss
            ' and compensation fields further down pass through SB_MyVal, so the JSON type of each
            ' value follows the helper used.
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemQty").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoWt"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemWeight").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoVol"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemVolumn").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoPrice"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemPri").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoAmount"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemAmount").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoCodeNo"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemCodeNo").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoStyleNo"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemStyleNo").Value))

            ' This key and several below are written literally instead of through
            ' SubMakeOutKeyWord, so they appear in the output exactly as spelled here.
            jsonWriter.WritePropertyName("CgoMatch1Type")
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemMatch1Type").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoMatch1No"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemMatch1No").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoMatch2No"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemMatch2No").Value))

            jsonWriter.WritePropertyName("CgoModel")
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemCargoModel").Value))

            jsonWriter.WritePropertyName("CgoColor")
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemColor").Value))


            jsonWriter.WritePropertyName("CgoMatch3No")
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemMatch3No").Value))

            jsonWriter.WritePropertyName("CgoMatch4No")
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemMatch4No").Value))

            jsonWriter.WritePropertyName("CgoMatch5No")
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemMatch5No").Value))

            jsonWriter.WritePropertyName("CgoLossQty")
            jsonWriter.WriteValue(G_objService.SB_MyVal(rsGoods.Fields("InItemLossQty").Value))

            jsonWriter.WritePropertyName("CgoLossWt")
            jsonWriter.WriteValue(G_objService.SB_MyVal(rsGoods.Fields("InItemLossWt").Value))

            jsonWriter.WritePropertyName("CgoBrokenQty")
            jsonWriter.WriteValue(G_objService.SB_MyVal(rsGoods.Fields("InItemBrokenQty").Value))

            jsonWriter.WritePropertyName("CgoActualLossQty")
            jsonWriter.WriteValue(G_objService.SB_MyVal(rsGoods.Fields("InItemActualLossQty").Value))

            jsonWriter.WritePropertyName("CgoActualLossWt")
            jsonWriter.WriteValue(G_objService.SB_MyVal(rsGoods.Fields("InItemActualLossWt").Value))

            jsonWriter.WritePropertyName("CgoCompensationWt")
            jsonWriter.WriteValue(G_objService.SB_MyVal(rsGoods.Fields("InCompensationWt").Value))

            jsonWriter.WritePropertyName("CgoCompensationAmount")
            jsonWriter.WriteValue(G_objService.SB_MyVal(rsGoods.Fields("InCompensationAmount").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoPkgQty"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InPackageQty").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoPackage"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("PackageName").Value))

            jsonWriter.WritePropertyName("CgoPackageNo")
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("PackageNo").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoQtyPerPkg"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InQtyPerPackage").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoNote"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemNote").Value))

            jsonWriter.WritePropertyName(SubMakeOutKeyWord("CgoType"))
            jsonWriter.WriteValue(G_objService.SB_MyTrim(rsGoods.Fields("InItemStatus").Value))

            jsonWriter.WriteEndObject()

            ' MoveNext is what ends the While loop; without it the first row would be written
            ' forever.
            rsGoods.MoveNext()
        End While

        jsonWriter.WriteEndArray()
        jsonWriter.WriteEndObject()

        ' Flush pushes any buffered output into the StringWriter so that the string read next is
        ' complete.
        jsonWriter.Flush()

        Dim strEDIContent As String

        strEDIContent = sWriter.GetStringBuilder.ToString

        ' oResult is filled before the post, so even when the post fails the caller gets the
        ' generated JSON in DataContent and the invoice code in MainKey.
        oResult.OK = True
        oResult.DataContent = strEDIContent
        oResult.MainID = lMyInMainID
        oResult.MainKey = objWmsInMainSvc.InvoiceCode


        ' The endpoint's reply goes into a separate EDIResult so that it can't overwrite oResult;
        ' its DataContent is stored in the log entry.
        Dim oMTRtn As New EDIResult
        Dim bRtn As Boolean
        bRtn = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, strEDIContent, oMTRtn)
        ' ImExType is set to 1 only after a successful post, and that log entry records status 1.
        ' A failed post leaves ImExType unchanged and logs status 0 with the same content and URL.
        If bRtn Then
            '上传ImExType
            G_objService.DB_ExecUpdateSQL("update WMSInMain set ImExType=1 where InMainID=" & lMyInMainID, False)
            objEDIOpMaindb.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!", lMyInMainID, -1, oResult.MainKey, strEDIContent, oMTRtn.DataContent, "URL:" & oEDIOpType.MTSendURL, 1)
        Else
            objEDIOpMaindb.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "生成数据成功!", lMyInMainID, -1, oResult.MainKey, strEDIContent, oMTRtn.DataContent, "URL:" & oEDIOpType.MTSendURL, 0)
        End If

        Return bRtn
    End Function

    '导入订单照片  
    Public Function SubEDI_OrderImpPic(ByVal G_objService As AWSysBase.SysServer, strEDI As String, oResult As EDIResult,
                                       lEDIOpTypeIdx As Integer, strNote As String) As Boolean
        ' Resolves the message's OrderCode to an order bill or a B2C express record, optionally
        ' downloads the picture named by PicUrl, and saves a SvcOrderPic linked to that record. An
        ' OrderType of 0, or no OrderType, looks up SvcOrderBill through
        ' SvcOrderCustomer.CustomerCode, which SubEDI_WMSImpOBLIn fills with the generated order
        ' code; any other value looks up B2CExpress by B2CTraceCode. MakeEDIResult is called on a
        ' JSON failure, after the save attempt and in the Catch, but not on the early returns for
        ' a missing code, an unknown code or a failed download.
        Dim objEDIOpMainsvc As New AWSysPrevlige.SysEDIOpMain
        objEDIOpMainsvc.SetService(G_objService)

        Try
            Dim strRefCode As String
            Dim sMsg As String

            ' Both strings start empty so that the final log call has values even though nothing
            ' on the normal path sets them to anything else before the order lookup.
            strRefCode = ""
            sMsg = ""

            Dim oJson As JObject = JsonConvert.DeserializeObject(strEDI)
            If oJson Is Nothing Then
                oResult.OK = False
                sMsg = "解析Json错误！"
                oResult.ErrorMessage = sMsg
                ' A message that parses to Nothing is logged with the raw text and ID -1 before
                ' returning.
                objEDIOpMainsvc.MakeEDIResult(lEDIOpTypeIdx, True, 0, sMsg, -1, -1, "", strEDI, oResult.MakeResult(0), "", 0)
                Return False
            End If

            Dim svcOrderPic As New AWSvcMain.SvcOrderPic
            svcOrderPic.SetService(G_objService)

            Dim rsData As ADODB.Recordset

            Dim lBill As Integer
            Dim lB2CExpress As Integer
            Dim lWMSMain As Integer
            Dim lWMSOutPreMain As Integer

            ' The four IDs start at -1, which is what gets saved for every link not resolved
            ' below. At most one of the order bill and express IDs is ever set, and the two WMS
            ' IDs stay -1 in this function.
            lBill = -1
            lB2CExpress = -1
            lWMSMain = -1
            lWMSOutPreMain = -1

            Dim jsonItem As JToken

            jsonItem = oJson(SubMakeInKeyWord("OrderCode"))
            If Not jsonItem Is Nothing Then

                '有可能是订单的单号，或者是快递的单号
                '这个列表是通过类型区分,得确定一下，这个单号是哪个单？
                strRefCode = jsonItem.ToString

                Dim lType As Integer
                lType = 0
                jsonItem = oJson(SubMakeInKeyWord("OrderType"))
                If Not jsonItem Is Nothing Then
                    ' OrderType is read through SB_MyVal; an absent key or "0" gives lType 0 and
                    ' an order lookup, while "1" gives an express lookup.
                    lType = G_objService.SB_MyVal(jsonItem.ToString)
                End If

                If lType = 0 Then
                    ' The code is matched against CustomerCode, not InvoHead, with single quotes
                    ' doubled. If several rows match, the OrderBillID of the first returned row is
                    ' used.
                    rsData = G_objService.DB_ExecSelectSQL("Select SvcOrderBill.OrderBillID From SvcOrderBill,SvcOrderCustomer Where SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID And (CustomerCode='" & Replace(strRefCode, "'", "''") & "')", False)
                    If rsData.EOF = False Then
                        lBill = G_objService.SB_MyVal(rsData.Fields("OrderBillID").Value)
                    Else
                        oResult.OK = False
                        oResult.ErrorMessage = strRefCode & "未找到订单(" & strRefCode & ")！"
                        Return False
                    End If
                Else
                    '外发外单数字，还是直接通过文字
                    rsData = G_objService.DB_ExecSelectSQL("Select ExpressID From B2CExpress Where B2CTraceCode='" & Replace(strRefCode, "'", "''") & "'", False)
                    ' The express lookup above matches B2CTraceCode exactly and, like the order
                    ' lookup, takes the ID from the first returned row.
                    If rsData.EOF = False Then
                        lB2CExpress = G_objService.SB_MyVal(rsData.Fields("ExpressID").Value)
                    Else
                        oResult.OK = False
                        oResult.ErrorMessage = strRefCode & "未找到订单(" & strRefCode & ")！"
                        Return False
                    End If
                End If
            Else
                oResult.OK = False
                oResult.ErrorMessage = "报文未找到OrderCode字段！"
                Return False
            End If

            svcOrderPic.OrderBillID = lBill
            svcOrderPic.B2CExpressID = lB2CExpress
            svcOrderPic.WMSInMainID = lWMSMain
            svcOrderPic.WMSOutPreMainID = lWMSOutPreMain

            svcOrderPic.MakingDate = Now
            ' Pictures saved here always record "EDI" as the making person and the current time as
            ' the making date.
            svcOrderPic.MakingPersonNo = "EDI"

            jsonItem = oJson(SubMakeInKeyWord("PicFileName"))
            If jsonItem IsNot Nothing Then
                svcOrderPic.PicFileName = G_objService.SB_MyTrim(jsonItem.ToString)
            End If

            Dim bRtn As Boolean
            ' bRtn starts True so that a message without PicUrl still saves the record, only
            ' without downloaded content.
            bRtn = True '默认为True，避免手动删除
            jsonItem = oJson(SubMakeInKeyWord("PicUrl"))
            If Not jsonItem Is Nothing Then
                Dim strFullFileName As String
                strFullFileName = G_objService.SB_MyTrim(jsonItem.ToString)
                ' svcOrderPic and oResult are both handed to SubHTTPDownPic, and its Boolean
                ' return decides whether the save goes ahead.
                bRtn = SubHTTPDownPic(G_objService, strFullFileName, svcOrderPic, oResult)
            Else
                'svcOrderPic.PicContent初始值为空
            End If

            ' A failed download returns before anything is saved or logged.
            If bRtn = False Then
                oResult.OK = False
                Return False
            End If

            jsonItem = oJson(SubMakeInKeyWord("PicNote"))
            If jsonItem IsNot Nothing Then
                svcOrderPic.PicNote = G_objService.SB_MyTrim(jsonItem.ToString)
            End If

            ' The message is cleared on success; on failure the service's ErrorMessage is appended
            ' to a fixed prefix.
            If svcOrderPic.SaveToDB = True Then
                oResult.OK = True
                oResult.ErrorMessage = ""
            Else
                oResult.OK = False
                oResult.ErrorMessage = "保存图片错误!" & svcOrderPic.ErrorMessage
            End If

            ' The status is 1 or 0 according to oResult.OK, and the order code, raw EDI text,
            ' oResult.MakeResult(0) and strNote are stored with the entry.
            objEDIOpMainsvc.MakeEDIResult(lEDIOpTypeIdx, True, IIf(oResult.OK, 1, 0), sMsg, lWMSMain, -1, strRefCode, strEDI, oResult.MakeResult(0), strNote, 0)

            Return oResult.OK

        Catch ex As Exception
            ' Exceptions, including JSON syntax errors, go both to the debug log and to an EDI
            ' result entry with IDs of -1 and an empty reference code.
            G_objService.Sys_WriteDebug("SubEDI_OrderImpPic", ex.Message & "  " & strEDI)

            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            objEDIOpMainsvc.MakeEDIResult(lEDIOpTypeIdx, True, 0, oResult.ErrorMessage, -1, -1, "", strEDI, oResult.MakeResult(0), strNote, 0)

            Return False
        End Try
    End Function
End Module
