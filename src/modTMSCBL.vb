' Sends truck-waybill data from the local tables to a remote HTTP service as JSON and writes the
' service's answers back to the database, logging results through SysEDIOpMain.MakeEDIResult. Each
' of the three senders builds a payload and sends it through modHTTP.TMSSubHTTPData, using the URL
' and parameters held in the SysEDIOpMTType. It then hands the raw response to its own result
' handler. SubEDI_TMSSetCBL sends a waybill with its cargo lines, and its handler stores the
' returned delivery number and line numbers and sets CarAirSeaType to 1. SubEDI_TMSSetCBLDtl sends
' the stored delivery number with a PUT, and its handler sets CarAirSeaType to 2.
' SubEDI_TMSSetCBLSign pulls signed quantities for a date range. The handlers read OK, MainID and
' DataContent from the oResult the sender filled before the HTTP call.
Imports Newtonsoft.Json
Imports Fennoza.AWSysPrevlige
Imports AWSysBase

Module modTMSCBL
    ''' <summary>
    ''' Returns oResult.OK. When lTrkCarBillid is zero or negative, nothing is queried or sent, and
    ''' the value oResult.OK had on entry is returned. The three early returns for a missing header,
    ''' missing detail lines or an empty token set ErrorMessage but write no log entry.
    ''' </summary>
    Public Function SubEDI_TMSSetCBL(ByVal strMethod As String, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String, ByVal lTrkCarBillid As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean

        Dim strTrkBatch = ""
        If lTrkCarBillid > 0 Then
            ' The header query uses top 1 because the joins through TrkTransBill give one row per
            ' transport bill on the car bill. Only the first row feeds the header.
            Dim strCBL = "select top 1"
            strCBL += vbCrLf + "TrkCarBill.CarBillCode,"
            strCBL += vbCrLf + "TrkCarBill.CarBillFlowNo,"
            strCBL += vbCrLf + "SvcOrderCustomer.CustomerCode,"
            strCBL += vbCrLf + "SvcOrderShipper.Shipper,"
            strCBL += vbCrLf + "TrkCarBill.CarPreDepartDate,"
            strCBL += vbCrLf + "TrkCarBill.CarPreArrDate,"
            strCBL += vbCrLf + "TrkCarBill.CarBillNote,"
            strCBL += vbCrLf + "TrkCarBill.CarSealCode,"
            strCBL += vbCrLf + "TrkCarBill.DriverNo,"
            strCBL += vbCrLf + "TrkCarBill.DriverMobile,"
            strCBL += vbCrLf + "TrkCarBill.CarCode"
            strCBL += vbCrLf + " from TrkCarBill"
            strCBL += vbCrLf + "inner join TrkTransBill on TrkTransBill.TrkCarBillID=TrkCarBill.TrkCarBillID"
            strCBL += vbCrLf + "inner join SvcOrderBill on SvcOrderBill.OrderBillID=TrkTransBill.OrderBillID"
            strCBL += vbCrLf + "inner join SvcOrderCustomer on SvcOrderCustomer.OrderCustomerID=SvcOrderBill.OrderCustomerID"
            strCBL += vbCrLf + "inner join SvcOrderShipper on SvcOrderShipper.OrderShipperID=SvcOrderBill.OrderShipperID"
            ' The id is an Integer, so concatenating it can only add digits and a sign to the SQL.
            strCBL = strCBL + vbCrLf + "where TrkCarBill.TrkCarBillID=" & lTrkCarBillid
            Dim dtCBL = G_objService.DB_ExecSelectSQLTable(strCBL, False)
            Dim oBill1 = Nothing
            If dtCBL.Rows.Count > 0 Then
                ' CarBillFlowNo becomes the batch key passed to SubMakeResult. When it is empty,
                ' the handler uses a timestamp instead.
                strTrkBatch = G_objService.SB_MyTrim(dtCBL.Rows(0)("CarBillFlowNo"))
                ' deliveryNo carries CarBillCode. SubMakeResult writes the service's delivery
                ' number into that column, so the field is empty on a first send and filled on a
                ' resend.
                oBill1 = New With {
                    .deliveryNo = G_objService.SB_MyTrim(dtCBL.Rows(0)("CarBillCode")), '运单号
                    .purOrdNo = G_objService.SB_MyTrim(dtCBL.Rows(0)("CustomerCode")), '客户编号
                    .address = G_objService.SB_MyTrim(dtCBL.Rows(0)("Shipper")), '客户订单号
                    .deliveryDate = Format(G_objService.DB_MyDate(dtCBL.Rows(0)("CarPreDepartDate")), "yyyy-MM-dd HH:mm:ss"), '运单预计发车时间
                    .planDate = Format(G_objService.DB_MyDate(dtCBL.Rows(0)("CarPreArrDate")), "yyyy-MM-dd HH:mm:ss"), '运单预计到达时间
                    .remark = G_objService.SB_MyTrim(dtCBL.Rows(0)("CarBillNote")), '运单备注
                    .driver = G_objService.SB_MyTrim(dtCBL.Rows(0)("DriverNo")), '司机身份证
                    .driverPhone = G_objService.SB_MyTrim(dtCBL.Rows(0)("DriverMobile")), '司机电话
                    .transportCompany = "Sample Freight Co.",
                    .billState = 0,
                    .containerNum = "",
                    .wagonNum = G_objService.SB_MyTrim(dtCBL.Rows(0)("CarSealCode")),
                    .carNum = G_objService.SB_MyTrim(dtCBL.Rows(0)("CarCode")) '车牌号
                }
            Else
                oResult.ErrorMessage = "运单数据查询失败！"
                Return False
            End If

            ' The detail query also fetches the customer's token from MTObject through the order
            ' customer's CustomerNo. The header query does not fetch it.
            Dim strCustomerToken = ""
            Dim strTrkCarItem = "select"
            strTrkCarItem += vbCrLf + "trkcarbill.CarBillFlowNo,"
            strTrkCarItem += vbCrLf + "SvcOrderCustomer.CustomerCode,"
            strTrkCarItem += vbCrLf + "TrkCargoItem.CargoItemRow,"
            strTrkCarItem += vbCrLf + "MTMaterial.VendorCode,"
            strTrkCarItem += vbCrLf + "MTMaterial.MaterialNameC,"
            strTrkCarItem += vbCrLf + "WMSMTPackage.PackageStyle as SBUName,"
            strTrkCarItem += vbCrLf + "TrkTransItem.TransItemWT,"
            strTrkCarItem += vbCrLf + "TrkCargoItem.CargoItemNote,"
            strTrkCarItem += vbCrLf + "MTMaterial.CargoStyleNo,"
            strTrkCarItem += vbCrLf + "TrkCargoItem.UnNo,"
            strTrkCarItem += vbCrLf + "TrkCargoItem.CargoItemCodeNo,"
            strTrkCarItem += vbCrLf + "TrkCargoItem.TrkCargoItemID,"
            strTrkCarItem += vbCrLf + "MTObject.CustomerToken"
            strTrkCarItem += vbCrLf + "from TrkCarBill "
            strTrkCarItem += vbCrLf + "inner join TrkTransBill on TrkTransBill.TrkCarBillID=TrkCarBill.TrkCarBillID"
            strTrkCarItem += vbCrLf + "inner join TrkTransItem on TrkTransBill.TrkTransBillID=TrkTransItem.TrkTransBillID"
            strTrkCarItem += vbCrLf + "inner join SvcOrderBill on SvcOrderBill.OrderBillID=TrkTransBill.OrderBillID"
            strTrkCarItem += vbCrLf + "inner join SvcOrderCustomer on SvcOrderCustomer.OrderCustomerID=SvcOrderBill.OrderCustomerID"
            ' TrkCargoItem is matched on both the order bill and the transport item's cargo id, so
            ' each transport item yields at most one cargo line per material and package join.
            strTrkCarItem += vbCrLf + "inner join TrkCargoItem on SvcOrderBill.OrderBillID=TrkCargoItem.OrderBillID"
            strTrkCarItem += vbCrLf + "and TrkCargoItem.TrkCargoItemID=TrkTransItem.TrkCargoItemID"
            strTrkCarItem += vbCrLf + "inner join MTMaterial on TrkCargoItem.TrkCargoNo=MTMaterial.MaterialNo"
            strTrkCarItem += vbCrLf + "inner join WMSMTPackage on WMSMTPackage.MaterialNo=MTMaterial.MaterialNo"
            strTrkCarItem += vbCrLf + "inner join MTObject on SvcOrderCustomer.CustomerNo=MTObject.ObjectNo"
            strTrkCarItem = strTrkCarItem + vbCrLf + "where TrkCarBill.TrkCarBillID=" & lTrkCarBillid
            Dim dtTrkCarItem = G_objService.DB_ExecSelectSQLTable(strTrkCarItem, False)
            Dim lsBills As New List(Of Object)
            If dtTrkCarItem.Rows.Count > 0 Then
                ' This branch tests the same CarBillCode as the header's deliveryNo. That tells a
                ' first send (empty code) from a resend.
                If G_objService.SB_MyTrim(dtCBL.Rows(0)("CarBillCode")) = "" Then
                    For Each rowItem As DataRow In dtTrkCarItem.Rows
                        lsBills.Add(New With {
                            .actualAmount = G_objService.SB_MyVal(rowItem("TransItemWT")) * 1000, '货重公斤
                            .batch = G_objService.SB_MyTrim(rowItem("CargoStyleNo")), '产品型号
                            .factory = G_objService.SB_MyTrim(rowItem("UnNo")), '联合国编号
                            .matCode = G_objService.SB_MyTrim(rowItem("VendorCode")), '供应商编码
                            .matName = G_objService.SB_MyTrim(rowItem("MaterialNameC")), '货物名称
                            .mxId = System.Convert.ToInt32(rowItem("TrkCargoItemID")), '订单id
                            .remark = G_objService.SB_MyTrim(rowItem("CargoItemNote")), '货物备注
                            .wagonNum = G_objService.SB_MyTrim(rowItem("CargoItemCodeNo")), '厢号
                            .unitCode = G_objService.SB_MyTrim(rowItem("SBUName")), '包别
                            .purOrdMxNo = G_objService.SB_MyTrim(rowItem("CargoItemRow")) '行号
                        })
                    Next
                Else
                    For Each rowItem As DataRow In dtTrkCarItem.Rows
                        lsBills.Add(New With {
                            .actualAmount = G_objService.SB_MyVal(rowItem("TransItemWT")) * 1000, '货重公斤
                            .batch = G_objService.SB_MyTrim(rowItem("CargoStyleNo")), '产品型号
                            .factory = G_objService.SB_MyTrim(rowItem("UnNo")), '联合国编号
                            .matCode = G_objService.SB_MyTrim(rowItem("VendorCode")), '供应商编码
                            .matName = G_objService.SB_MyTrim(rowItem("MaterialNameC")), '货物名称
                            .mxId = System.Convert.ToInt32(rowItem("TrkCargoItemID")), '订单id
                            .remark = G_objService.SB_MyTrim(rowItem("CargoItemNote")), '货物备注
                            .unitCode = G_objService.SB_MyTrim(rowItem("SBUName")), '包别
                            .wagonNum = G_objService.SB_MyTrim(rowItem("CargoItemCodeNo")), '厢号
                            .purOrdMxNo = G_objService.SB_MyTrim(rowItem("CargoItemRow")) '行号
                        })
                    Next
                End If
                ' Only the first detail row's token is used. If the bill's order bills belonged to
                ' different customers, the others' tokens would be ignored.
                strCustomerToken = G_objService.SB_MyTrim(dtTrkCarItem.Rows(0)("CustomerToken"))
            Else
                oResult.ErrorMessage = "运单明细数据查询失败！"
                Return False
            End If

            ' Serializes as {"deliveryBill":{...},"deliveryMxs":[...],"token":"..."}. The token
            ' travels inside the JSON body.
            Dim oCBL = New With {.deliveryBill = oBill1, .deliveryMxs = lsBills, .token = strCustomerToken}
            Dim strOutEDI = JsonConvert.SerializeObject(oCBL)
            ' The payload is built before this check, but with an empty token nothing is sent and
            ' oResult.OK keeps its entry value while False is returned.
            If strCustomerToken = "" Then
                oResult.ErrorMessage = "未获取到token！"
                Return False
            End If

            ' These three fields are set before the HTTP call because SubMakeResult reads them.
            ' MainID selects the TrkCarBill row to update, and DataContent keeps the outbound JSON
            ' for the log.
            oResult.OK = True
            oResult.DataContent = strOutEDI
            oResult.MainID = lTrkCarBillid

            Dim oEDIResult = New EDIResult
            ' When the HTTP call fails, its result goes to SubMakeResult, which logs the failure.
            Dim blnSO = modHTTP.TMSSubHTTPData(G_objService, oEDIOpType.MTSendURL,
                                                    oEDIOpType.MTSendParaOther,
                                                    oEDIOpType.MTSendParaData, strOutEDI, oEDIResult, "POST", "application/json")
            ' On a failed call, OK and ErrorMessage are copied from the HTTP result. SubMakeResult
            ' then takes its early failure exit if OK came back False.
            If Not blnSO Then
                oResult.OK = oEDIResult.OK
                oResult.ErrorMessage = oEDIResult.ErrorMessage
            End If
            '处理结果
            SubMakeResult(G_objService, oEDIResult.DataContent, oEDIOpType, oResult, strTrkBatch)
        End If

        Return oResult.OK
    End Function
    ''' <summary>
    ''' Handles the response to the waybill send. It checks that code equals 1, reads
    ''' rows.deliveryNo and rows.deliveryMxs, and updates the car bill and its cargo lines in one
    ''' SQL batch. Each exit writes one MakeEDIResult entry.
    ''' </summary>
    Public Sub SubMakeResult(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oEDIOpType As SysEDIOpMTType, ByRef oResult As EDIResult, ByVal strBatch As String)
        Dim objEDIC As New SysEDIOpMain
        objEDIC.SetService(G_objService)

        ' The timestamp, for example 20240305143000, is always logged as the run batch. It also
        ' replaces strBatch when the caller had no flow number.
        Dim strBatchAll = Format(Now(), "yyyyMMddHHmmss")
        If strBatch = "" Then
            strBatch = strBatchAll
        End If

        ' A failure that came from the HTTP step is logged with the raw response and stops here,
        ' before any parsing.
        If oResult.OK = False Then
            oResult.ErrorMessage = " 反馈失败。" + oResult.ErrorMessage
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
            Exit Sub
        End If

        '更新数据行号
        Dim objOrderOBJ As Newtonsoft.Json.Linq.JObject
        Try
            ' The untyped deserialize result is assigned to a JObject inside the Try. A response
            ' that is not valid JSON, or is not a JSON object, ends in the catch below.
            objOrderOBJ = JsonConvert.DeserializeObject(strEDI)
        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = " 接受的数据包不正确，反馈失败"
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
            Exit Sub
        End Try
        Dim objData As Newtonsoft.Json.Linq.JToken
        objData = objOrderOBJ(modEDICommon.SubMakeInKeyWord("code"))
        If objData IsNot Nothing Then
            ' code must be numeric text. "1" continues, while any other number, such as "0", takes
            ' the service's info text as the error and jumps to the final log with status 0.
            If IsNumeric(objData.ToString) Then
                Dim lngCode As Double = G_objService.SB_MyVal(objData.ToString)
                If lngCode <> 1 Then
                    oResult.OK = False
                    oResult.ErrorMessage = objOrderOBJ(modEDICommon.SubMakeInKeyWord("info")).ToString
                    GoTo OK0
                End If
            Else
                oResult.OK = False
                oResult.ErrorMessage = "code 字段格式不正确"
                GoTo OK0
            End If
        Else
            oResult.OK = False
            oResult.ErrorMessage = "code 字段不能为空"
            GoTo OK0
        End If

        ' rows is parsed again and replaces the outer object. From here on, objOrderOBJ is the
        ' rows object, so deliveryNo and deliveryMxs are looked up inside rows.
        objData = objOrderOBJ(modEDICommon.SubMakeInKeyWord("rows"))
        If objData IsNot Nothing Then
            Try
                objOrderOBJ = JsonConvert.DeserializeObject(objData.ToString)
            Catch ex As Exception
                oResult.OK = False
                oResult.ErrorMessage = " 接受的数据包不正确，反馈失败"
                objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
                Exit Sub
            End Try
        Else
            oResult.OK = False
            oResult.ErrorMessage = "rows 字段不能为空"
            GoTo OK0
        End If
        Dim strTMSID As String = objOrderOBJ(modEDICommon.SubMakeInKeyWord("deliveryNo")).ToString
        Dim datRows As List(Of Dictionary(Of String, String))
        Try
            Dim objInfo As String = objOrderOBJ(modEDICommon.SubMakeInKeyWord("deliveryMxs")).ToString
            ' Each detail line becomes a string dictionary, so numeric JSON values such as mxId
            ' arrive as text. A line containing a nested object or array fails the parse and is
            ' logged here.
            datRows = JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, String)))(objInfo)    '解析json
        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = "json 数据包格式不正确，无法解析。" + ex.Message
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
            Exit Sub
        End Try

        ' The batch starts with the header update. It stores the service's delivery number and
        ' sets CarAirSeaType to 1, and single quotes are doubled to keep the literal intact.
        Dim strSqlEDI As String = "Update TrkCarBill set CarBillCode='" + strTMSID.Replace("'", "''") + "',CarAirSeaType=1 where TrkCarBillId=" & oResult.MainID & ";"
        For Each dic In datRows
            '客户行号
            Dim strRow As String = G_objService.SB_MyTrim(dic("purOrdMxNo"))
            'TMSID
            Dim lngTMSID As Integer = CInt(G_objService.SB_MyVal(dic("mxId")))
            ' For example, a returned line {"mxId":"57","purOrdMxNo":"10"} appends Update
            ' TrkCargoItem set CargoItemRow='10' where TrkCargoItemID=57; to the batch.
            strSqlEDI = strSqlEDI + vbCrLf + "Update TrkCargoItem set CargoItemRow='" + strRow.Replace("'", "''") + "' where TrkCargoItemID=" & lngTMSID & ";"
        Next
        ' The header update and all line updates run in one call. A database error is logged with
        ' the server's message, and the method exits without reaching OK0.
        If G_objService.DB_ExecUpdateSQL(strSqlEDI, False) = False Then
            oResult.OK = False
            oResult.ErrorMessage = G_objService.ErrorMessage
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + G_objService.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
            Exit Sub
        End If
' OK0 is reached on success and after code or rows validation failures. The entry gets status 1 or
' 0 and a success or failure note, and on this path the outbound JSON is logged next to the
' response.
OK0:

        objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, IIf(oResult.OK, 1, 0), oEDIOpType.MTEDINote & IIf(oResult.OK, "行号更新成功", "行号更新失败") & oResult.ErrorMessage, -1, -1, strBatch, strEDI, oResult.DataContent, strBatchAll, 0)
    End Sub

    ''' <summary>
    ''' Sends the bill's stored delivery number and customer token with a PUT. If the header query
    ''' finds no row, both are sent as empty strings. Returns oResult.OK, and when lTrkCarBillid is
    ''' not positive it returns that value unchanged.
    ''' </summary>
    Public Function SubEDI_TMSSetCBLDtl(ByVal strMethod As String, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String, ByVal lTrkCarBillid As Integer, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        Dim objEDIC As New SysEDIOpMain
        objEDIC.SetService(G_objService)

        Dim strTrkBatch As String = ""
        Dim strCustomerToken As String = ""
        If lTrkCarBillid > 0 Then
            Dim strCBL = "select top 1"
            strCBL += vbCrLf + "TrkCarBill.CarBillCode,"
            strCBL += vbCrLf + "TrkCarBill.CarBillFlowNo,"
            strCBL += vbCrLf + "SvcOrderCustomer.CustomerCode,"
            strCBL += vbCrLf + "SvcOrderShipper.Shipper,"
            strCBL += vbCrLf + "TrkCarBill.CarPreDepartDate,"
            strCBL += vbCrLf + "TrkCarBill.CarPreArrDate,"
            strCBL += vbCrLf + "TrkCarBill.CarBillNote,"
            strCBL += vbCrLf + "TrkCarBill.CarSealCode,"
            strCBL += vbCrLf + "TrkCarBill.CarCode,"
            strCBL += vbCrLf + "MTObject.CustomerToken"
            strCBL += vbCrLf + " from TrkCarBill"
            strCBL += vbCrLf + "inner join TrkTransBill on TrkTransBill.TrkCarBillID=TrkCarBill.TrkCarBillID"
            strCBL += vbCrLf + "inner join SvcOrderBill on SvcOrderBill.OrderBillID=TrkTransBill.OrderBillID"
            strCBL += vbCrLf + "inner join SvcOrderCustomer on SvcOrderCustomer.OrderCustomerID=SvcOrderBill.OrderCustomerID"
            strCBL += vbCrLf + "inner join SvcOrderShipper on SvcOrderShipper.OrderShipperID=SvcOrderBill.OrderShipperID"
            ' Unlike the waybill send, the token comes from the header query, through the order
            ' customer's MTObject.
            strCBL += vbCrLf + "inner join MTObject on SvcOrderCustomer.CustomerNo=MTObject.ObjectNo"
            strCBL = strCBL + vbCrLf + "where TrkCarBill.TrkCarBillID=" & lTrkCarBillid
            Dim dtCBL = G_objService.DB_ExecSelectSQLTable(strCBL, False)
            Dim strOrderBillNo = ""
            If dtCBL.Rows.Count > 0 Then
                strTrkBatch = G_objService.SB_MyTrim(dtCBL.Rows(0)("CarBillFlowNo"))
                strOrderBillNo = G_objService.SB_MyTrim(dtCBL.Rows(0)("CarBillCode"))
                strCustomerToken = G_objService.SB_MyTrim(dtCBL.Rows(0)("CustomerToken"))
            End If

            ' Serializes as {"deliveryNo":"...","token":"..."}. oResult.DataContent holds this
            ' body and is what gets sent.
            Dim oSO = New With {.deliveryNo = strOrderBillNo, .token = strCustomerToken}
            Dim strOutEDI = JsonConvert.SerializeObject(oSO)
            oResult.OK = True
            oResult.DataContent = strOutEDI
            oResult.MainID = lTrkCarBillid

            Dim oEDIResult = New EDIResult
            Dim blnSO = modHTTP.TMSSubHTTPData(G_objService, oEDIOpType.MTSendURL,
                                                    oEDIOpType.MTSendParaOther,
                                                    oEDIOpType.MTSendParaData, oResult.DataContent, oEDIResult, "PUT", "application/json")
            '处理结果
            If blnSO Then
                ' On success the handler parses the response. On failure the log entry is written
                ' right here, using timestamps for both batch arguments instead of the flow
                ' number.
                TMSSetCBLDtl_SubMakeResult(G_objService, oEDIResult.DataContent, oEDIOpType, oResult, strTrkBatch)
            Else
                oResult.OK = oEDIResult.OK
                oResult.ErrorMessage = oEDIResult.ErrorMessage
                objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, Format(Now(), "yyyyMMddHHmmss"), oEDIResult.DataContent, "", Format(Now(), "yyyyMMddHHmmss"), 0)
                Return (oResult.OK)
            End If
        End If

        Return (oResult.OK)
    End Function
    ''' <summary>
    ''' Handles the PUT response. It applies the same code check as SubMakeResult, and on success it
    ''' sets CarAirSeaType to 2 for the bill in oResult.MainID. Unlike SubMakeResult, it logs an
    ''' empty string in place of the outbound JSON.
    ''' </summary>
    Public Sub TMSSetCBLDtl_SubMakeResult(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oEDIOpType As SysEDIOpMTType, ByRef oResult As EDIResult, ByVal strBatch As String)
        Dim objEDIC As New SysEDIOpMain
        objEDIC.SetService(G_objService)

        Dim strBatchAll = Format(Now(), "yyyyMMddHHmmss")
        If strBatch = "" Then
            strBatch = strBatchAll
        End If

        If oResult.OK = False Then
            oResult.ErrorMessage = " 反馈失败。" + oResult.ErrorMessage
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
            Exit Sub
        End If

        '更新数据行号
        Dim objOrderOBJ As Newtonsoft.Json.Linq.JObject
        Try
            objOrderOBJ = JsonConvert.DeserializeObject(strEDI)
        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = " 接受的数据包不正确，反馈失败"
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
            Exit Sub
        End Try
        Dim objData As Newtonsoft.Json.Linq.JToken

        objData = objOrderOBJ(modEDICommon.SubMakeInKeyWord("code"))
        If objData IsNot Nothing Then
            If IsNumeric(objData.ToString) Then
                Dim lngCode As Double = G_objService.SB_MyVal(objData.ToString)
                If lngCode <> 1 Then
                    oResult.OK = False
                    oResult.ErrorMessage = objOrderOBJ(modEDICommon.SubMakeInKeyWord("info")).ToString
                    GoTo OK0
                End If
            Else
                oResult.OK = False
                oResult.ErrorMessage = "code 字段格式不正确"
                GoTo OK0
            End If
        Else
            oResult.OK = False
            oResult.ErrorMessage = "code 字段不能为空"
            GoTo OK0
        End If
        ' Any non-empty info text is kept as ErrorMessage even on success, so it is appended to
        ' the success note in the log.
        objData = objOrderOBJ(modEDICommon.SubMakeInKeyWord("info"))
        If objData IsNot Nothing Then
            If Not objData.ToString = "" Then
                oResult.ErrorMessage = objData.ToString
            End If
        End If

        Dim strSqlEDI = "Update TrkCarBill set CarAirSeaType=2 where TrkCarBillId=" & oResult.MainID & ";"

        ' A failed update marks the result failed but still falls through to OK0. The log entry
        ' then carries the database error with status 0.
        If Not G_objService.DB_ExecUpdateSQL(strSqlEDI, False) Then
            oResult.OK = False
            oResult.ErrorMessage = G_objService.ErrorMessage
        End If
OK0:
        objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, IIf(oResult.OK, 1, 0), oEDIOpType.MTEDINote & IIf(oResult.OK, "反馈成功", "反馈失败") & oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", strBatchAll, 0)
    End Sub

    ''' <summary>
    ''' Pulls signed quantities for a period. KeyID is sent as startDate and MainKey as endDate, and
    ''' both must be non-empty or nothing is sent and oResult.OK is returned as it came in. The
    ''' token here is the operation type's MTEDIUid, not a customer token.
    ''' </summary>
    Public Function SubEDI_TMSSetCBLSign(ByVal oReceive As EDIReceive, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String, ByVal oResult As EDIResult, ByVal oEDIOpType As SysEDIOpMTType) As Boolean
        Dim objEDIC As New SysEDIOpMain
        objEDIC.SetService(G_objService)

        Dim strTrkBatch As String = ""
        If oReceive.KeyID.Length > 0 And oReceive.MainKey.Length > 0 Then
            Dim oDO = New With {.startDate = oReceive.KeyID, .endDate = oReceive.MainKey, .token = oEDIOpType.MTEDIUid}
            Dim strOutEDI = JsonConvert.SerializeObject(oDO)

            oResult.OK = True
            oResult.DataContent = strOutEDI

            Dim oEDIResult = New EDIResult
            Dim blnSO = modHTTP.TMSSubHTTPData(G_objService, oEDIOpType.MTSendURL,
                                                    oEDIOpType.MTSendParaOther,
                                                    oEDIOpType.MTSendParaData, oResult.DataContent, oEDIResult, "POST", "application/json")
            '处理结果
            If blnSO Then
                ' strTrkBatch is never filled in this method, so the handler always falls back to
                ' its timestamp as the batch key.
                TMSSetCBLSign_SubMakeResult(G_objService, oEDIResult.DataContent, oEDIOpType, oResult, strTrkBatch)
            Else
                oResult.OK = oEDIResult.OK
                oResult.ErrorMessage = oEDIResult.ErrorMessage
                objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, Format(Now(), "yyyyMMddHHmmss"), oEDIResult.DataContent, "", Format(Now(), "yyyyMMddHHmmss"), 0)
                Return (oResult.OK)
            End If
        End If

        Return (oResult.OK)
    End Function
    ''' <summary>
    ''' Reads rows[].inStockMxList[] from the response. For each item that has a non-empty matCode
    ''' and wagonNum, it builds an update of the matching transport item's CustomerSignWT, then runs
    ''' all the updates as one batch.
    ''' </summary>
    Public Sub TMSSetCBLSign_SubMakeResult(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oEDIOpType As SysEDIOpMTType, ByRef oResult As EDIResult, ByVal strBatch As String)
        Dim objEDIC As New SysEDIOpMain
        objEDIC.SetService(G_objService)

        Dim dtmNow = Format(Now(), "yyyyMMddHHmmss")
        If strBatch = "" Then strBatch = dtmNow

        If oResult.OK = False Then
            oResult.ErrorMessage = " 反馈失败。" + oResult.ErrorMessage
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", dtmNow, 0)
            Exit Sub
        End If
        '解析数据
        Dim objReceiveOBJ As Newtonsoft.Json.Linq.JObject
        Try
            objReceiveOBJ = JsonConvert.DeserializeObject(strEDI)
        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = " 接受的数据包不正确，反馈失败"
            objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, 0, oEDIOpType.MTEDINote + oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", dtmNow, 0)
            Exit Sub
        End Try
        ' A code other than 1 is a refusal: info says why, and there are no rows.
        If G_objService.SB_MyVal(CStr(objReceiveOBJ("code"))) <> 1 Then
            oResult.OK = False
            oResult.ErrorMessage = CStr(objReceiveOBJ("info"))
            GoTo OK0
        End If
        ' rows must be a JSON array and each row must carry an inStockMxList array. The loops
        ' below rely on both.
        Dim objRows As Newtonsoft.Json.Linq.JArray = objReceiveOBJ("rows")
        Dim strSqlEDI As New System.Text.StringBuilder
        Dim strALLSql As String = ""
        For Each objRow In objRows
            Dim objInStockMxLst As Newtonsoft.Json.Linq.JArray = objRow("inStockMxList")
            For Each objInStockMxItem In objInStockMxLst
                Dim strdeliveryNo = objInStockMxItem("deliveryNo").ToString
                Dim deliveryMx = objInStockMxItem("deliveryMx")
                Dim strmatCode = deliveryMx("matCode").ToString
                Dim strwagonNum = deliveryMx("wagonNum").ToString
                Dim strsignedQuantity = deliveryMx("signedQuantity").ToString
                If strmatCode.Length > 0 And strwagonNum.Length > 0 Then
                    strSqlEDI = New System.Text.StringBuilder
                    ' The weight is written only while CustomerSignWT is NULL or 0, so the first
                    ' signed value is kept. For example, 3.5 fills an empty field, but an existing
                    ' 2 stays 2. InvariantCulture makes the number text use a decimal point, such
                    ' as 3.5, whatever the server locale.
                    strSqlEDI.AppendLine("update TrkTransItem set CustomerSignWT=case when ISNULL(CustomerSignWT,0)=0 then " + G_objService.SB_MyVal(strsignedQuantity).ToString(System.Globalization.CultureInfo.InvariantCulture) + " else CustomerSignWT end ")
                    ' The item is found by delivery number (CarBillCode) plus CargoItemCodeNo,
                    ' which the waybill send had sent as wagonNum. The '=' needs the subquery to
                    ' return at most one id: zero ids update nothing, and several make SQL Server
                    ' reject the statement and fail the whole batch.
                    strSqlEDI.AppendLine("where TrkTransItemID=( ")
                    strSqlEDI.AppendLine("select TrkTransItem.TrkTransItemID from TrkCarBill ")
                    strSqlEDI.AppendLine("inner join TrkTransBill on TrkCarBill.TrkCarBillID=TrkTransBill.TrkCarBillID ")
                    strSqlEDI.AppendLine("inner join TrkTransItem on TrkTransBill.TrkTransBillID=TrkTransItem.TrkTransBillID ")
                    strSqlEDI.AppendLine("inner join TrkCargoItem on TrkCargoItem.TrkCargoItemID=TrkTransItem.TrkCargoItemID ")
                    strSqlEDI.AppendLine("where TrkCarBill.CarBillCode='" + strdeliveryNo.Replace("'", "''") + "' ")
                    strSqlEDI.AppendLine("and TrkCargoItem.CargoItemCodeNo='" + strwagonNum.Replace("'", "''") + "' ")
                    strSqlEDI.AppendLine("); ")
                    strSqlEDI.AppendLine("")

                    strALLSql = strALLSql + strSqlEDI.ToString
                End If
            Next
        Next
        ' When no line qualified, nothing is written and the run is logged as successful.
        If strALLSql.Length = 0 Then
            GoTo OK0
        End If
        ' All item updates run in one call. A failure is recorded in oResult and then logged at
        ' OK0 with status 0.
        If Not G_objService.DB_ExecUpdateSQL(strALLSql, False) Then
            oResult.OK = False
            oResult.ErrorMessage = G_objService.ErrorMessage
        End If
OK0:
        objEDIC.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, False, IIf(oResult.OK, 1, 0), oEDIOpType.MTEDINote & IIf(oResult.OK, "反馈成功", "反馈失败") & oResult.ErrorMessage, -1, -1, strBatch, strEDI, "", dtmNow, 0)
    End Sub
End Module
