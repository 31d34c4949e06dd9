' Imports an EDI order package, sent as JSON text, into a B2C express header with its goods lines.
' The single function parses the text with Newtonsoft into a JObject and copies each known key
' onto a B2CExpress object. It then checks the required fields and whether the order code already
' exists in the B2CExpress table, and builds one WMSOutPreItem per entry of the goods array. The
' header is saved first so that its new ExpressID can be written into every item before the items
' are saved. Success and failure both come back through the EDIResult passed in, alongside the
' Boolean return value.
Imports Fennoza.AWB2C
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Fennoza.AWWMSMain
''' <summary>
''' Holds the EDI entry point for B2C express orders and keeps no module-level state, so each call
''' works only on its own arguments.
''' </summary>
Module modB2C
    'EDI传入快递订单
    ''' <summary>EDI处理B2C快递单导入</summary>
    ''' <param name="G_objService">SysServer</param>
    ''' <param name="strEDI">数据包Json</param>
    ''' <param name="oResult">返回结果</param>
    Public Function SubEDI_B2CImpExpress(ByVal G_objService As AWSysBase.SysServer, _
                                   ByVal strEDI As String, _
                                   ByVal oResult As EDIResult) As Boolean
        ' Every failure path sets oResult.OK to False, fills ErrorMessage and returns False.
        ' Exceptions from parsing, type conversion or database calls end in the Catch below, so
        ' the caller gets the same shape of answer either way.
        Try
            '处理数据包strEDI
            Dim objJson As JObject
            Dim objValue As JToken
            ' DeserializeObject returns an Object that is converted to JObject here. A top-level
            ' JSON array or scalar fails that conversion and goes to the Catch, while a result of
            ' Nothing is handled just below.
            objJson = JsonConvert.DeserializeObject(strEDI)
            If objJson Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            ' The header gets its service, a fixed B2CStatus, the current time and a maker read
            ' from system value 10217 before any JSON key is read, so these values never come from
            ' the package.
            Dim oExpress As New B2CExpress
            oExpress.SetService(G_objService)
            oExpress.B2CStatus = 5
            oExpress.MakeingDate = Now
            oExpress.MakeingPerson = G_objService.DB_GetSystemValue(10217)
            '读取主单
            objValue = objJson(SubMakeInKeyWord("CustomerNo"))
            If Not objValue Is Nothing Then oExpress.B2CCustomerNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SubCustomerNo"))
            ' The SubCustomerNo key is stored as PlatformNo.
            If Not objValue Is Nothing Then oExpress.PlatformNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("WareHouseNo"))
            If Not objValue Is Nothing Then oExpress.WareHouseNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("DepartmentNo"))
            If Not objValue Is Nothing Then oExpress.DepartmentNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("OrderCode"))
            If Not objValue Is Nothing Then
                oExpress.B2CTraceCode = objValue.ToString
                ' MainKey is set as soon as the order code is read, so a later validation failure
                ' still tells the caller which order was refused.
                oResult.MainKey = oExpress.B2CTraceCode
            End If
            objValue = objJson(SubMakeInKeyWord("OrderCustomerCode"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderDate"))
            If Not objValue Is Nothing Then oExpress.BookingDate = G_objService.DB_MyDate(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderUrgent"))
            If Not objValue Is Nothing Then oExpress.UrgenType = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderPayMethod"))
            If Not objValue Is Nothing Then oExpress.B2CPayMethod = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderPayType"))
            If Not objValue Is Nothing Then oExpress.B2CPayType = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderSalesNo"))
            If Not objValue Is Nothing Then oExpress.B2CSaleNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("OrderQty"))
            If Not objValue Is Nothing Then oExpress.B2CStockQty = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderWt"))
            If Not objValue Is Nothing Then oExpress.B2CStockWt = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderVol"))
            If Not objValue Is Nothing Then oExpress.B2CStockVol = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderNote"))
            If Not objValue Is Nothing Then oExpress.B2CNote = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ExpressCode"))
            If Not objValue Is Nothing Then oExpress.B2CBarCode = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ExpressCorpNo"))
            If Not objValue Is Nothing Then oExpress.ExpressCorpNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("FeeCargo"))
            ' The five fee keys land in FeeRecv1Amount to FeeRecv5Amount in the order FeeCargo,
            ' FeeExpr, FeeDiscount, FeeTax, FeeOther1. FeeTotal is taken as sent; it is not summed
            ' from these here.
            If Not objValue Is Nothing Then oExpress.FeeRecv1Amount = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("FeeExpr"))
            If Not objValue Is Nothing Then oExpress.FeeRecv2Amount = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("FeeDiscount"))
            If Not objValue Is Nothing Then oExpress.FeeRecv3Amount = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("FeeTax"))
            If Not objValue Is Nothing Then oExpress.FeeRecv4Amount = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("FeeOther1"))
            If Not objValue Is Nothing Then oExpress.FeeRecv5Amount = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("FeeTotal"))
            If Not objValue Is Nothing Then oExpress.FeeRecvTotal = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("FeeExch"))
            If Not objValue Is Nothing Then oExpress.FeeExchRate = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("ByName"))
            If Not objValue Is Nothing Then oExpress.BuyerName = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ByMobile"))
            If Not objValue Is Nothing Then oExpress.BuyerTel = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ByEmail"))
            If Not objValue Is Nothing Then oExpress.BuyerEmail = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ByCode"))
            If Not objValue Is Nothing Then oExpress.BuyerCode = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ByPaperType"))
            If Not objValue Is Nothing Then oExpress.BuyerPaperType = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("ByPaperCode"))
            If Not objValue Is Nothing Then oExpress.BuyerPaperCode = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ByAddress"))
            If Not objValue Is Nothing Then oExpress.BuyerAddress = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("ByNote"))
            ' The buyer note is stored in B2CDistributeNote, not in a buyer property.
            If Not objValue Is Nothing Then oExpress.B2CDistributeNote = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnName"))
            If Not objValue Is Nothing Then oExpress.B2CToPsn = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnTel"))
            If Not objValue Is Nothing Then oExpress.B2CToPhone = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnMobile"))
            If Not objValue Is Nothing Then oExpress.B2CToMobile = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnZip"))
            If Not objValue Is Nothing Then oExpress.B2CToZIP = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnAddress"))
            If Not objValue Is Nothing Then oExpress.B2CToAddr = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnNote"))
            If Not objValue Is Nothing Then
            End If
            ' Consignee location fields follow a code-then-name pattern. The code key is read
            ' first, and the name key is converted through CvtNameCToNo only when the code
            ' property is still empty, so a non-empty code always wins. For example, CnProvinceNo
            ' "P01" together with CnProvinceName keeps "P01". If CnProvinceNo is sent as an empty
            ' string, the name is looked up under MaintainTypeConstants.Proince.
            objValue = objJson(SubMakeInKeyWord("CnProvinceNo"))
            If Not objValue Is Nothing Then oExpress.B2CToProvinceNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnProvinceName"))
            If Not objValue Is Nothing Then
                If oExpress.B2CToProvinceNo.Length = 0 Then oExpress.B2CToProvinceNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.Proince, objValue.ToString, False)
            End If
            objValue = objJson(SubMakeInKeyWord("CnCityNo"))
            ' City and area repeat the same fallback, using MaintainTypeConstants.City and
            ' MaintainTypeConstants.TrafficArea for the name lookup.
            If Not objValue Is Nothing Then oExpress.B2CToCityNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnCityName"))
            If Not objValue Is Nothing Then
                If oExpress.B2CToCityNo.Length = 0 Then oExpress.B2CToCityNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.City, objValue.ToString, False)
            End If
            objValue = objJson(SubMakeInKeyWord("CnAreaNo"))
            If Not objValue Is Nothing Then oExpress.B2CToAreaNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("CnAreaName"))
            If Not objValue Is Nothing Then
                If oExpress.B2CToAreaNo.Length = 0 Then oExpress.B2CToAreaNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.TrafficArea, objValue.ToString, False)
            End If
            ' The sender block mirrors the consignee block, including the code-then-name fallback.
            ' The key read for the address is spelled SpAddres, and SpNote goes to B2CServiceNote.
            objValue = objJson(SubMakeInKeyWord("SpName"))
            If Not objValue Is Nothing Then oExpress.B2CFromPsn = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpMobile"))
            If Not objValue Is Nothing Then oExpress.B2CFromMobile = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpTel"))
            If Not objValue Is Nothing Then oExpress.B2CFromPhone = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpAddres"))
            If Not objValue Is Nothing Then oExpress.B2CFromAddr = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpCompany"))
            If Not objValue Is Nothing Then oExpress.B2CFromCompany = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpNote"))
            If Not objValue Is Nothing Then oExpress.B2CServiceNote = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpProvinceNo"))
            If Not objValue Is Nothing Then oExpress.B2CFromProvinceNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpProvinceName"))
            If Not objValue Is Nothing Then
                If oExpress.B2CFromProvinceNo.Length = 0 Then oExpress.B2CFromProvinceNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.Proince, objValue.ToString, False)
            End If
            objValue = objJson(SubMakeInKeyWord("SpCityNo"))
            If Not objValue Is Nothing Then oExpress.B2CFromCityNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpCityName"))
            If Not objValue Is Nothing Then
                If oExpress.B2CFromCityNo.Length = 0 Then oExpress.B2CFromCityNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.City, objValue.ToString, False)
            End If
            objValue = objJson(SubMakeInKeyWord("SpAreaNo"))
            If Not objValue Is Nothing Then oExpress.B2CFromAreaNo = objValue.ToString
            objValue = objJson(SubMakeInKeyWord("SpAreaName"))
            If Not objValue Is Nothing Then
                If oExpress.B2CFromAreaNo.Length = 0 Then oExpress.B2CFromAreaNo = CvtNameCToNo(G_objService, AWSysBase.SysConst.MaintainTypeConstants.TrafficArea, objValue.ToString, False)
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepType1"))
            ' OrderKeepType1 is the only OrderKeep key that sets a property; it becomes
            ' B2CDistributeType through SB_MyVal.
            If Not objValue Is Nothing Then oExpress.B2CDistributeType = G_objService.SB_MyVal(objValue.ToString)
            objValue = objJson(SubMakeInKeyWord("OrderKeepType2"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepType3"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepNo1"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepNo2"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepNo3"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepNote1"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepNote2"))
            If Not objValue Is Nothing Then
            End If
            objValue = objJson(SubMakeInKeyWord("OrderKeepNote3"))
            If Not objValue Is Nothing Then
            End If

            ' Required fields are checked only after all keys have been read, in the order
            ' customer, warehouse, order code. The first empty one decides the message, and
            ' nothing has been written to the database yet.
            If oExpress.B2CCustomerNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "没有对应的委托客户！"
                Return False
            End If
            If oExpress.WareHouseNo.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "没有对应的操作仓库！"
                Return False
            End If
            If oExpress.B2CTraceCode.Length = 0 Then
                oResult.OK = False
                oResult.ErrorMessage = "订单号不能为空！"
                Return False
            End If
            Dim oRs As ADODB.Recordset
            ' Single quotes in the order code are doubled so the code sits intact inside the SQL
            ' literal. Any row found means the order is refused before anything is saved.
            oRs = G_objService.DB_ExecSelectSQL("Select ExpressID From B2CExpress Where B2CTraceCode='" & Replace(oExpress.B2CTraceCode, "'", "''") & "'", False)
            If Not oRs.EOF Then
                oResult.OK = False
                oResult.ErrorMessage = "订单号" & oExpress.B2CTraceCode & "已经存在！"
                Return False
            End If
            ' Items are collected in memory first so that every line can be checked before the
            ' header is saved.
            Dim oItems As New System.Collections.ArrayList
            '读取商品明细记录
            Dim oItem As New WMSOutPreItem
            oItem.SetService(G_objService)
            Dim i As Integer
            Dim objCargoes As JArray
            ' CgoItems must be a JSON array; any other token type throws on this conversion and
            ' lands in the Catch. Without the key no items are built and the header is saved on
            ' its own.
            objCargoes = objJson(SubMakeInKeyWord("CgoItems"))
            If Not objCargoes Is Nothing Then
                Dim objItem As JObject
                For i = 0 To objCargoes.Count - 1
                    ' A new object is created per entry because the ArrayList stores references;
                    ' reusing one instance would make every slot point to the last entry read.
                    oItem = New WMSOutPreItem
                    oItem.SetService(G_objService)
                    ' Each array entry must be a JSON object, otherwise the conversion throws into
                    ' the Catch.
                    objItem = objCargoes(i)
                    objValue = objItem(SubMakeInKeyWord("CgoNo"))
                    If Not objValue Is Nothing Then oItem.OutPreItemCargoNo = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoName"))
                    If Not objValue Is Nothing Then oItem.OutPreItemCargoName = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoBarCode"))
                    If Not objValue Is Nothing Then oItem.OutPreItemCode = objValue.ToString
                    ' Called once the cargo number, name and barcode are set, before the remaining
                    ' fields are read. A value read after this call replaces whatever it put into
                    ' the same property.
                    oItem.MakeDefFromMaterial()
                    objValue = objItem(SubMakeInKeyWord("CgoType"))
                    If Not objValue Is Nothing Then
                    End If
                    objValue = objItem(SubMakeInKeyWord("CgoQty"))
                    If Not objValue Is Nothing Then oItem.OutPreItemQty = G_objService.SB_MyVal(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoPackage"))
                    If Not objValue Is Nothing Then
                    End If
                    objValue = objItem(SubMakeInKeyWord("CgoWt"))
                    If Not objValue Is Nothing Then oItem.OutPreItemTolWt = G_objService.SB_MyVal(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoVol"))
                    If Not objValue Is Nothing Then oItem.OutPreItemTolVol = G_objService.SB_MyVal(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoPrice"))
                    ' CgoPrice is converted with CDec instead of SB_MyVal, so text that is not a
                    ' number throws and the whole import fails through the Catch with that
                    ' exception's message.
                    If Not objValue Is Nothing Then oItem.OutPreItemPri = CDec(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoAmount"))
                    If Not objValue Is Nothing Then oItem.OutPreItemAmount = G_objService.SB_MyVal(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoNote"))
                    If Not objValue Is Nothing Then oItem.OutPreItemNote = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoPkgQty"))
                    If Not objValue Is Nothing Then oItem.OutPrePackageQty = G_objService.SB_MyVal(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoQtyPerPkg"))
                    If Not objValue Is Nothing Then oItem.OutPreQtyPerPackage = G_objService.SB_MyVal(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoCodeNo"))
                    If Not objValue Is Nothing Then oItem.OutPreItemCodeNo = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoStyleNo"))
                    If Not objValue Is Nothing Then oItem.OutPreItemStyleNo = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoMatch1No"))
                    If Not objValue Is Nothing Then oItem.OutPreItemMatch1No = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoMatch2No"))
                    If Not objValue Is Nothing Then oItem.OutPreItemMatch2No = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoIdx"))
                    ' CgoIdx is stored as OutPreItemColor, CgoCurr as OutPreItemDesc and
                    ' CgoCountry as OutPreItemCargoModel.
                    If Not objValue Is Nothing Then oItem.OutPreItemColor = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoCurr"))
                    If Not objValue Is Nothing Then oItem.OutPreItemDesc = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoCountry"))
                    If Not objValue Is Nothing Then oItem.OutPreItemCargoModel = objValue.ToString
                    objValue = objItem(SubMakeInKeyWord("CgoNetWt"))
                    If Not objValue Is Nothing Then oItem.OutPreItemNetWt = G_objService.SB_MyVal(objValue.ToString)
                    objValue = objItem(SubMakeInKeyWord("CgoHSCode"))
                    If Not objValue Is Nothing Then oItem.OutPreItemHSCode = objValue.ToString
                    oItems.Add(oItem)
                Next i
            End If
            ' Every item is checked before any save. One line without a CgoNo cancels the import
            ' before the header is written, and the message names that line by its CgoName.
            For i = 0 To oItems.Count - 1
                oItem = oItems.Item(i)
                If oItem.OutPreItemCargoNo.Length = 0 Then
                    oResult.OK = False
                    oResult.ErrorMessage = "商品" & oItem.OutPreItemCargoName & "编号不能为空！"
                    Return False
                End If
            Next i
            ' ExpressID is only used after SaveToDB reports success; the log entry and the item
            ' links both depend on it.
            If oExpress.SaveToDB() = True Then
                ' The success log is written right after the header save, before any item is
                ' saved.
                G_MakeLogB2C(G_objService, SysLogType.Log_B2C_Express, "导入B2C订单" & oExpress.B2CTraceCode & "成功！", oExpress.ExpressID, -1, -1)
                If Not objCargoes Is Nothing Then
                    For i = 0 To oItems.Count - 1
                        oItem = oItems.Item(i)
                        ' Each item receives the header's ExpressID before its own save. The first
                        ' item that fails stops the loop with that item's ErrorMessage, so items
                        ' after it are not attempted.
                        oItem.ExpressID = oExpress.ExpressID
                        If oItem.SaveToDB() = False Then
                            oResult.OK = False
                            oResult.ErrorMessage = oItem.ErrorMessage
                            Return False
                        End If
                    Next i
                End If
                ' CheckTotal runs only after all items are saved, and is passed the new header's
                ' ExpressID.
                oExpress.CheckTotal(oExpress.ExpressID)
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功!"
                ' MainID and MainKey identify the created header to the caller.
                oResult.MainID = oExpress.ExpressID
                oResult.MainKey = oExpress.B2CTraceCode
                Return True
            End If
            ' When the header save fails, its ErrorMessage is both written to the debug log and
            ' returned as the result message.
            G_objService.Sys_WriteDebug("Express保存错误", oExpress.ErrorMessage)
            oResult.OK = False
            oResult.ErrorMessage = oExpress.ErrorMessage
            Return False
        Catch ex As Exception
            ' The debug log receives the exception message together with the full raw package
            ' text. The result message puts the same fixed prefix in front of the exception text
            ' whatever the exception's source.
            G_objService.Sys_WriteDebug("B2CImpExpress", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            Return False
        End Try
    End Function
End Module
