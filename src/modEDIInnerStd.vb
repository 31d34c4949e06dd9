' Turns inbound JSON EDI messages into saved orders. SubInnerStd_WMSImpOBLIn builds a warehouse
' inbound order with WMSInPreItem lines, and SubInnerStd_TMSImpOBL builds a transport order with
' TrkCargoItem lines. Each one parses oReceive.DataContent into a JObject, fills a new
' SvcCBWholeBill with fixed type codes, a server-generated flow number and whichever message keys
' are present, then checks the required fields. The header is saved first because every cargo line
' needs the OrderBillID that the save produces, and the lines are saved afterwards one by one.
' Every outcome is reported through oResult (OK, ErrorMessage, MainID, MainKey, FlowNo), the
' Boolean return matches oResult.OK, and exceptions are caught and reported rather than thrown.
Imports AWSysBase
Imports Fennoza.AWSvcMain
Imports Fennoza.AWTruckMain
Imports Fennoza.AWFMSMainBase
Imports Fennoza.AWTruckBase
Imports Fennoza.AWWMSMain
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Fennoza.AWSysPrevlige
Imports Fennoza.AWB2C
Imports Fennoza.AWSysInterface.EDIClient
''' <summary>
''' 客户定制处理
''' </summary>
Module modEDIInnerStd
    ''' <summary>
    ''' 外运的订单处理
    ''' </summary>
    Function SubInnerStd_WMSImpOBLIn(ByVal G_objService As AWSysBase.SysServer, ByVal oReceive As EDIReceive, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        ' All the work runs inside this Try, including JSON parsing and the CDec price conversion
        ' further down. Any exception ends the import with OK False and the exception text
        ' appended to the parse error message.
        Try
            ' The JSON must have an object at top level. A top-level array parses to a JArray, so
            ' the CType throws InvalidCastException and control goes to the Catch, not to the
            ' Nothing check below. A document of just "null" deserializes to Nothing and is
            ' rejected here.
            Dim oDef As JObject = CType(JsonConvert.DeserializeObject(oReceive.DataContent), JObject)
            If oDef Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            ' This token is reused for every key lookup. A JObject indexer gives Nothing for an
            ' absent key, so each "Not odef1 Is Nothing" guard skips only missing keys. A key that
            ' is present with JSON null yields a null JValue whose ToString is "", so it still
            ' assigns an empty string.
            Dim odef1 As JToken
            '入库通知


            Dim oSvcWholeBill As New SvcCBWholeBill()
            oSvcWholeBill.SetService(G_objService)
            ' These four codes are the same for every message handled by this method. The
            ' transport import sets AirSeaType 40 and OBLInnerType 182 in the same slots and keeps
            ' ImExType and WholePartType unchanged.
            oSvcWholeBill.Obj_OrderBill.AirSeaType = 30
            oSvcWholeBill.Obj_OrderBill.ImExType = 0
            oSvcWholeBill.Obj_OrderBill.WholePartType = 1101
            oSvcWholeBill.Obj_OrderBill.OBLInnerType = 200
            ' The department defaults to a server parameter and is replaced further down if the
            ' message carries a DepartmentNo key.
            oSvcWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)

            oSvcWholeBill.Obj_OrderBill.MakingDate = Now
            ' The maker and the order code come from the server, not from the message. The flow
            ' number is requested here, before any validation, so the request is made even for
            ' messages that are later rejected for a missing customer, warehouse or cargo number.
            oSvcWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.DB_GetSystemValue(10217)
            oSvcWholeBill.Obj_OrderBill.SysInitTruckBill = True
            oSvcWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(1020, "")
            ' Both dates default to the time of import. The OrderInDate and ShippingDate keys
            ' below override them only when those keys exist.
            oSvcWholeBill.Obj_Stock.StockDate = Now
            oSvcWholeBill.Obj_OrderBill.ShippingDate = Now

            ' Every key name passes through modEDICommon.SubMakeInKeyWord before it indexes the
            ' JObject. The names written in this method are therefore inputs to that function, not
            ' necessarily the literal JSON property names.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("WareHouseNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Stock.StockCompanyNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DepartmentNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.DepartmentNo = odef1.ToString()
            End If
            ' The sender's order code is stored as CustomerCode and copied to oResult.MainKey
            ' straight away. Any failure response returned after this point still carries the
            ' sender's reference.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.CustomerCode = odef1.ToString()
                oResult.MainKey = oSvcWholeBill.Obj_Customer.CustomerCode
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderInDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Stock.StockDate = G_objService.DB_MyDate(odef1.ToString)
            End If


            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderInType"))
            If Not odef1 Is Nothing Then
                ' Numeric fields go through SB_MyVal on the token's text rather than through a
                ' direct cast. CgoPrice further down is the exception and uses CDec.
                oSvcWholeBill.Obj_Stock.StkGetType = G_objService.SB_MyVal(odef1.ToString())
            End If


            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerNo"))
            If Not odef1 Is Nothing Then
                ' CustomerNo is the only customer field that is checked later. Without it the
                ' method returns False before anything is saved.
                oSvcWholeBill.Obj_Customer.CustomerNo = odef1.ToString()

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("SubCustomerNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.SubCustomerNo = odef1.ToString()

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerContactor"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.Contactor = odef1.ToString()

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerTel"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.Tel = odef1.ToString()

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerFax"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.Fax = odef1.ToString()

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerEmail"))
            If Not odef1 Is Nothing Then

            End If
            ' Driver and vehicle details go onto Obj_Truck. The header's SysInitTruckBill flag was
            ' already set True for every message, whether or not any of these keys are present.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("TruckCompanyNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Truck.TruckCompanyNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DriverTel"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DriverName"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Truck.TruckDriverName = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CarCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Truck.TruckCode = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CarType"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Truck.TruckCarType = G_objService.SB_MyVal(odef1.ToString())
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DriverMobile"))
            If Not odef1 Is Nothing Then
                ' Keys are mapped by these assignments, not by name: DriverMobile is stored in
                ' TruckCompanyTel, and PaperCode below is stored in TruckCompanyEmail.
                oSvcWholeBill.Obj_Truck.TruckCompanyTel = odef1.ToString

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("PaperCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Truck.TruckCompanyEmail = odef1.ToString
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("VenderNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Shipper.ShipperNo = odef1.ToString

            End If
            ' InvoiceCode and BLCode both write DRCode. BLCode is read later, so it wins when a
            ' message carries both. For example, InvoiceCode "A1" with BLCode "B2" leaves DRCode
            ' as "B2".
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("InvoiceCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.DRCode = odef1.ToString

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("VenderContactor"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("VenderTel"))
            If Not odef1 Is Nothing Then

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("VenderFax"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("VenderEmail"))
            If Not odef1 Is Nothing Then
            End If
            ' Header totals are stored as sent. Nothing here sums them from, or checks them
            ' against, the CgoItems lines.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderQty"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Quantity.QuantityCount = G_objService.SB_MyVal(odef1.ToString())
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderWt"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Quantity.WeightCount = G_objService.SB_MyVal(odef1.ToString())
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderVol"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Quantity.VolumnCount = G_objService.SB_MyVal(odef1.ToString())
            End If
            ' OrderNote is stored in MBLNote in this import, whereas the transport import puts
            ' OrderNote into OrderBillNote.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderNote"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.MBLNote = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepType1"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepType2"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepType3"))
            If Not odef1 Is Nothing Then

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNo1"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNo2"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNo3"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNote1"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNote2"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNote3"))
            If Not odef1 Is Nothing Then

            End If
            ' TransMode is converted through SB_MyVal into the numeric TransModeType.
            ' DeclareCorpNo becomes the customs agent number.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("TransMode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.TransModeType = G_objService.SB_MyVal(odef1.ToString)
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DeclareCorpNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Custom.CustomAgentNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("BLCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.DRCode = odef1.ToString()
            End If

            ' Voyage is looked at only when VesselName is present, and it is appended after a
            ' single space. For example, VesselName "ALPHA" with Voyage "012E" gives VessleName
            ' "ALPHA 012E". A Voyage sent without a VesselName is ignored.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("VesselName"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.VessleName = odef1.ToString() & ""
                odef1 = oDef(modEDICommon.SubMakeInKeyWord("Voyage"))
                If Not odef1 Is Nothing Then
                    oSvcWholeBill.Obj_OrderBill.VessleName += " " & odef1.ToString()
                End If
            End If
            ' A ShippingDate key replaces the Now default that was set together with the header
            ' codes.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("ShippingDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.ShippingDate = G_objService.DB_MyDate(odef1.ToString)
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("PortRegionNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Port.PortRegionNo = odef1.ToString()
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OverPortDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.PortOverDate = G_objService.DB_MyDate(odef1.ToString())
            End If
            ' By these assignments, CustomCode is stored in Obj_Custom.DocGetContactor and
            ' FeeGrpNo is stored in Obj_Air.To1.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Custom.DocGetContactor = odef1.ToString()
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("FeeGrpNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Air.To1 = odef1.ToString()
            End If
            ' The required-field checks run after every header key has been read and before
            ' anything is saved, so a rejection at this point writes nothing to the database.
            If oSvcWholeBill.Obj_Customer.CustomerNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "解析没有对应的委托客户错误！"
                Return False
            End If
            ' Only this warehouse import requires the WareHouseNo value; the transport import has
            ' no warehouse check.
            If oSvcWholeBill.Obj_Stock.StockCompanyNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "没有对应的操作仓库！"
                Return False

            End If
            ' Lines are collected in oLst first and saved only after the header has been saved,
            ' because each line is tied to the header's OrderBillID.
            Dim iX As Integer
            Dim oLst As New ArrayList()
            Dim oPreItem As New WMSInPreItem()
            oPreItem.SetService(G_objService)
            ' If the CgoItems key is absent, the result is Nothing and the order is saved with no
            ' lines. If CgoItems is present but is not a JSON array, the implicit conversion fails
            ' and control goes to the Catch.
            Dim oArr As JArray = oDef(modEDICommon.SubMakeInKeyWord("CgoItems"))
            If Not oArr Is Nothing Then
                For iX = 0 To oArr.Count - 1
                    ' A new WMSInPreItem is created for each element so that the entries in oLst
                    ' stay independent. Reusing one instance would leave every list entry holding
                    ' the last element's values.
                    oPreItem = New WMSInPreItem()
                    oPreItem.SetService(G_objService)
                    ' Each array element must be a JSON object. Any other element type fails this
                    ' conversion and aborts the whole import through the Catch.
                    Dim oChild As JObject = oArr(iX)
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoNo"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemCargoNo = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoName"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemCargoName = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoBarCode"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemCode = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoQty"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemQty = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    ' MakeDefFromMaterial runs after the cargo number, name, barcode and quantity
                    ' are set, and before the remaining fields are read. Any of those later fields
                    ' present in the message replaces whatever the call may have filled in for
                    ' that same field.
                    oPreItem.MakeDefFromMaterial()

                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoType"))
                    If Not odef1 Is Nothing Then

                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPackage"))
                    If Not odef1 Is Nothing Then

                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoWt"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemTolWt = G_objService.SB_MyVal(odef1.ToString())
                    End If

                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoVol"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemTolVol = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPrice"))
                    If Not odef1 Is Nothing Then
                        ' Unlike the other numeric fields, the price uses CDec directly. A
                        ' non-numeric or empty CgoPrice string throws, and the whole message fails
                        ' with the JSON error text. CDec also reads the decimal separator
                        ' according to the current culture.
                        oPreItem.InPreItemPri = CDec(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoAmount"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemAmount = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoNote"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemNote = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPkgQty"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPrePackageQty = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoQtyPerPkg"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreQtyPerPackage = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoCodeNo"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemCodeNo = odef1.ToString()
                    End If

                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoStyleNo"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemStyleNo = odef1.ToString()
                    End If
                    ' This key is looked up by its literal name, without passing through
                    ' SubMakeInKeyWord as every other key in this method does.
                    odef1 = oChild("CgoMatch1No")
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemMatch1No = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoMatch2No"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemMatch2No = odef1.ToString()
                    End If
                    ' CgoIdx is stored in InPreItemColor, and CgoNetWt and CgoHSCode fill the net
                    ' weight and HS code fields.
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoIdx"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemColor = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoNetWt"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemNetWt = G_objService.SB_MyVal(odef1.ToString)
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoHSCode"))
                    If Not odef1 Is Nothing Then
                        oPreItem.InPreItemHSCode = odef1.ToString()
                    End If
                    ' Lines enter oLst in message order and are validated and saved in that same
                    ' order.
                    oLst.Add(oPreItem)
                Next
            End If

            ' Every line needs a cargo number. The first line without one stops the import before
            ' the header is saved, and the message names that line by its cargo name. For example,
            ' a line with CgoName "Pen" and no CgoNo returns "商品Pen编号不能为空！".
            For iX = 0 To oLst.Count - 1
                oPreItem = CType(oLst(iX), WMSInPreItem)
                If oPreItem.InPreItemCargoNo.Length = 0 Then
                    oResult.OK = False
                    oResult.ErrorMessage = "商品" & oPreItem.InPreItemCargoName & "编号不能为空！"
                    Return False
                End If
            Next
            ' Saving the header produces the OrderBillID. The success log entry is written before
            ' any line is saved, so it appears even if a line save fails afterwards.
            If oSvcWholeBill.SaveToDB() Then
                G_MakeLogB2C(G_objService, SysLogType.Log_B2C_Express, "导入入库订单" & oSvcWholeBill.Obj_Customer.CustomerCode & "成功！", -1, -1, oSvcWholeBill.Obj_OrderBill.OrderBillID)
                If Not oArr Is Nothing Then
                    ' Lines are saved one at a time. If one fails, the method returns False with
                    ' that line's error message. The header and any lines saved before it stay in
                    ' the database, because nothing here removes them.
                    For iX = 0 To oLst.Count - 1
                        oPreItem = CType(oLst(iX), WMSInPreItem)
                        oPreItem.OrderBillID = oSvcWholeBill.Obj_OrderBill.OrderBillID
                        If Not oPreItem.SaveToDB() Then
                            oResult.OK = False
                            oResult.ErrorMessage = oPreItem.ErrorMessage
                            Return False
                        End If
                    Next
                End If
                ' On full success, oResult carries the new order ID, the sender's order code and
                ' the generated flow number.
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = oSvcWholeBill.Obj_OrderBill.OrderBillID
                oResult.MainKey = oSvcWholeBill.Obj_Customer.CustomerCode
                oResult.FlowNo = oSvcWholeBill.Obj_OrderBill.OrderBillCode
                Return True
            Else
                ' When the header save fails, the bill's own error text is written to the debug
                ' log and passed back unchanged in oResult; no line has been saved yet at this
                ' point.
                G_objService.Sys_WriteDebug("入库订单保存错误", oSvcWholeBill.ErrorMessage)
                oResult.OK = False
                oResult.ErrorMessage = oSvcWholeBill.ErrorMessage
                Return False
            End If
        Catch ex As Exception
            ' The raw message text is logged together with the exception, so the payload that
            ' failed can be inspected afterwards.
            G_objService.Sys_WriteDebug("SubInnerStd_WMSImpOBLIn", ex.Message & "  " & oReceive.DataContent)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Transport counterpart of the warehouse import, with the same parse, fill, validate, then
    ''' save-header-then-lines flow. It differs in its fixed codes and flow-number key, in using
    ''' TrkCargoItem lines, and in reading load and destination address keys instead of warehouse
    ''' keys. Only CustomerNo and each line's cargo number are required.
    ''' </summary>
    Function SubInnerStd_TMSImpOBL(ByVal G_objService As AWSysBase.SysServer, ByVal oReceive As EDIReceive, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        Try
            Dim oDef As JObject = CType(JsonConvert.DeserializeObject(oReceive.DataContent), JObject)
            If oDef Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim odef1 As JToken


            Dim oSvcWholeBill As New SvcCBWholeBill()
            oSvcWholeBill.SetService(G_objService)
            ' These are the same four code slots as in the warehouse import, with AirSeaType 40
            ' and OBLInnerType 182. The flow number below is requested with 1300 instead of 1020.
            oSvcWholeBill.Obj_OrderBill.AirSeaType = 40
            oSvcWholeBill.Obj_OrderBill.ImExType = 0
            oSvcWholeBill.Obj_OrderBill.WholePartType = 1101
            oSvcWholeBill.Obj_OrderBill.OBLInnerType = 182
            oSvcWholeBill.Obj_OrderBill.DepartmentNo = G_objService.LG_GetParaStr(100)

            oSvcWholeBill.Obj_OrderBill.MakingDate = Now
            oSvcWholeBill.Obj_OrderBill.MakingPersonNo = G_objService.DB_GetSystemValue(10217)
            oSvcWholeBill.Obj_OrderBill.SysInitTruckBill = True
            oSvcWholeBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(1300, "")
            oSvcWholeBill.Obj_OrderBill.ShippingDate = Now
            ' StatusOrderBillType is set explicitly to 0 only in this import; the warehouse import
            ' leaves it untouched.
            oSvcWholeBill.Obj_OrderBill.StatusOrderBillType = 0
            ' By these assignments, LoadDepNo is stored in ClassNo and DestDepNo in SubDepNo.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadDepNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.ClassNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestDepNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.SubDepNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DepartmentNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.DepartmentNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.CustomerCode = odef1.ToString()
                oResult.MainKey = oSvcWholeBill.Obj_Customer.CustomerCode
            End If
            ' OrderType is converted through SB_MyVal into VANType. SalesNo and OpNo are copied as
            ' text.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderType"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.VANType = G_objService.SB_MyVal(odef1.ToString())
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("SalesNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.SalesNo = odef1.ToString
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OpNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.OPNo = odef1.ToString
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderNote"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.OrderBillNote = odef1.ToString()
            End If


            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderInType"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Stock.StkGetType = G_objService.SB_MyVal(odef1.ToString())
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.CustomerNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("SubCustomerNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.SubCustomerNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerContactor"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.Contactor = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerTel"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.Tel = odef1.ToString()
            End If
            ' In this method CustomerEmail is stored in Customer.Fax, and no CustomerFax key is
            ' read.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomerEmail"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.Fax = odef1.ToString()
            End If
            ' When LoadAddrNo is non-empty, TrkFunMain.MakeAddrShipper is called with the bill and
            ' that number before any of the individual Load* keys are read. Those keys are
            ' therefore applied after whatever that call does to the bill.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadAddrNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Shipper.ShipperNo = odef1.ToString()
                If oSvcWholeBill.Obj_Shipper.ShipperNo.Length > 0 Then
                    Dim oTruckFun As New TrkFunMain()
                    oTruckFun.SetService(G_objService)
                    oTruckFun.MakeAddrShipper(oSvcWholeBill, oSvcWholeBill.Obj_Shipper.ShipperNo)
                End If
            End If
            ' Load* keys are applied only when their text is non-empty, so an empty or JSON-null
            ' value leaves the field as it was, including anything MakeAddrShipper set. The Dest*
            ' keys below have no such check and do write empty strings.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadProvinceNo"))
            If Not (odef1 Is Nothing) Then
                If odef1.ToString.Length > 0 Then
                    oSvcWholeBill.Obj_Port.LoadProvinceNo = odef1.ToString()
                End If

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadProvinceName"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadCityNo"))
            If Not odef1 Is Nothing Then
                If odef1.ToString.Length > 0 Then
                    oSvcWholeBill.Obj_Port.LoadCityNo = odef1.ToString()
                End If

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadCityName"))
            If Not odef1 Is Nothing Then

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadAreaNo"))
            If Not odef1 Is Nothing Then
                If odef1.ToString.Length > 0 Then
                    oSvcWholeBill.Obj_Port.LoadAreaNo = odef1.ToString()
                End If

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadAreaName"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadAddress"))
            If Not odef1 Is Nothing Then
                If odef1.ToString.Length > 0 Then
                    oSvcWholeBill.Obj_Shipper.Shipper = odef1.ToString()
                End If

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadContactor"))
            If Not odef1 Is Nothing Then
                If odef1.ToString.Length > 0 Then
                    oSvcWholeBill.Obj_Shipper.ShipperPersonNo = odef1.ToString()
                End If

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadTel"))
            If Not odef1 Is Nothing Then
                If odef1.ToString.Length > 0 Then
                    oSvcWholeBill.Obj_Shipper.Shippertel = odef1.ToString()
                End If

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadEmail"))
            If Not odef1 Is Nothing Then
                If odef1.ToString.Length > 0 Then
                    oSvcWholeBill.Obj_Shipper.ShipperFax = odef1.ToString()
                End If

            End If
            ' By these assignments, the load cargo type and load date go into
            ' Obj_Customer.FixDocType and FixShippingDate. The matching destination keys further
            ' down use FixDocIndex and FixArriveDate.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadCgoType"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.FixDocType = G_objService.SB_MyVal(odef1.ToString())
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadOrderDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.FixShippingDate = G_objService.DB_MyDate(odef1.ToString())

            End If

            ' BookDate and ShippingDate both write the bill's ShippingDate. ShippingDate is read
            ' later and wins when both are sent, and either one replaces the Now default.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("BookDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.ShippingDate = G_objService.DB_MyDate(odef1.ToString())

            End If

            ' LoadNote is stored in Obj_Stock.StockNote; DestNote goes to MBLNote further down.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("LoadNote"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Stock.StockNote = odef1.ToString
            End If
            ' DestAddrNo only sets ConsigneeNo. Unlike LoadAddrNo, it triggers no address call, so
            ' the consignee fields come only from the Dest* keys that follow.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestAddrNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Shipper.ConsigneeNo = odef1.ToString()
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestProvinceNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Port.DestProvinceNo = odef1.ToString()

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestProvinceName"))
            If Not odef1 Is Nothing Then
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestCityNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Port.DestCityNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestCityName"))
            If Not odef1 Is Nothing Then

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestAreaNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Port.DestAreaNo = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestAreaName"))
            If Not odef1 Is Nothing Then

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestAddress"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Shipper.Consignee = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestContactor"))
            If Not (odef1 Is Nothing) Then
                oSvcWholeBill.Obj_Shipper.ConsigneePerson = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestTel"))
            If Not (odef1 Is Nothing) Then
                oSvcWholeBill.Obj_Shipper.ConsigneeTel = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestEmail"))
            If Not (odef1 Is Nothing) Then
                ' By this assignment, DestEmail is stored in ConsigneeTax.
                oSvcWholeBill.Obj_Shipper.ConsigneeTax = odef1.ToString()
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestCgoType"))
            If Not odef1 Is Nothing Then

                oSvcWholeBill.Obj_Customer.FixDocIndex = G_objService.SB_MyVal(odef1.ToString())


            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestOrderDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.FixArriveDate = G_objService.DB_MyDate(odef1.ToString())

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestNote"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.MBLNote = odef1.ToString()
            End If

            ' DestHour is converted through SB_MyVal into Obj_Customer.DebitCount.
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DestHour"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Customer.DebitCount = G_objService.SB_MyVal(odef1.ToString())
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepType1"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepType2"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepType3"))
            If Not odef1 Is Nothing Then

            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNo1"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNo2"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNo3"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNote1"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNote2"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OrderKeepNote3"))
            If Not odef1 Is Nothing Then

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("TransMode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.TransModeType = G_objService.SB_MyVal(odef1.ToString)
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("DeclareCorpNo"))
            If Not odef1 Is Nothing Then

                oSvcWholeBill.Obj_Custom.CustomAgentNo = odef1.ToString()

            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("BLCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.DRCode = odef1.ToString()
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("VesselName"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.VessleName = odef1.ToString() & ""
                odef1 = oDef(modEDICommon.SubMakeInKeyWord("Voyage"))
                If Not odef1 Is Nothing Then
                    oSvcWholeBill.Obj_OrderBill.VessleName += " " & odef1.ToString()
                End If
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("ShippingDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.ShippingDate = G_objService.DB_MyDate(odef1.ToString)
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("PortRegionNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Port.PortRegionNo = odef1.ToString()
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("OverPortDate"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_OrderBill.PortOverDate = G_objService.DB_MyDate(odef1.ToString())
            End If
            odef1 = oDef(modEDICommon.SubMakeInKeyWord("CustomCode"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Custom.DocGetContactor = odef1.ToString()
            End If

            odef1 = oDef(modEDICommon.SubMakeInKeyWord("FeeGrpNo"))
            If Not odef1 Is Nothing Then
                oSvcWholeBill.Obj_Air.To1 = odef1.ToString()
            End If
            ' Only the customer is required here. Unlike the warehouse import, there is no
            ' StockCompanyNo check.
            If oSvcWholeBill.Obj_Customer.CustomerNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "解析没有对应的委托客户错误！"
                Return False
            End If


            ' As in the warehouse import, lines are collected before the header is saved and
            ' written only after it has its OrderBillID.
            Dim iX As Integer
            Dim oLst As New ArrayList()
            Dim oItem As New TrkCargoItem()
            oItem.SetService(G_objService)
            Dim oArr As JArray = oDef(modEDICommon.SubMakeInKeyWord("CgoItems"))
            If Not oArr Is Nothing Then
                For iX = 0 To oArr.Count - 1
                    ' A new TrkCargoItem is created for each element. Each one gets its own making
                    ' time, and its maker comes from server parameter 101 rather than from the
                    ' system value used for the header.
                    oItem = New TrkCargoItem()
                    oItem.SetService(G_objService)
                    oItem.MakingDate = Now
                    oItem.MakingPersonNo = G_objService.LG_GetParaStr(101)
                    Dim oChild As JObject = oArr(iX)
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoNo"))
                    If Not odef1 Is Nothing Then
                        oItem.TrkCargoNo = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoName"))
                    If Not odef1 Is Nothing Then
                        oItem.TrkCargoName = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoBarCode"))
                    If Not odef1 Is Nothing Then

                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoQty"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemQty = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    ' MakeDefFromMaterial runs after the number, name and quantity are set. The
                    ' package, weight, volume, price and other fields read afterwards replace
                    ' whatever it may have filled in for the same fields.
                    oItem.MakeDefFromMaterial()

                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPackage"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemPackage = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoWt"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemWT = G_objService.SB_MyVal(odef1.ToString())
                    End If

                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoVol"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemVol = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPrice"))
                    If Not odef1 Is Nothing Then
                        ' The price uses CDec directly, as in the warehouse import. A non-numeric
                        ' or empty CgoPrice throws and fails the whole message through the Catch.
                        oItem.CargoItemPri = CDec(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoAmount"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemAmount = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoNote"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemNote = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPkgQty"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemPkgQty = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoCodeNo"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemCodeNo = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoStyleNo"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemStyleNo = odef1.ToString()
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoIdx"))
                    If Not odef1 Is Nothing Then
                        ' CgoIdx is stored in CargoItemRow as text.
                        oItem.CargoItemRow = odef1.ToString()
                    End If
                    ' Per-unit weight and volume and the length, width and height are stored as
                    ' sent. Nothing here derives totals from them or checks them against CgoWt and
                    ' CgoVol.
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPerWt"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemPerWT = G_objService.SB_MyVal(odef1.ToString)
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoPerVol"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemPerVol = G_objService.SB_MyVal(odef1.ToString())
                    End If

                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoLen"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemLen = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoWid"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemWid = G_objService.SB_MyVal(odef1.ToString())
                    End If
                    odef1 = oChild(modEDICommon.SubMakeInKeyWord("CgoHei"))
                    If Not odef1 Is Nothing Then
                        oItem.CargoItemHei = G_objService.SB_MyVal(odef1.ToString())
                    End If

                    oLst.Add(oItem)
                Next
            End If

            ' Every line needs a cargo number. The first line without one stops the import before
            ' the header is saved, naming the line by its cargo name.
            For iX = 0 To oLst.Count - 1
                oItem = CType(oLst(iX), TrkCargoItem)
                If oItem.TrkCargoNo.Length = 0 Then
                    oResult.OK = False
                    oResult.ErrorMessage = "商品" & oItem.TrkCargoName & "编号不能为空！"
                    Return False
                End If
            Next
            ' The save order and logging match the warehouse import, including the same log text,
            ' written before any line is saved.
            If oSvcWholeBill.SaveToDB() Then
                G_MakeLogB2C(G_objService, SysLogType.Log_B2C_Express, "导入入库订单" & oSvcWholeBill.Obj_Customer.CustomerCode & "成功！", -1, -1, oSvcWholeBill.Obj_OrderBill.OrderBillID)
                If Not oArr Is Nothing Then
                    For iX = 0 To oLst.Count - 1
                        oItem = CType(oLst(iX), TrkCargoItem)
                        oItem.OrderBillID = oSvcWholeBill.Obj_OrderBill.OrderBillID
                        ' A failing line returns its own error message. The header and any earlier
                        ' lines stay saved.
                        If Not oItem.SaveToDB() Then
                            oResult.OK = False
                            oResult.ErrorMessage = oItem.ErrorMessage
                            Return False
                        End If
                    Next
                End If
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = oSvcWholeBill.Obj_OrderBill.OrderBillID
                oResult.MainKey = oSvcWholeBill.Obj_Customer.CustomerCode
                oResult.FlowNo = oSvcWholeBill.Obj_OrderBill.OrderBillCode
                Return True
            Else
                G_objService.Sys_WriteDebug("入库订单保存错误", oSvcWholeBill.ErrorMessage)
                oResult.OK = False
                oResult.ErrorMessage = oSvcWholeBill.ErrorMessage
                Return False
            End If

        Catch ex As Exception
            ' This Catch logs under the tag "SubInnerStd_WMSImpOBLIn", so debug entries from both
            ' imports share one tag. The raw payload is appended to the exception text.
            G_objService.Sys_WriteDebug("SubInnerStd_WMSImpOBLIn", ex.Message & "  " & oReceive.DataContent)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            Return False
        End Try

    End Function


End Module
