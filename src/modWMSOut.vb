' Moves warehouse orders between external EDI messages and the order, inbound and outbound tables
' through three independent functions that share no module state. One parses a JSON outbound order
' into an SvcCBWholeBill plus a list of WMSOutPreItem rows and checks the required fields. It then
' saves the bill first and each item after it, so every item can carry the new OrderBillID.
' Another writes a finished outbound plan and its item rows as JSON, posts it over HTTP and
' records the exchange through SysEDIOpMain. The third walks the lines of an XML stock-movement
' message, groups them into inbound or outbound orders, then turns each newly created order into
' an inbound receipt or an outbound plan; every function reports through the EDIResult passed in
' as well as its Boolean return.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Xml
Imports AWSysBase
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Fennoza.AWWMSMain
Imports AWTruckBase
Imports AWSvcMain
Imports AWB2C
Imports AWFinMain
Imports System.IO
Imports Fennoza.AWSysPrevlige

''' <summary>
''' Each function builds its own service objects from the SysServer passed in, so calls do not
''' affect one another through the module.
''' </summary>
Module modWMSOut

    '导入出库订单 客户提供2张表(订单表、货物表) 也有可能是1张表
    Public Function SubEDI_WMSImpOBLOut(ByVal G_objService As SysServer, ByVal strEDI As String, ByVal oResult As EDIResult) As Boolean
        ' Any exception from parsing, from a run-time conversion of a JSON token, or from a
        ' database call lands in the Catch at the end, which logs the whole input and reports
        ' failure in oResult.
        Try
            Dim strTemp As String = ""
            Dim JOBJECT As JObject
            Dim JItem As JToken
            ' DeserializeObject returns whatever shape the JSON has. With Option Strict Off the
            ' assignment converts it to JObject at run time, so a top-level array or scalar throws
            ' and is handled by the Catch, while the text null yields Nothing and is caught by the
            ' check below.
            JOBJECT = JsonConvert.DeserializeObject(strEDI)
            If JOBJECT Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                SubEDI_WMSImpOBLOut = False
                Exit Function
            End If
            ' objCBLWholeBill groups the order bill, stock, customer, truck, shipper, quantity and
            ' air sections that are filled below and written together by a single SaveToDB call.
            Dim objCBLWholeBill As New SvcCBWholeBill
            objCBLWholeBill.SetService(G_objService)

            ' Fixed values are set before any JSON field is read, so a matching field read later
            ' overwrites them; DepartmentNo, for example, starts from LG_GetParaStr(100) and is
            ' replaced when the message carries a DepartmentNo.
            objCBLWholeBill.Obj_OrderBill.AirSeaType = 30 '运输方式
            objCBLWholeBill.Obj_OrderBill.ImExType = 0

            objCBLWholeBill.Obj_OrderBill.WholePartType = 1101

            objCBLWholeBill.Obj_OrderBill.OBLInnerType = 250
            objCBLWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)
            objCBLWholeBill.Obj_OrderBill.MakingDate = Now
            objCBLWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.DB_GetSystemValue(10217) '系统操作员
            objCBLWholeBill.Obj_OrderBill.SysInitTruckBill = True
            objCBLWholeBill.Obj_OrderBill.SysInitTruckWithOBLID = True
            ' The internal order number comes from FL_GenerateFlowNo with series 1023 and is
            ' separate from the customer's own OrderCode, which goes to DRCode.
            objCBLWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(1023, "")

            ' StockDate defaults to the moment of import and is replaced by OrderOutDate when that
            ' field is present.
            objCBLWholeBill.Obj_Stock.StockDate = Now '实际到货时间

            objCBLWholeBill.Obj_OrderBill.ShippingDate = Now

            ' JObject's indexer returns Nothing for an absent key, which every If Not JItem Is
            ' Nothing check relies on. A key present with a JSON null gives a non-Nothing token
            ' whose ToString is empty, so it still overwrites the default.
            JItem = JOBJECT(SubMakeInKeyWord("WareHouseNo"))
            ' The warehouse name is converted to a company number, and an empty result is rejected
            ' below.
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Stock.StockCompanyNo = CvtNameCToNo(G_objService, SysConst.MaintainTypeConstants.Company_MT, JItem.ToString(), True)
            JItem = JOBJECT(SubMakeInKeyWord("DepartmentNo"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_OrderBill.DepartmentNo = JItem.ToString()

            ' OrderCode is copied to oResult.MainKey at once, so a rejection further down still
            ' reports which customer order it concerned.
            JItem = JOBJECT(SubMakeInKeyWord("OrderCode"))
            If Not JItem Is Nothing Then
                objCBLWholeBill.Obj_OrderBill.DRCode = JItem.ToString()
                oResult.MainKey = objCBLWholeBill.Obj_OrderBill.DRCode
            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderOutDate"))
            If Not JItem Is Nothing Then
                objCBLWholeBill.Obj_Stock.StockDate = G_objService.DB_MyDate(JItem.ToString())  '计划出库时间
            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderOutType"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Stock.StkGetType = G_objService.SB_MyVal(JItem.ToString())   '出库类型
            objCBLWholeBill.Obj_Stock.StkGetType = 13

            JItem = JOBJECT(SubMakeInKeyWord("RegulatoryType"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Air.FreightPayType = G_objService.SB_MyVal(JItem.ToString()) '监管方式 年卡进区

            JItem = JOBJECT(SubMakeInKeyWord("TranSportType"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TransportType = G_objService.SB_MyVal(JItem.ToString) '运输方式

            JItem = JOBJECT(SubMakeInKeyWord("SubPayModeType"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_OrderBill.SubPayModeType = G_objService.SB_MyVal(JItem.ToString) '收柜方式

            ' Customer, contact, carrier and consignee names go through CvtNameCToNo with the
            ' Company_MT or Contactor_MT maintenance type, so the message may send names rather
            ' than internal numbers. Of these lookups only the customer, together with the
            ' warehouse, must resolve for the import to go on.
            JItem = JOBJECT(SubMakeInKeyWord("CustomerNo"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Customer.CustomerNo = CvtNameCToNo(G_objService, SysConst.MaintainTypeConstants.Company_MT, JItem.ToString, True) '委托单位

            JItem = JOBJECT(SubMakeInKeyWord("SubCustomerNo"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Customer.SubCustomerNo = JItem.ToString  '委托单位分支机构

            JItem = JOBJECT(SubMakeInKeyWord("CustomerContactor"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Customer.Contactor = CvtNameCToNo(G_objService, SysConst.MaintainTypeConstants.Contactor_MT, JItem.ToString, True) '委托联系人

            JItem = JOBJECT(SubMakeInKeyWord("CustomerTel"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Customer.Tel = JItem.ToString  '客户电话

            JItem = JOBJECT(SubMakeInKeyWord("CustomerFax"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Customer.Fax = JItem.ToString  '客户传真

            JItem = JOBJECT(SubMakeInKeyWord("CustomerEmail"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("TruckCompanyNo"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TruckCompanyNo = CvtNameCToNo(G_objService, SysConst.MaintainTypeConstants.Company_MT, JItem.ToString, True) '运输单位

            JItem = JOBJECT(SubMakeInKeyWord("TruckCompanyTel"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TruckCompanyEmail = JItem.ToString  '司机信息

            JItem = JOBJECT(SubMakeInKeyWord("DriverName"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TruckDriverName = JItem.ToString  '司机姓名

            JItem = JOBJECT(SubMakeInKeyWord("CarCode"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TruckCode = JItem.ToString  '车号

            JItem = JOBJECT(SubMakeInKeyWord("CarType"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TruckCarType = G_objService.SB_MyVal(JItem.ToString())  '车型

            JItem = JOBJECT(SubMakeInKeyWord("DriverMobile"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TruckCompanyTel = JItem.ToString  '司机电话

            JItem = JOBJECT(SubMakeInKeyWord("TruckCompanyCard"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Truck.TruckCompanyFax = JItem.ToString  '司机身份证号码

            JItem = JOBJECT(SubMakeInKeyWord("ConsigneeNo"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Shipper.ConsigneeNo = CvtNameCToNo(G_objService, SysConst.MaintainTypeConstants.Company_MT, JItem.ToString, True) '收货单位

            JItem = JOBJECT(SubMakeInKeyWord("Consignee"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Shipper.Consignee = JItem.ToString  '收货地址

            JItem = JOBJECT(SubMakeInKeyWord("BLCode"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_OrderBill.VessleCode = JItem.ToString '提单号(小票号)

            JItem = JOBJECT(SubMakeInKeyWord("BuyerTel"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("BuyerFax"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("BuyerEmail"))
            If Not JItem Is Nothing Then

            End If

            ' Header totals are taken as sent and are not recomputed from the item lines.
            JItem = JOBJECT(SubMakeInKeyWord("OrderQty"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Quantity.QuantityCount = G_objService.SB_MyVal(JItem.ToString) '件数

            JItem = JOBJECT(SubMakeInKeyWord("OrderWt"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Quantity.WeightCount = G_objService.SB_MyVal(JItem.ToString)  '重量

            JItem = JOBJECT(SubMakeInKeyWord("OrderVol"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_Quantity.VolumnCount = G_objService.SB_MyVal(JItem.ToString)  '体积

            JItem = JOBJECT(SubMakeInKeyWord("OrderNote"))
            If Not JItem Is Nothing Then objCBLWholeBill.Obj_OrderBill.MBLNote = JItem.ToString '备注

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepType1"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepType2"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepType3"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepNo1"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepNo2"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepNo3"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepNote1"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepNote2"))
            If Not JItem Is Nothing Then

            End If

            JItem = JOBJECT(SubMakeInKeyWord("OrderKeepNote3"))
            If Not JItem Is Nothing Then

            End If

            ' The three required checks run after every header field is read and before the
            ' duplicate query. A missing customer, an unresolved warehouse or an empty OrderCode
            ' therefore stops the import before anything is saved.
            If objCBLWholeBill.Obj_Customer.CustomerNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "没有对应的委托客户！"
                SubEDI_WMSImpOBLOut = False
                Exit Function
            End If
            If objCBLWholeBill.Obj_Stock.StockCompanyNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "没有对应的操作仓库！"
                SubEDI_WMSImpOBLOut = False
                Exit Function
            End If

            If objCBLWholeBill.Obj_OrderBill.DRCode.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "订单号不能为空！"
                SubEDI_WMSImpOBLOut = False
                Exit Function
            End If
            Dim rsTemp As Recordset
            '检查重复订单
            rsTemp = G_objService.DB_ExecSelectSQL("SELECT OrderBillCode FROM  SvcOrderBill  WHERE DRCode='" & Replace(objCBLWholeBill.Obj_OrderBill.DRCode, "'", "''") & "'", False)
            ' The query above doubles single quotes, so a DRCode such as AB'12 stays inside the
            ' string literal. It matches any earlier order bill with the same DRCode, whatever its
            ' type or customer, so the same OrderCode is refused a second time.
            If Not rsTemp.EOF Then
                oResult.OK = False
                oResult.ErrorMessage = "订单号" & objCBLWholeBill.Obj_OrderBill.DRCode & "已经存在！"
                SubEDI_WMSImpOBLOut = False
                Exit Function
            End If

            'JSon内部有货物明细
            Dim arrItems As ArrayList
            Dim iItemIdx As Integer
            ' Items are collected in memory first so that all of them can be checked before the
            ' bill or any item is written.
            arrItems = New ArrayList
            ' A fresh instance is created for each element below. Reusing one object would add
            ' the same reference to arrItems many times.
            Dim MyWMSOutPreItem As New Fennoza.AWWMSMain.WMSOutPreItem
            MyWMSOutPreItem.SetService(G_objService)
            Dim JArrayItem As JArray
            ' A missing CgoItems key leaves JArrayItem as Nothing and the order is saved with no
            ' items. A CgoItems value that is not an array fails the run-time conversion and goes
            ' to the Catch.
            JArrayItem = JOBJECT(SubMakeInKeyWord("CgoItems"))
            If JArrayItem IsNot Nothing Then
                For iItemIdx = 0 To JArrayItem.Count - 1
                    MyWMSOutPreItem = New Fennoza.AWWMSMain.WMSOutPreItem
                    MyWMSOutPreItem.SetService(G_objService)
                    ' JOBJECT is reused for each item, so every header field must be read before
                    ' this loop; after it the header object is no longer reachable through this
                    ' variable.
                    JOBJECT = JArrayItem(iItemIdx)

                    JItem = JOBJECT(SubMakeInKeyWord("CgoNo"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemCargoNo = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoName"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemCargoName = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoBarCode"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemCode = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoQty"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemQty = G_objService.SB_MyVal(JItem.ToString)
                    ' MakeDefFromMaterial runs after cargo number, name, bar code and quantity are
                    ' set and before the remaining fields. Any package, weight, volume or other
                    ' value present in the JSON therefore replaces what it filled in.
                    MyWMSOutPreItem.MakeDefFromMaterial()

                    JItem = JOBJECT(SubMakeInKeyWord("CgoType"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemStatus = G_objService.SB_MyVal(JItem.ToString)

                    JItem = JOBJECT(SubMakeInKeyWord("CgoPackage"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.PackageName = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoWt"))
                    If Not JItem Is Nothing Then
                        MyWMSOutPreItem.OutPreItemWeight = G_objService.SB_MyVal(JItem.ToString)
                        ' The total uses OutPreItemQty as it stands at this point; for example
                        ' CgoQty 10 and CgoWt 2.5 give OutPreItemTolWt 25. Without CgoWt the total
                        ' keeps whatever value it already had.
                        MyWMSOutPreItem.OutPreItemTolWt = MyWMSOutPreItem.OutPreItemQty * MyWMSOutPreItem.OutPreItemWeight
                    End If

                    JItem = JOBJECT(SubMakeInKeyWord("CgoVol"))
                    If Not JItem Is Nothing Then
                        MyWMSOutPreItem.OutPreItemVolumn = G_objService.SB_MyVal(JItem.ToString)
                        ' Same rule as the weight total: CgoQty 4 and CgoVol 0.5 give
                        ' OutPreItemTolVol 2.
                        MyWMSOutPreItem.OutPreItemTolVol = MyWMSOutPreItem.OutPreItemQty * MyWMSOutPreItem.OutPreItemVolumn
                    End If

                    JItem = JOBJECT(SubMakeInKeyWord("CgoPrice"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemPri = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoAmount"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemAmount = G_objService.SB_MyVal(JItem.ToString)
                    JItem = JOBJECT(SubMakeInKeyWord("CgoNote"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemNote = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoPkgQty"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPrePackageQty = G_objService.SB_MyVal(JItem.ToString)

                    JItem = JOBJECT(SubMakeInKeyWord("CgoQtyPerPkg"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreQtyPerPackage = G_objService.SB_MyVal(JItem.ToString)

                    JItem = JOBJECT(SubMakeInKeyWord("CgoCodeNo"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemCodeNo = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoStyleNo"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemStyleNo = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoMatch1Type"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemMatch1Type = G_objService.SB_MyVal(JItem.ToString)

                    JItem = JOBJECT(SubMakeInKeyWord("CgoMatch1No"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemMatch1No = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoMatch2No"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemMatch2No = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoModel"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemCargoModel = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoColor"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemColor = JItem.ToString

                    JItem = JOBJECT(SubMakeInKeyWord("CgoMatch3No"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemMatch3No = JItem.ToString

                    ' CgoMatch5No is read just before CgoMatch4No because the customer-code lookup
                    ' below uses it, together with the cargo number and CgoMatch1No read earlier.
                    JItem = JOBJECT(SubMakeInKeyWord("CgoMatch5No"))
                    If Not JItem Is Nothing Then MyWMSOutPreItem.OutPreItemMatch5No = JItem.ToString
                    JItem = JOBJECT(SubMakeInKeyWord("CgoMatch4No"))
                    ' The CgoMatch4No value is used only as InvoiceCode in the lookup of inbound
                    ' records. What is stored is the CustomerCode of the first inbound row that
                    ' matches, or an empty string when none matches.
                    If Not JItem Is Nothing Then
                        '客户批号

                        Dim strMyInvoice As String = JItem.ToString
                        '取客户码
                        strTemp = "select top 1 CustomerCode from WMSInItem,WMSInMain where WMSInItem.InMainID=WMSInMain.InMainID"
                        strTemp = strTemp & " and InItemCargoNo='" & Replace(MyWMSOutPreItem.OutPreItemCargoNo, "'", "''") & "' and InItemMatch1No='" & Replace(MyWMSOutPreItem.OutPreItemMatch1No, "'", "''") & "' "
                        strTemp = strTemp & " and InItemMatch5No='" & Replace(MyWMSOutPreItem.OutPreItemMatch5No, "'", "''") & "' and InvoiceCode='" & Replace(strMyInvoice, "'", "''") & "'"
                        rsTemp = G_objService.DB_ExecSelectSQL(strTemp, False)
                        If Not rsTemp.EOF Then
                            MyWMSOutPreItem.OutPreItemMatch4No = G_objService.SB_MyTrim(rsTemp.Fields("CustomerCode").Value)
                        Else
                            MyWMSOutPreItem.OutPreItemMatch4No = ""
                        End If
                    End If
                    arrItems.Add(MyWMSOutPreItem)
                Next
            End If

            ' Every item is checked before the first save, so a missing cargo number on any line
            ' rejects the whole message with nothing written; the error names the item by its
            ' cargo name.
            For iItemIdx = 0 To arrItems.Count - 1
                MyWMSOutPreItem = arrItems.Item(iItemIdx)
                If MyWMSOutPreItem.OutPreItemCargoNo.Length = 0 Then
                    oResult.OK = False
                    oResult.ErrorMessage = "商品" & MyWMSOutPreItem.OutPreItemCargoName & "编号不能为空！"
                    SubEDI_WMSImpOBLOut = False
                    Exit Function
                End If
            Next
            ' The bill is saved first because its OrderBillID is only known after that save and
            ' each item needs it.
            If objCBLWholeBill.SaveToDB = True Then
                If Not JArrayItem Is Nothing Then
                    For iItemIdx = 0 To arrItems.Count - 1
                        MyWMSOutPreItem = arrItems.Item(iItemIdx)
                        MyWMSOutPreItem.OrderBillID = objCBLWholeBill.Obj_OrderBill.OrderBillID
                        ' An item failure ends the loop at once. The order bill and the items
                        ' saved before it stay in the database, since nothing here removes them.
                        If MyWMSOutPreItem.SaveToDB() = False Then
                            oResult.OK = False
                            oResult.ErrorMessage = MyWMSOutPreItem.ErrorMessage
                            SubEDI_WMSImpOBLOut = False
                            Exit Function
                        End If
                    Next
                End If
                ' MainKey is set again from DRCode, the same value stored when OrderCode was read.
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = objCBLWholeBill.Obj_OrderBill.OrderBillID
                oResult.MainKey = objCBLWholeBill.Obj_OrderBill.DRCode
                SubEDI_WMSImpOBLOut = True
                Exit Function
            Else
                ' On a failed bill save no item is written, and the bill's own ErrorMessage is
                ' passed back to the caller.
                G_objService.Sys_WriteDebug("出库订单保存错误", objCBLWholeBill.ErrorMessage)
                oResult.OK = False
                oResult.ErrorMessage = objCBLWholeBill.ErrorMessage
                SubEDI_WMSImpOBLOut = False
            End If
        Catch ex As Exception
            ' The whole incoming message is written to the debug log together with the exception
            ' text.
            G_objService.Sys_WriteDebug("SubEDI_WMSOBLIn", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            SubEDI_WMSImpOBLOut = False
        End Try
    End Function

    '导出已经完成的出库信息,json
    Public Function SubEDI_WMSExpReleased(ByVal strMethod As String, _
                                      ByVal G_objService As SysServer, ByVal strCustomerNo As String, ByVal lMyOutPreMainID As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        ' objEDIOpMain is used only at the end, to record the payload, the HTTP response and the
        ' target URL.
        Dim objEDIOpMain As New SysEDIOpMain
        objEDIOpMain.SetService(G_objService)

        Dim objOrder As New Fennoza.AWWMSMain.WMSOutPreMain
        objOrder.SetService(G_objService)


        Dim sSQL As String
        ' IDs below 1 are refused before anything is loaded.
        If lMyOutPreMainID < 1 Then
            oResult.OK = False
            oResult.ErrorMessage = "ID不能小于0，不可操作!"
            SubEDI_WMSExpReleased = False
            Exit Function
        End If
        ' The JSON is built in sw's StringBuilder through writerJSon and read back as one string
        ' after the final Flush.
        Dim sw As StringWriter = New StringWriter
        Dim writerJSon As JsonTextWriter = New JsonTextWriter(sw)

        ' When LoadFromDB fails the function returns False without touching oResult and without
        ' posting or recording anything.
        If objOrder.LoadFromDB(lMyOutPreMainID) Then
            ' OutMainID below 1 means the plan has no linked actual outbound record yet, so only
            ' finished outbound plans are exported.
            If objOrder.OutMainID < 1 Then
                oResult.OK = False
                oResult.ErrorMessage = "出库未完成，不可操作!"
                SubEDI_WMSExpReleased = False
                Exit Function
            End If

            ' The outer object is opened only after both checks pass, so a refused plan leaves the
            ' writer empty.
            writerJSon.WriteStartObject()
            writerJSon.WritePropertyName(SubMakeOutKeyWord("WareHouseNo"))
            writerJSon.WriteValue(objOrder.WareHouseNo)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("DepartmentNo"))
            writerJSon.WriteValue(objOrder.DepartmentNo)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("OrderCode"))
            ' The outgoing OrderCode carries the plan's TransportCode, which is also returned in
            ' oResult.MainKey, while OrderID below carries the internal OutPreMainID.
            writerJSon.WriteValue(objOrder.TransportCode)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("OutDate"))
            ' The date goes out as text with a 24-hour clock rather than as a JSON date value.
            writerJSon.WriteValue(Format(objOrder.OutPreMainDate, "yyyy-MM-dd HH:mm:ss"))

            writerJSon.WritePropertyName(SubMakeOutKeyWord("OutType"))
            writerJSon.WriteValue(objOrder.OutPreMainType)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("OrderID"))
            writerJSon.WriteValue(objOrder.OutPreMainID)


            writerJSon.WritePropertyName(SubMakeOutKeyWord("CustomerNo"))
            writerJSon.WriteValue(objOrder.PreOutCustomerNo)

            ' OutPreMainDriverTel is written twice, under DriverTel and DriverMobile, and
            ' PaperCode is always written empty.
            writerJSon.WritePropertyName(SubMakeOutKeyWord("DriverTel"))
            writerJSon.WriteValue(objOrder.OutPreMainDriverTel)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("DriverName"))
            writerJSon.WriteValue(objOrder.OutPreMainDriverName)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("CarCode"))
            writerJSon.WriteValue(objOrder.OutPreMainCarNum)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("CarType"))
            writerJSon.WriteValue(objOrder.OutPreMainCarType)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("DriverMobile"))
            writerJSon.WriteValue(objOrder.OutPreMainDriverTel)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("PaperCode"))
            writerJSon.WriteValue("")

            writerJSon.WritePropertyName(SubMakeOutKeyWord("OrderQty"))
            writerJSon.WriteValue(objOrder.OutPreMainQuantity)
            writerJSon.WritePropertyName(SubMakeOutKeyWord("OrderWt"))
            writerJSon.WriteValue(objOrder.OutPreMainWT)
            writerJSon.WritePropertyName(SubMakeOutKeyWord("OrderVol"))
            writerJSon.WriteValue(objOrder.OutPreMainVol)

            writerJSon.WritePropertyName(SubMakeOutKeyWord("OrderNote"))
            writerJSon.WriteValue(objOrder.OutPreMainNote)
            writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoItems"))
            writerJSon.WriteStartArray()
            ' The inner joins to MTMaterial by cargo number and to MTObject by warehouse number
            ' mean that an item with no material record is left out. A plan whose warehouse has no
            ' object record yields an empty CgoItems array.
            sSQL = "Select WMSOutPreMain.WareHouseNo,MTObject.ObjectNameC,MaterialBarCode,MaterialNameC,WMSOutPreItem.* "
            sSQL = sSQL & " From WMSOutPreItem,WMSOutPreMain,MTMaterial,MTObject Where WMSOutPreItem.OutPreMainID=WMSOutPreMain.OutPreMainID And WMSOutPreItem.OutPreItemCargoNo=MTMaterial.MaterialNo"
            ' lMyOutPreMainID is an Integer, so concatenating it into the SQL adds only digits.
            sSQL = sSQL & " And WMSoutpremain.WareHouseNo=MTObject.ObjectNo And WMSOutPreMain.OutPreMainID=" & lMyOutPreMainID

            Dim rsOutPreItem As ADODB.Recordset
            rsOutPreItem = G_objService.DB_ExecSelectSQL(sSQL, False)
            ' Each joined row becomes one object in CgoItems; MoveNext at the end of the body
            ' advances the recordset so the loop reaches EOF.
            Do While Not rsOutPreItem.EOF

                writerJSon.WriteStartObject()


                ' CgoNo is always sent empty; the name and bar code sent come from MTMaterial, not
                ' from the item row.
                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoNo"))
                writerJSon.WriteValue("")

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoName"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("MaterialNameC").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoBarCode"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("MaterialBarCode").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoQty"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemQty").Value))


                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoWt"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemWeight").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoVol"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemVolumn").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoPrice"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemPri").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoAmount"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemAmount").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoCodeNo"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemCodeNo").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoStyleNo"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemStyleNo").Value))


                ' CgoMatch1Type, CgoModel, CgoColor and CgoMatch3No to CgoMatch5No are written as
                ' literal names, not passed through SubMakeOutKeyWord. They keep exactly this
                ' spelling whatever that function does to the other keys.
                writerJSon.WritePropertyName("CgoMatch1Type")
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemMatch1Type").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoMatch1No"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemMatch1No").Value))

                '型号
                writerJSon.WritePropertyName("CgoModel")
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemCargoModel").Value))

                '颜色
                writerJSon.WritePropertyName("CgoColor")
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemColor").Value))

                writerJSon.WritePropertyName("CgoMatch3No")
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemMatch3No").Value))

                writerJSon.WritePropertyName("CgoMatch4No")
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemMatch4No").Value))

                writerJSon.WritePropertyName("CgoMatch5No")
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemMatch5No").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoPkgQty"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPrePackageQty").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoPackage"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("PackageName").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoQtyPerPkg"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreQtyPerPackage").Value))

                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoNote"))
                writerJSon.WriteValue(G_objService.SB_MyTrim(rsOutPreItem.Fields("OutPreItemNote").Value))

                ' CgoType is fixed to "0" for every item.
                writerJSon.WritePropertyName(SubMakeOutKeyWord("CgoType"))
                writerJSon.WriteValue("0")

                writerJSon.WriteEndObject()
                rsOutPreItem.MoveNext()
            Loop
            ' Both the array and the outer object must be closed before Flush, or the text taken
            ' from sw would be incomplete JSON.
            writerJSon.WriteEndArray()
            writerJSon.WriteEndObject()
            writerJSon.Flush()
            Dim strJson As String = sw.GetStringBuilder().ToString()
            ' oResult.OK is set True as soon as the JSON exists, before the post; the Boolean
            ' return instead reflects whether the post succeeded.
            oResult.OK = True
            oResult.MainKey = objOrder.TransportCode '运输编号 单号
            oResult.DataContent = strJson

            Dim oResult2 As New EDIResult
            Dim bResult2 As Boolean
            ' The URL and the extra and data parameter settings all come from the EDI operation
            ' type. The response body lands in oResult2.DataContent and is stored with the
            ' request.
            bResult2 = modHTTP.SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, strJson, oResult2)
            If bResult2 Then
                ' Both outcomes are recorded with the same message text; only the third argument,
                ' 1 after a successful post and 0 after a failed one, tells them apart.
                objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!", lMyOutPreMainID, -1, oResult.MainKey, strJson, oResult2.DataContent, "URL:" & oEDIOpType.MTSendURL, 0)
            Else
                objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "生成数据成功!", lMyOutPreMainID, -1, oResult.MainKey, strJson, oResult2.DataContent, "URL:" & oEDIOpType.MTSendURL, 0)
            End If
            SubEDI_WMSExpReleased = bResult2
        Else
            SubEDI_WMSExpReleased = False
        End If
    End Function

    '导入入库 出库 订单 xml
    '库存转移订单 xml
    Public Function SubEDI_WMSImpOBLInOut(ByVal G_objService As SysServer, ByVal strEDI As String, ByVal oResult As EDIResult) As Boolean
        ' A malformed document or a BUDAT that CDate cannot parse ends in the Catch, which reports
        ' failure.
        Try
            ' One SvcCBWholeBill is shared by every line of the message and later reloaded for
            ' each new order; MyWMSFunMain is used only in the planning pass after all lines are
            ' stored.
            Dim objCBLWholeBill As New SvcCBWholeBill
            Dim MyWMSFunMain As New WMSFunMain
            objCBLWholeBill.SetService(G_objService)
            MyWMSFunMain.SetService(G_objService)
            Dim XMLDoc As New XmlDocument
            Dim xmlRoot As XmlElement
            Dim xmlNode As XmlNode, xmlNode2 As XmlNode
            Dim xmlIdx As Integer
            Dim strUnmatchedCodes As String = ""
            Dim lOrderBillID As Integer
            Dim strNewOrderIDs As String = ""
            '先解析主体
            XMLDoc.LoadXml(strEDI)
            ' SelectSingleNode on the document matches only a root element named WMMBID02. Without
            ' it, or without IDOC or E1MBXYH beneath it, nothing is imported and the function
            ' still returns True.
            xmlRoot = XMLDoc.SelectSingleNode("WMMBID02")
            If Not xmlRoot Is Nothing Then
                xmlRoot = xmlRoot.SelectSingleNode("IDOC")
                If Not xmlRoot Is Nothing Then
                    '判断业务类型
                    '根据变化的收货 发货地点进行判断
                    '0318 入库 = 301 + 325
                    '0318 出库 = 302 + 326
                    '0305 出库   = 201 ? + 313  返回的是321? / 202 + 314  

                    xmlNode = xmlRoot.SelectSingleNode("E1MBXYH")
                    If Not xmlNode Is Nothing Then
                        ' Each E1MBXYI child is one movement line, handled in document order, and
                        ' one message can create several orders.
                        Dim xmlItemList As XmlNodeList = xmlNode.SelectNodes("E1MBXYI")
                        For xmlIdx = 0 To xmlItemList.Count - 1
                            xmlNode2 = xmlItemList.Item(xmlIdx)
                            If Not xmlNode2 Is Nothing Then
                                Dim BWART As String '类型code
                                Dim SHKZG As String '业务方式

                                '移动类型
                                BWART = ReadXMLNodeValue(XMLDoc, xmlNode2, "BWART")
                                ' SHKZG decides the direction below: S makes an inbound order of
                                ' type 200, any other value an outbound order of type 250. Only
                                ' lines whose BWART is one of the eighteen movement types listed
                                ' next are used; other lines are skipped with no order, item or
                                ' log entry.
                                SHKZG = ReadXMLNodeValue(XMLDoc, xmlNode2, "SHKZG")
                                '!!!!根据移动类型和收发地点识别
                                '取所有收发地点 301\302\309\310\311\312\321\322\323\324\325\326\343\344\349\350\453\454
                                If (BWART = "301" Or BWART = "302" Or BWART = "309" Or BWART = "310" Or BWART = "311" Or BWART = "312" _
                                    Or BWART = "321" Or BWART = "322" Or BWART = "323" Or BWART = "324" Or BWART = "325" Or BWART = "326" _
                                    Or BWART = "343" Or BWART = "344" Or BWART = "349" Or BWART = "350" _
                                    Or BWART = "453" Or BWART = "454") Then
                                    ' The two branches differ only for inbound lines. When LGORT
                                    ' or UMLGO maps through CvtFinCodeToNo to a number, BUDAT is
                                    ' parsed with CDate and stored as yyyy-MM-dd text; otherwise
                                    ' BUDAT is stored as sent. Outbound lines take StockDate from
                                    ' BKTXT in both branches.
                                    If CvtFinCodeToNo(G_objService, ReadXMLNodeValue(XMLDoc, xmlNode2, "LGORT")) <> "" Or CvtFinCodeToNo(G_objService, ReadXMLNodeValue(XMLDoc, xmlNode2, "UMLGO")) <> "" Then
                                        If SHKZG = "S" Then
                                            '入库单
                                            objCBLWholeBill.Obj_OrderBill.OBLInnerType = 200
                                            objCBLWholeBill.Obj_Stock.StockDate = Format(CDate(ReadXMLNodeValue(XMLDoc, xmlNode, "BUDAT")), "yyyy-MM-dd")
                                        Else
                                            '出库单
                                            objCBLWholeBill.Obj_OrderBill.OBLInnerType = 250
                                            objCBLWholeBill.Obj_Stock.StockDate = ReadXMLNodeValue(XMLDoc, xmlNode, "BKTXT")
                                        End If
                                    Else
                                        If SHKZG = "S" Then
                                            '入库单
                                            objCBLWholeBill.Obj_OrderBill.OBLInnerType = 200
                                            objCBLWholeBill.Obj_Stock.StockDate = ReadXMLNodeValue(XMLDoc, xmlNode, "BUDAT")
                                        Else
                                            '出库单
                                            objCBLWholeBill.Obj_OrderBill.OBLInnerType = 250
                                            objCBLWholeBill.Obj_Stock.StockDate = ReadXMLNodeValue(XMLDoc, xmlNode, "BKTXT")
                                        End If
                                    End If

                                    ' SMBLN is stored as CustomerCode; it also names the order in
                                    ' the debug and log messages below.
                                    objCBLWholeBill.Obj_Customer.CustomerCode = ReadXMLNodeValue(XMLDoc, xmlNode2, "SMBLN") '事在工厂
                                    Dim Rs As Recordset
                                    ' Items join an existing order with customer '0203' when
                                    ' CustomerCode, OBLInnerType and StockDate all match, whether
                                    ' that order came from this message or an earlier one. New
                                    ' orders get that same customer below, so later items with
                                    ' the same key join them instead of creating a second order.
                                    Rs = G_objService.DB_ExecSelectSQL("Select svcorderbill.OrderBillID from SvcOrderBill,SvcOrderCustomer,SvcOrderStock where SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID and SvcOrderBill.OrderStockID=SvcOrderStock.OrderStockID and CustomerNo='0203' and OBLInnerType=" & objCBLWholeBill.Obj_OrderBill.OBLInnerType & " and CustomerCode='" & Replace(objCBLWholeBill.Obj_Customer.CustomerCode, "'", "''") & "' and StockDate='" & objCBLWholeBill.Obj_Stock.StockDate & "'", False)
                                    If Not Rs.EOF Then
                                        ' An order found by this lookup is not added to
                                        ' strNewOrderIDs, so the planning loop below runs only for
                                        ' orders created by this call.
                                        lOrderBillID = G_objService.SB_MyVal(Rs.Fields("OrderBillID").Value)
                                    Else
                                        ' objCBLWholeBill is reused for every item. Setting
                                        ' ObjStatus to New below makes each save create a new
                                        ' order, even though the same object was already saved for
                                        ' an earlier item.
                                        objCBLWholeBill.Obj_OrderBill.AirSeaType = 30 '运输方式
                                        objCBLWholeBill.Obj_OrderBill.ImExType = 0
                                        objCBLWholeBill.Obj_OrderBill.WholePartType = 1101
                                        objCBLWholeBill.Obj_OrderBill.DepartmentNo = "GYL"
                                        objCBLWholeBill.Obj_OrderBill.MakingDate = Now
                                        objCBLWholeBill.Obj_OrderBill.MakingPersonNo = "EDI"
                                        objCBLWholeBill.Obj_OrderBill.SysInitTruckBill = True
                                        objCBLWholeBill.Obj_OrderBill.SysInitTruckWithOBLID = True
                                        objCBLWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(1020, "")
                                        ' StockCutDate is set three hours after the moment of
                                        ' import.
                                        objCBLWholeBill.Obj_Stock.StockCutDate = DateAdd(DateInterval.Hour, 3, Now)
                                        objCBLWholeBill.Obj_OrderBill.ShippingDate = Now
                                        objCBLWholeBill.Obj_Customer.CustomerNo = "0203"
                                        objCBLWholeBill.Obj_OrderBill.MBLNote = ReadXMLNodeValue(XMLDoc, xmlNode, "BKTXT")
                                        ' StockCompanyNo is mapped from LGORT through
                                        ' CvtFinCodeToNo and can be empty when that code has no
                                        ' match.
                                        objCBLWholeBill.Obj_Stock.StockCompanyNo = CvtFinCodeToNo(G_objService, ReadXMLNodeValue(XMLDoc, xmlNode2, "LGORT"))
                                        '主订单号
                                        objCBLWholeBill.Obj_OrderBill.DRCode = ReadXMLNodeValue(XMLDoc, xmlNode2, "SMBLP")
                                        '箱编号 子母单
                                        objCBLWholeBill.Obj_OrderBill.SubOrderBillCode = ReadXMLNodeValue(XMLDoc, xmlNode2, "EBELN")
                                        '提单号
                                        objCBLWholeBill.Obj_OrderBill.VessleCode = ReadXMLNodeValue(XMLDoc, xmlNode2, "VBELN")

                                        '出入库标识
                                        objCBLWholeBill.Obj_OrderBill.VessleName = BWART
                                        ' BWART and SHKZG of the line that creates the order are
                                        ' kept in VessleName and Voyage; later lines that join the
                                        ' order do not change them.
                                        objCBLWholeBill.Obj_OrderBill.Voyage = SHKZG

                                        '客户暂时没用
                                        objCBLWholeBill.Obj_OrderBill.VessleNo = ReadXMLNodeValue(XMLDoc, xmlNode2, "WERKS")
                                        objCBLWholeBill.ObjStatus = SysConst.SysObjStatusConstants.SysObj_New
                                        objCBLWholeBill.SaveToDB()
                                        ' OrderBillID is read from the bill after SaveToDB and
                                        ' used both for this line's item and for the planning
                                        ' pass.
                                        lOrderBillID = objCBLWholeBill.Obj_OrderBill.OrderBillID
                                        ' strUnmatchedCodes holds the item code that did not resolve
                                        ' to a cargo number; it is added to MBLNote after the
                                        ' item's save and then emptied.
                                        strUnmatchedCodes = ""
                                        ' Each new ID is appended after a comma, giving ",101,102"
                                        ' for two new orders. Any segment that does not parse to a
                                        ' positive number is skipped below.
                                        strNewOrderIDs = strNewOrderIDs & "," & lOrderBillID
                                    End If
                                    Dim strItemCode As String
                                    ' Leading zeros are stripped, so MATNR 000000000012345 becomes
                                    ' 12345; CHARG is trimmed the same way below.
                                    strItemCode = ReadXMLNodeValue(XMLDoc, xmlNode2, "MATNR").TrimStart("0"c)
                                    ' The lookup above filters by OBLInnerType, so an existing
                                    ' order always has the same type as this item.
                                    If objCBLWholeBill.Obj_OrderBill.OBLInnerType = 200 Then
                                        ' A new item object is made for each line and marked New,
                                        ' so each line adds its own row under lOrderBillID.
                                        Dim objInPreItem As New WMSInPreItem
                                        objInPreItem.SetService(G_objService)
                                        '入库单
                                        objInPreItem.ObjStatus = SysConst.SysObjStatusConstants.SysObj_New
                                        objInPreItem.OrderBillID = lOrderBillID
                                        objInPreItem.InPreItemCode = strItemCode
                                        objInPreItem.MakeDefFromMaterial()
                                        ' An empty cargo number after MakeDefFromMaterial means
                                        ' the code matched no material; for code 12345,
                                        ' strUnmatchedCodes becomes /12345.
                                        If objInPreItem.InPreItemCargoNo = "" Then
                                            strUnmatchedCodes = strUnmatchedCodes + "/" + strItemCode
                                        End If
                                        objInPreItem.InPreItemMatch1No = ReadXMLNodeValue(XMLDoc, xmlNode2, "CHARG").TrimStart("0"c)
                                        objInPreItem.InPreItemQty = G_objService.SB_MyVal(ReadXMLNodeValue(XMLDoc, xmlNode2, "ERFMG"))
                                        objInPreItem.PackageName = ReadXMLNodeValue(XMLDoc, xmlNode2, "ERFME")
                                        ' INSMK maps X to status 2 and S to 1; any other value,
                                        ' including an empty one, gives 0.
                                        If ReadXMLNodeValue(XMLDoc, xmlNode2, "INSMK") = "X" Then
                                            objInPreItem.InPreItemStatus = 2 '不良
                                        ElseIf ReadXMLNodeValue(XMLDoc, xmlNode2, "INSMK") = "S" Then
                                            objInPreItem.InPreItemStatus = 1 '便宜品
                                        Else
                                            objInPreItem.InPreItemStatus = 0 '良品
                                        End If
                                        ' A failed item save is only logged; the loop moves on to
                                        ' the next line and the order remains.
                                        If objInPreItem.SaveToDB() = False Then
                                            G_objService.Sys_WriteDebug("入库货物信息新增失败！", "订单号：" & objCBLWholeBill.Obj_Customer.CustomerCode & "下的物料号：" & strItemCode)
                                        End If

                                        If strUnmatchedCodes <> "" Then
                                            ' The code is appended to the order's MBLNote in the
                                            ' database, so a note abc becomes abc/12345, and each
                                            ' unmatched line adds its own segment.
                                            G_objService.DB_ExecUpdateSQL("Update SvcOrderBill Set MBLNote=MBLNote + '" & Replace(strUnmatchedCodes, "'", "''") & "' Where OrderBillID=" & CStr(lOrderBillID), False)
                                            strUnmatchedCodes = ""
                                        End If
                                    Else
                                        ' Outbound items are built like inbound ones, with the
                                        ' same ERFMG quantity, ERFME package and INSMK status
                                        ' mapping.
                                        Dim objOutPreItem As New WMSOutPreItem
                                        objOutPreItem.SetService(G_objService)
                                        '出库单
                                        objOutPreItem.ObjStatus = SysConst.SysObjStatusConstants.SysObj_New
                                        objOutPreItem.OrderBillID = lOrderBillID
                                        objOutPreItem.OutPreItemCode = strItemCode
                                        objOutPreItem.MakeDefFromMaterial()
                                        objOutPreItem.OutPreItemMatch1No = ReadXMLNodeValue(XMLDoc, xmlNode2, "CHARG").TrimStart("0"c)
                                        objOutPreItem.OutPreItemQty = G_objService.SB_MyVal(ReadXMLNodeValue(XMLDoc, xmlNode2, "ERFMG"))
                                        objOutPreItem.PackageName = ReadXMLNodeValue(XMLDoc, xmlNode2, "ERFME")
                                        If ReadXMLNodeValue(XMLDoc, xmlNode2, "INSMK") = "X" Then
                                            objOutPreItem.OutPreItemStatus = 2 '不良
                                        ElseIf ReadXMLNodeValue(XMLDoc, xmlNode2, "INSMK") = "S" Then
                                            objOutPreItem.OutPreItemStatus = 1 '便宜品
                                        Else
                                            objOutPreItem.OutPreItemStatus = 0 '良品
                                        End If
                                        If objOutPreItem.SaveToDB() = False Then
                                            G_objService.Sys_WriteDebug("出库货物信息新增失败！", "订单号：" & objCBLWholeBill.Obj_Customer.CustomerCode & "下的物料号：" & strItemCode)
                                        End If

                                    End If
                                End If
                            End If
                        Next
                        ' Planning runs only when this call created at least one order. When every
                        ' line joined an existing order, control goes to the True return at the
                        ' end and this function leaves oResult unset.
                        If strNewOrderIDs <> "" Then
                            Dim xIdx As Integer
                            Dim nCount As Integer
                            nCount = G_objService.SB_SeperateGetCount(strNewOrderIDs, ",")
                            For xIdx = 1 To nCount
                                lOrderBillID = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strNewOrderIDs, xIdx, ","))
                                If lOrderBillID > 0 Then
                                    ' LoadFromDB replaces whatever the shared bill held from the
                                    ' last line, so the type tested next is the stored type of
                                    ' this order.
                                    objCBLWholeBill.LoadFromDB(lOrderBillID)
                                    If objCBLWholeBill.Obj_OrderBill.OBLInnerType = 200 Then
                                        '入库订单完成实入处理
                                        Dim lInMainID As Integer
                                        ' An inbound order is turned straight into an actual
                                        ' inbound record by MakeOBLInMain; a result of 0 or less
                                        ' counts as failure and is logged with
                                        ' MyWMSFunMain.ErrorMessage.
                                        lInMainID = MyWMSFunMain.MakeOBLInMain(objCBLWholeBill.Obj_OrderBill.OrderBillID, False, False, False)
                                        If lInMainID <= 0 Then
                                            G_objService.Sys_WriteDebug("入库订单生成实际入库失败！", "客户编号：" & objCBLWholeBill.Obj_Customer.CustomerCode & ",错误原因：" & MyWMSFunMain.ErrorMessage)
                                            ' oResult is overwritten for each order, so after
                                            ' several new orders it describes only the last one
                                            ' processed.
                                            oResult.OK = False
                                            oResult.ErrorMessage = MyWMSFunMain.ErrorMessage
                                        Else
                                            G_MakeLogB2C(G_objService, SysLogType.Log_B2C_Express, "导入入库订单" & objCBLWholeBill.Obj_Customer.CustomerCode & "成功！", -1, -1, objCBLWholeBill.Obj_OrderBill.OrderBillID)
                                            oResult.OK = True
                                            oResult.ErrorMessage = "导入入库数据成功！"
                                            oResult.MainID = objCBLWholeBill.Obj_OrderBill.OrderBillID
                                            oResult.MainKey = objCBLWholeBill.Obj_Customer.CustomerCode
                                        End If
                                    Else
                                        '出库订单生成出库计划
                                        Dim lOutPreMainID As Integer
                                        ' An outbound order gets an outbound plan from
                                        ' MakeOBLOutPreMain, where 0 or less again counts as
                                        ' failure.
                                        lOutPreMainID = MyWMSFunMain.MakeOBLOutPreMain(0, objCBLWholeBill.Obj_OrderBill.OrderBillID)
                                        If lOutPreMainID <= 0 Then
                                            G_objService.Sys_WriteDebug("生成出库计划失败", "客户编号：" & objCBLWholeBill.Obj_Customer.CustomerCode & ",错误原因：" & MyWMSFunMain.ErrorMessage)
                                            oResult.OK = False
                                            oResult.ErrorMessage = MyWMSFunMain.ErrorMessage
                                        Else
                                            G_MakeLogB2C(G_objService, SysLogType.Log_B2C_Express, "导入出库订单" & objCBLWholeBill.Obj_Customer.CustomerCode & "成功！", -1, -1, objCBLWholeBill.Obj_OrderBill.OrderBillID)
                                            oResult.OK = True
                                            oResult.ErrorMessage = "导入出库数据成功！"
                                            oResult.MainID = objCBLWholeBill.Obj_OrderBill.OrderBillID
                                            oResult.MainKey = objCBLWholeBill.Obj_Customer.CustomerCode
                                        End If
                                    End If
                                End If
                            Next
                            ' True is returned after the planning pass even if some order failed,
                            ' so callers must read oResult to see that.
                            SubEDI_WMSImpOBLInOut = True
                            Exit Function
                        End If
                    End If
                End If
            End If
            ' Reached when the expected nodes are missing or when no new order was created.
            SubEDI_WMSImpOBLInOut = True
        Catch ex As Exception
            ' The full XML is logged together with the exception text.
            G_objService.Sys_WriteDebug("SubEDI_WMSImpOBLInOut", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析XML内容错误!" & ex.Message
            SubEDI_WMSImpOBLInOut = False
        End Try
    End Function

End Module
