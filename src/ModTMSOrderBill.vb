' Exchanges transport orders with another system as JSON, in both directions. The push side loads
' an order through SvcCBWholeBill, checks its status, writes header fields and a TrkCargoItem
' array with a JsonTextWriter, checks the AWCargoWebHS database for lines already shipped, posts
' the text, and records the outcome through SysEDIOpMain. The receive side parses incoming JSON,
' finds the order whose SubOrderBillCode equals the incoming OrderBillCode or starts a new one,
' maps each cargo line to a material by barcode, and saves the header before replacing its cargo
' lines. The two sides are linked by the code: a pushed OrderBillCode is looked up on the other
' side as SubOrderBillCode.
Imports System.Data
Imports AWSysBase.SysConst
Imports Fennoza.AWTruckMain
Imports Fennoza.AWSysPrevlige
Imports AWB2C
Imports AWSysBase
Module ModTMSOrderBill

    ''' <summary>
    ''' Builds the order JSON, refuses orders whose status is 0 or above 5 or whose partner cargo
    ''' lines show a shipped quantity, posts the JSON, and on success marks the order signed and
    ''' writes an access log. oResult carries the payload. oHTTPResult carries the HTTP reply.
    ''' </summary>
    Function SubEDI_TMSToHSOrderBillPush(strMethod As String, G_objService As AWSysBase.SysServer, strCustomerNo As String, lMyInOBLID As Integer,
                                     ByVal oResult As EDIResult,
                                     ByVal oEDIOpType As SysEDIOpMTType) As Boolean

        ' Records every outcome that leaves a trace: the status refusal, a successful post and a
        ' failed post. The load failure and the shipped-quantity refusal are not recorded here.
        Dim objEDIOpMain As New Fennoza.AWSysPrevlige.SysEDIOpMain
        objEDIOpMain.SetService(G_objService)

        ' The whole bill gives access to the order, customer, shipper, port and stock parts that
        ' feed the JSON header. It must be bound to the service before LoadFromDB is called.
        Dim objSvcCBWholeBill As New AWSvcMain.SvcCBWholeBill
        objSvcCBWholeBill.SetService(G_objService)

        ' The JSON writer writes into this StringWriter. Its buffer is read back as the payload
        ' once the writer has been flushed.
        Dim oStringWriter As New IO.StringWriter
        Dim oJsonWriter As New Newtonsoft.Json.JsonTextWriter(oStringWriter)

        ' If the order cannot be loaded, the function returns False without setting oResult and
        ' without recording an EDI result.
        If objSvcCBWholeBill.LoadFromDB(lMyInOBLID) = False Then Return False

        ' Only statuses 1 to 5 go on. For example, status 3 passes, while 0 or 6 sets oResult.OK
        ' to False and records a result with flag 0 and the order ID. No JSON is built in that
        ' case.
        If objSvcCBWholeBill.Obj_OrderBill.StatusOrderBillType > 5 Or objSvcCBWholeBill.Obj_OrderBill.StatusOrderBillType = 0 Then
            oResult.OK = False
            oResult.ErrorMessage = "订单不为受理，不允许推送"
            objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, oResult.ErrorMessage, lMyInOBLID, -1,
                                    "", "",
                                    "", "", 0)
            Return False

        End If

        oJsonWriter.WriteStartObject()
        oJsonWriter.WritePropertyName("OrderBillCode")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_OrderBill.OrderBillCode)

        ' SubDepNo, CustomerNo and SubCustomerNo are sent as fixed literal names, not as values
        ' from the order. The receiving side turns names like these back into numbers with
        ' CvtNameCToNo.
        oJsonWriter.WritePropertyName("SubDepNo")
        oJsonWriter.WriteValue("示例承运集团")
        oJsonWriter.WritePropertyName("VANType")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_OrderBill.VANType)
        oJsonWriter.WritePropertyName("LockFeeFlag")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_OrderBill.LockFeeFlag)
        oJsonWriter.WritePropertyName("CustomerNo")
        oJsonWriter.WriteValue("演示货主集团")
        oJsonWriter.WritePropertyName("SubCustomerNo")
        oJsonWriter.WriteValue("演示货主集团")

        oJsonWriter.WritePropertyName("ShippingDate")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_OrderBill.ShippingDate)

        oJsonWriter.WritePropertyName("OpNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_OrderBill.OPNo)

        oJsonWriter.WritePropertyName("FixShippingDate")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Customer.FixShippingDate)

        oJsonWriter.WritePropertyName("ShipperNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.ShipperPersonNo)

        oJsonWriter.WritePropertyName("ActShipperNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.ActShipperNo)
        oJsonWriter.WritePropertyName("Shippertel")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.Shippertel)
        oJsonWriter.WritePropertyName("ShipperFax")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.ShipperFax)
        oJsonWriter.WritePropertyName("LoadProvinceNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Port.LoadProvinceNo)
        oJsonWriter.WritePropertyName("LoadCityNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Port.LoadCityNo)
        oJsonWriter.WritePropertyName("LoadAreaNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Port.LoadAreaNo)
        oJsonWriter.WritePropertyName("Shipper")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.Shipper)
        oJsonWriter.WritePropertyName("StockNote")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Stock.StockNote)
        oJsonWriter.WritePropertyName("FixArriveDate")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Customer.FixArriveDate)
        oJsonWriter.WritePropertyName("ActConsigneeNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.ActConsigneeNo)
        oJsonWriter.WritePropertyName("ConsigneeTel")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.ConsigneeTel)
        oJsonWriter.WritePropertyName("ConsigneeTax")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.ConsigneeTax)
        oJsonWriter.WritePropertyName("DestProvinceNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Port.DestProvinceNo)
        oJsonWriter.WritePropertyName("DestCityNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Port.DestCityNo)
        oJsonWriter.WritePropertyName("DestAreaNo")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Port.DestAreaNo)
        oJsonWriter.WritePropertyName("Consignee")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_Shipper.Consignee)
        oJsonWriter.WritePropertyName("MBLNote")
        oJsonWriter.WriteValue(objSvcCBWholeBill.Obj_OrderBill.MBLNote)
        oJsonWriter.WritePropertyName("OrderBillNote")
        ' OrderBillNote does not carry the order's own note. It carries the name that CvtNoToNameC
        ' resolves from the customer's SubCustomerNo.
        oJsonWriter.WriteValue(CvtNoToNameC(G_objService, MaintainTypeConstants.Customer, objSvcCBWholeBill.Obj_Customer.SubCustomerNo))


        '写入明细
        oJsonWriter.WritePropertyName("TrkCargoItem")
        ' Each row of the query below becomes one object in this array, with the same keys the
        ' receive side reads from each element.
        oJsonWriter.WriteStartArray()


        ' The inner join on MaterialNo sends only the cargo lines whose TrkCargoNo matches a
        ' material. For example, an order with three lines, one of which has no MTMaterial row,
        ' sends two elements. MaterialBarCode comes from the material, and everything else comes
        ' from the cargo line.
        Dim strCargoSQL As String = ""
        strCargoSQL = strCargoSQL & vbNewLine & "Select "
        strCargoSQL = strCargoSQL & vbNewLine & vbTab & "MaterialBarCode,"
        strCargoSQL = strCargoSQL & vbNewLine & vbTab & "TrkCargoItem.* "
        strCargoSQL = strCargoSQL & vbNewLine & "From "
        strCargoSQL = strCargoSQL & vbNewLine & vbTab & "TrkCargoItem Inner Join MTMaterial On TrkCargoItem.TrkCargoNo = MTMaterial.MaterialNo"
        strCargoSQL = strCargoSQL & vbNewLine & "Where "
        strCargoSQL = strCargoSQL & vbNewLine & vbTab & "TrkCargoItem.OrderBillID=" & objSvcCBWholeBill.Obj_OrderBill.OrderBillID

        ' The OrderBillID is an Integer, so it is placed in the SQL text directly. Rows are read
        ' forward with MoveNext until EOF.
        Dim rsCargoItem As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strCargoSQL, False)

        Do While rsCargoItem.EOF = False
            oJsonWriter.WriteStartObject()

            oJsonWriter.WritePropertyName("MaterialBarCode")
            ' Text columns pass through SB_MyTrim and numeric columns through SB_MyVal before they
            ' are written. This gives each JSON value the type the receive side converts with
            ' ToString or CDec.
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("MaterialBarCode").Value))
            oJsonWriter.WritePropertyName("MaterialNumbers")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("MaterialNumbers").Value))

            oJsonWriter.WritePropertyName("CargoItemStyleNo")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("CargoItemStyleNo").Value))
            oJsonWriter.WritePropertyName("CargoItemWT")
            oJsonWriter.WriteValue(G_objService.SB_MyVal(rsCargoItem.Fields("CargoItemWT").Value))

            oJsonWriter.WritePropertyName("CargoItemQty")
            oJsonWriter.WriteValue(G_objService.SB_MyVal(rsCargoItem.Fields("CargoItemQty").Value))
            oJsonWriter.WritePropertyName("CargoItemPerWT")
            oJsonWriter.WriteValue(G_objService.SB_MyVal(rsCargoItem.Fields("CargoItemPerWT").Value))
            oJsonWriter.WritePropertyName("CargoItemType")
            oJsonWriter.WriteValue(G_objService.SB_MyVal(rsCargoItem.Fields("CargoItemType").Value))

            oJsonWriter.WritePropertyName("CargoItemCodeNo")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("CargoItemCodeNo").Value))
            oJsonWriter.WritePropertyName("UnNo")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("UnNo").Value))
            oJsonWriter.WritePropertyName("ItemShipper")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("ItemShipper").Value))
            oJsonWriter.WritePropertyName("ItemActShipperName")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("ItemActShipperName").Value))
            oJsonWriter.WritePropertyName("ItemShipperTel")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("ItemShipperTel").Value))
            oJsonWriter.WritePropertyName("Consignee")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("Consignee").Value))
            oJsonWriter.WritePropertyName("ActConsignee")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("ActConsignee").Value))
            oJsonWriter.WritePropertyName("ConsigneeTel")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("ConsigneeTel").Value))
            oJsonWriter.WritePropertyName("CargoItemNote")
            oJsonWriter.WriteValue(G_objService.SB_MyTrim(rsCargoItem.Fields("CargoItemNote").Value))
            '结尾
            oJsonWriter.WriteEndObject()
            rsCargoItem.MoveNext()
        Loop

        ' End array.
        oJsonWriter.WriteEndArray()


        '结尾
        oJsonWriter.WriteEndObject()

        ' Flush pushes any buffered output into the StringWriter. Without it, the text read below
        ' could be incomplete.
        oJsonWriter.Flush()

        Dim strJsonValue As String = oStringWriter.GetStringBuilder().ToString()

        ' OK is set to True here, before the shipped-quantity check. A later refusal turns OK back
        ' to False, but DataContent still holds the built JSON.
        If strJsonValue.Length > 0 Then
            oResult.OK = True
            oResult.DataContent = strJsonValue
            oResult.MainID = lMyInOBLID
            oResult.MainKey = objSvcCBWholeBill.Obj_OrderBill.OrderBillCode
        End If
        ' Looks in the AWCargoWebHS database for the order whose SubOrderBillCode equals this
        ' order's OrderBillCode, and reads the shipped quantity on each of its cargo lines. Quotes
        ' in the code are doubled so they stay inside the SQL literal.
        Dim strSQL As String = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & vbTab & "TrkCargoItemID,CargoItemGetQty "
        strSQL = strSQL & vbNewLine & "From "
        strSQL = strSQL & vbNewLine & vbTab & "AWCargoWebHS.dbo.SvcOrderBill "
        strSQL = strSQL & vbNewLine & vbTab & "Inner Join "
        strSQL = strSQL & vbNewLine & vbTab & "AWCargoWebHS.dbo.TrkCargoItem "
        strSQL = strSQL & vbNewLine & vbTab & "On AWCargoWebHS.dbo.SvcOrderBill.OrderBillID = AWCargoWebHS.dbo.TrkCargoItem.OrderBillID"
        strSQL = strSQL & vbNewLine & "Where "
        strSQL = strSQL & vbNewLine & vbTab & "AWCargoWebHS.dbo.SvcOrderBill.SubOrderBillCode='" & Replace(objSvcCBWholeBill.Obj_OrderBill.OrderBillCode, "'", "''") & "'"
        strSQL = strSQL & vbNewLine & ""

        Dim oRecordSet As New ADODB.Recordset
        ' A static, read-only cursor is enough here, because the rows are only scanned and never
        ' changed.
        G_objService.DB_GetRecordSet(oRecordSet, strSQL, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)

        If Not oRecordSet.EOF Then
            Do While Not oRecordSet.EOF
                ' Any line with a positive CargoItemGetQty stops the push before the post. For
                ' example, quantities of 0, 0 and 2 stop it at the third row. MainKey is then
                ' switched to SubOrderBillCode, and no EDI result is recorded for this refusal.
                If G_objService.SB_MyVal(oRecordSet.Fields("CargoItemGetQty").Value) > 0 Then
                    oResult.OK = False
                    oResult.MainKey = objSvcCBWholeBill.Obj_OrderBill.SubOrderBillCode
                    oResult.ErrorMessage = "示例承运集团订单已被出库，不允许再次传输！"
                    Return False
                End If
                oRecordSet.MoveNext()
            Loop
        End If


        Dim oHTTPResult As New EDIResult

        ' The URL and the two parameter settings come from the EDI operation type. The JSON is
        ' sent as the data, and the reply is kept in oHTTPResult for the record written below.
        Dim bPostOK As Boolean = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, strJsonValue, oHTTPResult)


        If bPostOK = True Then
            ' The success record keeps the order ID, the code, the sent JSON, the reply text and
            ' the target URL, so the exchange can be traced afterwards.
            objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!", lMyInOBLID, -1,
                                   oResult.MainKey, strJsonValue,
                                   oHTTPResult.DataContent, "URL:" & oEDIOpType.MTSendURL, 1)

            If bPostOK = True Then
                ' Marks the local order as signed: SingleType becomes 1, SignDate takes the
                ' database server's time, and SignPersonNo comes from LG_GetParaStr(101). The row
                ' is matched on OrderBillCode, because MainKey still holds that code on this path.
                Dim strSignSQL As String = "Update SvcOrderBill Set SingleType=1,SignDate=GetDate(),SignPersonNo='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "' Where OrderBillCode='" & Replace(oResult.MainKey, "'", "''") & "'"
                G_objService.DB_ExecUpdateSQL(strSignSQL, False)
                ' 写日志
                Dim oSysAccLog As New SysAccLog
                oSysAccLog.SetService(G_objService)
                oSysAccLog.OperateDate = Now
                oSysAccLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
                oSysAccLog.AccLogType = 182
                oSysAccLog.OperateNote = "订单已推送至示例承运集团！"
                oSysAccLog.OrderBillID = oResult.MainID
                oSysAccLog.SaveToDB()
            End If

        Else
            ' A failed post is still recorded, with flag 0 and the reply text, but the order is
            ' not marked signed and no access log is written.
            objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "上传数据失败!", lMyInOBLID, -1,
                                   oResult.MainKey, strJsonValue,
                                   oHTTPResult.DataContent, "URL:" & oEDIOpType.MTSendURL, 0)
        End If

        ' Returns True whether or not the post succeeded. A failed post is visible only through
        ' the EDI result written with status 0 and the reply in oHTTPResult.
        Return True

    End Function


    ''' <summary>
    ''' Imports one order from JSON text. Every key is looked up through SubMakeInKeyWord, and a key
    ''' that is absent leaves the matching field at its loaded or default value. The header is built
    ''' first, then all cargo lines are validated, and only then is anything saved. oResult reports
    ''' success or the first failure.
    ''' </summary>
    Function SubEDI_TMSToHSOrderBillReceive(G_objService As AWSysBase.SysServer,
                                       strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try
            '功能:处理Json订单的接受物流信息

            Dim lOrderBillID As Integer = -1


            '解析Json
            Dim JsonObj As Newtonsoft.Json.Linq.JObject

            ' DeserializeObject returns an Object, which is assigned to a JObject. Text whose root
            ' is an array or a plain value fails that assignment and is handled by the Catch block
            ' below.
            JsonObj = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)


            ' This covers text that deserializes to nothing. The function stops before any lookup
            ' or save.
            If JsonObj Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If


            Dim objOrderBill As New AWSvcMain.SvcCBWholeBill
            objOrderBill.SetService(G_objService)

            Dim oJSValue As Newtonsoft.Json.Linq.JToken = Nothing
            ' The incoming OrderBillCode is stored as SubOrderBillCode and used to find an
            ' existing order. If it is found, that order is loaded and its ID kept, which later
            ' makes this an update. If it is not found, a new order gets a flow number from
            ' FL_GenerateFlowNo(1300) and the current time as its making and shipping dates. If
            ' the key is absent, neither happens and lOrderBillID stays -1.
            oJSValue = JsonObj.Item(SubMakeInKeyWord("OrderBillCode"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_OrderBill.SubOrderBillCode = oJSValue.ToString
                Dim strSQL As String = ""
                Dim oDataTable1 As DataTable = Nothing
                strSQL = "Select OrderBillID From SvcOrderBill Where SubOrderBillCode='" & Replace(objOrderBill.Obj_OrderBill.SubOrderBillCode, "'", "''") & "'"
                oDataTable1 = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If oDataTable1.Rows.Count > 0 Then
                    ' When several orders share the SubOrderBillCode, only the first returned row
                    ' is used. lOrderBillID is set only if that load succeeds.
                    If objOrderBill.LoadFromDB(oDataTable1.Rows(0).Item("OrderBillID")) Then
                        lOrderBillID = objOrderBill.Obj_OrderBill.OrderBillID
                        objOrderBill.Obj_OrderBill.OBLInnerType = 182
                    End If

                Else
                    objOrderBill.Obj_OrderBill.OBLInnerType = 182
                    objOrderBill.Obj_OrderBill.MakingDate = Now
                    objOrderBill.Obj_OrderBill.ShippingDate = Now
                    objOrderBill.Obj_OrderBill.OrderBillCode = G_objService.FL_GenerateFlowNo(1300, "")
                End If
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("SubDepNo"))
            If oJSValue IsNot Nothing Then
                ' Department, customer and shipper arrive as names and are turned into numbers
                ' with CvtNameCToNo. The other text fields are copied as they arrive.
                objOrderBill.Obj_OrderBill.SubDepNo = CvtNameCToNo(G_objService, MaintainTypeConstants.Department, oJSValue.ToString, True)
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("VANType"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_OrderBill.VANType = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("LockFeeFlag"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_OrderBill.LockFeeFlag = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("CustomerNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Customer.CustomerNo = CvtNameCToNo(G_objService, MaintainTypeConstants.Customer, oJSValue.ToString, True)

            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("SubCustomerNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Customer.SubCustomerNo = CvtNameCToNo(G_objService, MaintainTypeConstants.Customer, oJSValue.ToString, True)

            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("ShippingDate"))
            If oJSValue IsNot Nothing Then
                ' CDate throws on text it cannot read as a date. The Catch block then turns that
                ' into a failed result with the exception message.
                objOrderBill.Obj_OrderBill.ShippingDate = CDate(oJSValue.ToString)
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("OpNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_OrderBill.OPNo = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("FixShippingDate"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Customer.FixShippingDate = oJSValue.ToString
            End If


            oJSValue = JsonObj.Item(SubMakeInKeyWord("ShipperNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.ShipperNo = CvtNameCToNo(G_objService, MaintainTypeConstants.Shipper, oJSValue.ToString, True)
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("ActShipperNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.ActShipperNo = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("Shippertel"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.Shippertel = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("ShipperFax"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.ShipperFax = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("LoadProvinceNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Port.LoadProvinceNo = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("LoadCityNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Port.LoadCityNo = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("LoadAreaNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Port.LoadAreaNo = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("Shipper"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.Shipper = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("StockNote"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Stock.StockNote = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("FixArriveDate"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Customer.FixArriveDate = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("ActConsigneeNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.ActConsigneeNo = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("ConsigneeTel"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.ConsigneeTel = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("ConsigneeTax"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.ConsigneeTax = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("DestProvinceNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Port.DestProvinceNo = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("DestCityNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Port.DestCityNo = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("DestAreaNo"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Port.DestAreaNo = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("Consignee"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_Shipper.Consignee = oJSValue.ToString
            End If
            oJSValue = JsonObj.Item(SubMakeInKeyWord("MBLNote"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_OrderBill.MBLNote = oJSValue.ToString
            End If

            oJSValue = JsonObj.Item(SubMakeInKeyWord("OrderBillNote"))
            If oJSValue IsNot Nothing Then
                objOrderBill.Obj_OrderBill.OrderBillNote = oJSValue.ToString
            End If


            '导入货物
            If objOrderBill.Obj_Customer.CustomerNo.Length = 0 Then
                With oResult
                    .OK = False
                    .ErrorMessage = "没有对应的委托客户！"
                End With
                Return False
            End If

            Dim lstCargoItem As New ArrayList

            Dim oTrkCargoItem As New AWTruckMain.TrkCargoItem
            oTrkCargoItem.SetService(G_objService)

            Dim lIndex As Integer
            Dim oJArray As Newtonsoft.Json.Linq.JArray
            oJArray = JsonObj.Item(SubMakeInKeyWord("TrkCargoItem"))

            If oJArray IsNot Nothing Then
                For lIndex = 0 To oJArray.Count - 1
                    ' A new TrkCargoItem is created for each element, so every list entry is its
                    ' own object rather than one shared instance overwritten each time.
                    oTrkCargoItem = New AWTruckMain.TrkCargoItem
                    oTrkCargoItem.SetService(G_objService)
                    ' An element that is not a JSON object fails here and ends in the Catch block.
                    Dim objCargoItemObj As Newtonsoft.Json.Linq.JObject = oJArray(lIndex)
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("MaterialBarCode"))
                    If oJSValue IsNot Nothing Then
                        Dim strSQL1 As String = ""
                        Dim oDataTable1 As DataTable = Nothing
                        ' The barcode decides which material the line refers to: the first match
                        ' gives TrkCargoNo and TrkCargoName. An unknown barcode aborts the whole
                        ' import before anything is saved, naming the barcode in the message.
                        strSQL1 = "Select * From MTMaterial Where MaterialBarCode='" & Replace(oJSValue.ToString, "'", "''") & "'"
                        oDataTable1 = G_objService.DB_ExecSelectSQLTable(strSQL1, False)
                        If oDataTable1.Rows.Count > 0 Then
                            oTrkCargoItem.TrkCargoNo = oDataTable1.Rows(0).Item("MaterialNo")
                            oTrkCargoItem.TrkCargoName = oDataTable1.Rows(0).Item("MaterialNameC")
                        Else
                            oResult.OK = False
                            oResult.MainKey = objOrderBill.Obj_OrderBill.SubOrderBillCode
                            oResult.ErrorMessage = "未查询到该商品 " & oJSValue.ToString & " 信息！"
                            Return False

                        End If
                    End If

                    oJSValue = objCargoItemObj(SubMakeInKeyWord("MaterialNumbers"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.MaterialNumbers = oJSValue.ToString
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemStyleNo"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.CargoItemStyleNo = oJSValue.ToString
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemWT"))
                    If oJSValue IsNot Nothing Then
                        ' Numeric fields go through CDec on their text. A value such as "12.5"
                        ' works, while non-numeric text throws and is caught below.
                        oTrkCargoItem.CargoItemWT = CDec(oJSValue.ToString)
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemQty"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.CargoItemQty = CDec(oJSValue.ToString)
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemPerWT"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.CargoItemPerWT = CDec(oJSValue.ToString)
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemPerWT"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.CargoItemPerWT = CDec(oJSValue.ToString)
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemCodeNo"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.CargoItemCodeNo = oJSValue.ToString
                    End If

                    oJSValue = objCargoItemObj(SubMakeInKeyWord("UnNo"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.UnNo = oJSValue.ToString
                    End If

                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemType"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.CargoItemType = oJSValue.ToString
                    End If


                    oJSValue = objCargoItemObj(SubMakeInKeyWord("ItemShipper"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.ItemShipper = oJSValue.ToString
                    End If


                    oJSValue = objCargoItemObj(SubMakeInKeyWord("ItemActShipperName"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.ItemActShipperName = oJSValue.ToString
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("ItemShipperTel"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.ItemShipperTel = oJSValue.ToString
                    End If

                    oJSValue = objCargoItemObj(SubMakeInKeyWord("Consignee"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.Consignee = oJSValue.ToString
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("ActConsignee"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.ActConsignee = oJSValue.ToString
                    End If
                    oJSValue = objCargoItemObj(SubMakeInKeyWord("ConsigneeTel"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.ConsigneeTel = oJSValue.ToString
                    End If


                    oJSValue = objCargoItemObj(SubMakeInKeyWord("CargoItemNote"))
                    If oJSValue IsNot Nothing Then
                        oTrkCargoItem.CargoItemNote = oJSValue.ToString
                    End If


                    ' Each line is stamped with the current time and the operator from
                    ' LG_GetParaStr(101). It is only collected here and is not yet tied to an
                    ' order.
                    oTrkCargoItem.MakingDate = Now
                    oTrkCargoItem.MakingPersonNo = G_objService.LG_GetParaStr(101)
                    lstCargoItem.Add(oTrkCargoItem)
                Next
            End If


            ' An element without a MaterialBarCode key never gets a TrkCargoNo, so this pass
            ' rejects the import. Because the check runs before any save, no header or line is
            ' written.
            For lIndex = 0 To lstCargoItem.Count - 1
                oTrkCargoItem = lstCargoItem(lIndex)
                If oTrkCargoItem.TrkCargoNo.Length = 0 Then
                    With oResult
                        .OK = False
                        .MainKey = objOrderBill.Obj_OrderBill.SubOrderBillCode
                        .ErrorMessage = "商品 编号不能为空！"
                    End With
                    Return False
                End If
            Next

            ' An order with a line already shipped from is not imported again: its lines stay.
            If lstCargoItem.Count > 0 And lOrderBillID > 0 Then
                ' The shipped-quantity check uses a parameter for the order ID. It applies only to
                ' an existing order that comes with new lines.
                If G_objService.DB_ExecSelectSQLTable("Select TrkCargoItemID From TrkCargoItem Where CargoItemGetQty>0 And OrderBillID=@p0", False, lOrderBillID).Rows.Count > 0 Then
                    With oResult
                        .OK = False
                        .MainKey = objOrderBill.Obj_OrderBill.SubOrderBillCode
                        .ErrorMessage = "示例承运集团订单已被出库，不允许再次传输！"
                    End With
                    Return False
                End If
            End If

            ' The order is saved first: the new lines need its OrderBillID, and the old lines are
            ' deleted only once it has saved, so a failed save leaves them in place.
            If objOrderBill.SaveToDB() = True Then
                ' 删除老的明细货物
                If lstCargoItem.Count > 0 Then
                    If lOrderBillID > 0 Then
                        ' 清掉老的明细
                        Dim strSQL1 As String = "Select TrkCargoItemID,CargoItemGetQty From TrkCargoItem Where OrderBillID=" & lOrderBillID
                        Dim Rdo As New ADODB.Recordset
                        G_objService.DB_GetRecordSet(Rdo, strSQL1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)
                        Dim objTrkCargoItem As New AWTruckMain.TrkCargoItem
                        objTrkCargoItem.SetService(G_objService)
                        If Rdo.EOF = False Then
                            Do While Rdo.EOF = False
                                ' The old lines are deleted one by one by ID. A failed delete is
                                ' written to the debug log and the loop goes on, so the import
                                ' still reports success.
                                If objTrkCargoItem.Delete(G_objService.SB_MyVal(Rdo.Fields("TrkCargoItemID").Value)) = False Then
                                    G_objService.Sys_WriteDebug("OrderBill Delete TrkCargoItem Error", objTrkCargoItem.ErrorMessage & " OrderBillID=" & lOrderBillID & " TrkCargoItemID=" & G_objService.SB_MyVal(Rdo.Fields("TrkCargoItemID").Value))
                                End If
                                Rdo.MoveNext()
                            Loop
                        End If

                    End If
                End If

                Dim oSvcOrderNode As New AWTruckMain.SvcOrderNode
                oSvcOrderNode.SetService(G_objService)
                ' The order node is saved with the saved order's ID, after the header is stored
                ' and before the new cargo lines are written.
                oSvcOrderNode.MakeEachSave(objOrderBill.Obj_OrderBill.OrderBillID, -1, 1, Now, "")


                If oJArray IsNot Nothing Then
                    For lIndex = 0 To lstCargoItem.Count - 1
                        oTrkCargoItem = lstCargoItem(lIndex)
                        ' Each line takes its OrderBillID from the saved order. This is why the
                        ' lines are saved only after objOrderBill.SaveToDB, which gives a new
                        ' order its ID.
                        oTrkCargoItem.OrderBillID = objOrderBill.Obj_OrderBill.OrderBillID
                        oTrkCargoItem.SaveToDB()
                    Next
                End If
                ' On success, MainID is the local order ID and MainKey is the partner's code kept
                ' as SubOrderBillCode.
                oResult.OK = True
                oResult.ErrorMessage = "导入数据成功！"
                oResult.MainID = objOrderBill.Obj_OrderBill.OrderBillID
                oResult.MainKey = objOrderBill.Obj_OrderBill.SubOrderBillCode
                Return True
            Else
                oResult.OK = False
                oResult.MainKey = objOrderBill.Obj_OrderBill.SubOrderBillCode
                oResult.ErrorMessage = objOrderBill.ErrorMessage
                Return False
            End If

        Catch ex As Exception
            ' Any exception is written to the debug log together with the full incoming text. The
            ' caller gets False and a message that ends with the exception text.
            G_objService.Sys_WriteDebug("SubEDI_TMSToHSOrderBillReceive", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message
            Return False
        End Try

    End Function


End Module
