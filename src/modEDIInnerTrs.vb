' Sends a business record from one internal subsystem to another as a JSON document over HTTP and
' records the exchange. Each function follows the same sequence. First it refuses if an inner
' record for the source ID is already linked to a history row with HisResult 1. It then loads the
' source bill, serializes its header and item rows with a JsonTextWriter into a StringWriter, and
' posts the text with SubHTTPPostData. Finally it logs a history row through SysEDIOpMain and an
' inner-link row through SysEDIOpInner. One function starts from an order bill loaded by
' SvcCBWholeBill; the other starts from an outbound pre-order loaded by WMSOutPreMain, plus the
' order bill that pre-order references. Both fill oResult for the caller and return True only when
' the post succeeds and oResult.OK is still True after the reply has been parsed.
Imports AWSysBase

Imports ADODB


Imports Newtonsoft.Json


Module modEDIInnerTrs

    ''' <summary>
    ''' Builds the order-bill payload for oReceive.KeyID and posts it to oEDIOpType.MTSendURL.
    ''' Returns False on a prior linked record, a failed load, a failed post, or a reply that leaves
    ''' oResult.OK False.
    ''' </summary>
    Public Function SubInner_TMS2WMSIn(ByVal G_objService As SysServer, oReceive As EDIReceive, oResult As EDIResult, oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean
        Dim SQLString As String
        Dim loResult As Recordset
        ' Duplicate guard: joins inner records to their history rows and matches only type 510
        ' rows for this source ID whose history has HisResult 1, so rows with any other HisResult
        ' do not block a retry. KeyID is concatenated without quotes, so it must render as a
        ' numeric literal.
        SQLString = "Select EDIOpInnerID From SysEDIOpInner,SysEDIOpHis Where SysEDIOpInner.FromHisID=SysEDIOpHis.EDIOpHisID And InnerMstType=510 And HisResult=1 And (FromID=" & oReceive.KeyID & ")"
        loResult = G_objService.DB_ExecSelectSQL(SQLString, False)
        ' Any matching row is enough to stop; oResult carries the message and nothing is posted,
        ' logged or saved.
        If Not loResult.EOF Then
            oResult.OK = False
            oResult.ErrorMessage = "已做过内部EDI，不可重复操作!"
            Return False
        End If
        ' Created up front because every exit after the post writes a history row through
        ' MakeEDIResult.
        Dim oEDIOpMain As New AWSysPrevlige.SysEDIOpMain
        oEDIOpMain.SetService(G_objService)
        Dim oTrkBill As New AWSvcMain.SvcCBWholeBill()
        oTrkBill.SetService(G_objService)
        ' The writer appends JSON text into sw; nothing is sent until the whole object is closed
        ' and flushed below.
        Dim sw As IO.StringWriter = New IO.StringWriter()
        Dim writer As JsonTextWriter = New JsonTextWriter(sw)
        ' If the bill cannot be loaded, the function returns False at the Else branch without
        ' touching oResult or writing any history.
        If oTrkBill.LoadFromDB(oReceive.KeyID) Then
            ' Overwrites the receive codes with the loaded bill's order code and customer code;
            ' both feed the history call and the inner record later, and MainKey becomes InnerKey.
            oReceive.FlowNo = oTrkBill.Obj_OrderBill.OrderBillCode
            oReceive.MainKey = oTrkBill.Obj_Customer.CustomerCode
            ' Every property name passes through SubMakeOutKeyWord first, and each
            ' WritePropertyName must be followed by exactly one value or one start call, or
            ' JsonTextWriter throws for an invalid state.
            writer.WriteStartObject()
            writer.WritePropertyName(SubMakeOutKeyWord("WareHouseNo"))
            ' The warehouse number is not taken from the bill; it comes from service parameter
            ' 110.
            writer.WriteValue(G_objService.LG_GetParaStr(110))
            writer.WritePropertyName(SubMakeOutKeyWord("DepartmentNo"))
            writer.WriteValue(oTrkBill.Obj_OrderBill.DepartmentNo)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderCode"))
            writer.WriteValue(oTrkBill.Obj_Customer.CustomerCode)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderInDate"))
            ' Stamps the moment of sending with a 24-hour clock, so 2:05:09 PM renders its time
            ' part as 14:05:09.
            writer.WriteValue(Format(Now, "yyyy-MM-dd HH:mm:ss"))
            writer.WritePropertyName(SubMakeOutKeyWord("OrderInType"))
            writer.WriteValue("0")
            writer.WritePropertyName(SubMakeOutKeyWord("OrderID"))
            writer.WriteValue(oTrkBill.Obj_OrderBill.OrderBillID)
            writer.WritePropertyName(SubMakeOutKeyWord("CustomerNo"))
            writer.WriteValue(oTrkBill.Obj_Customer.CustomerNo)
            writer.WritePropertyName(SubMakeOutKeyWord("TruckCompanyNo"))
            writer.WriteValue(oTrkBill.Obj_Truck.TruckCompanyNo)
            writer.WritePropertyName(SubMakeOutKeyWord("DriverTel"))
            writer.WriteValue(oTrkBill.Obj_Truck.TruckCompanyTel)
            writer.WritePropertyName(SubMakeOutKeyWord("DriverName"))
            writer.WriteValue(oTrkBill.Obj_Truck.TruckDriverName)
            writer.WritePropertyName(SubMakeOutKeyWord("CarCode"))
            writer.WriteValue(oTrkBill.Obj_Truck.TruckCode)
            writer.WritePropertyName(SubMakeOutKeyWord("CarType"))
            writer.WriteValue("0")
            writer.WritePropertyName(SubMakeOutKeyWord("DriverMobile"))
            writer.WriteValue(oTrkBill.Obj_Truck.TruckCompanyFax)
            writer.WritePropertyName(SubMakeOutKeyWord("PaperCode"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("OrderQty"))
            ' Header totals are written with whatever type the quantity object returns, while the
            ' item fields below go through SB_MyTrim.
            writer.WriteValue(oTrkBill.Obj_Quantity.QuantityCount)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderWt"))
            writer.WriteValue(oTrkBill.Obj_Quantity.WeightCount)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderVol"))
            writer.WriteValue(oTrkBill.Obj_Quantity.VolumnCount)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderNote"))
            writer.WriteValue(oTrkBill.Obj_OrderBill.OrderBillNote)
            writer.WritePropertyName(SubMakeOutKeyWord("CgoItems"))
            writer.WriteStartArray()
            ' Item rows are selected by the same KeyID used to load the bill; zero rows still
            ' yield an empty CgoItems array rather than a missing property.
            SQLString = "Select * From TrkCargoItem Where OrderBillID=" & oReceive.KeyID
            loResult = G_objService.DB_ExecSelectSQL(SQLString, False)
            ' Each pass writes one item object. MoveNext must stay the last step, or EOF is never
            ' reached and the loop does not end.
            Do Until loResult.EOF
                writer.WriteStartObject()
                writer.WritePropertyName(SubMakeOutKeyWord("CgoNo"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("TrkCargoNo").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoName"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("TrkCargoName").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoBarCode"))
                writer.WriteValue("")
                writer.WritePropertyName(SubMakeOutKeyWord("CgoQty"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemQty").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoWt"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemWT").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoVol"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemVol").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPrice"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemPri").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoAmount"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemAmount").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoCodeNo"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemCodeNo").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoStyleNo"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemStyleNo").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPkgQty"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemPkgQty").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPackage"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemPackage").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoQtyPerPkg"))
                ' Quantity per package is fixed at 1 rather than read from the row.
                writer.WriteValue("1")
                writer.WritePropertyName(SubMakeOutKeyWord("CgoNote"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemNote").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoIdx"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("CargoItemRow").Value))
                writer.WriteEndObject()
                loResult.MoveNext()
            Loop
            writer.WriteEndArray()
            ' Closes the root object opened before WareHouseNo; start and end calls must stay
            ' balanced for the text to be complete JSON.
            writer.WriteEndObject()

            ' Flush pushes any buffered writer output into sw before the builder's text is read.
            writer.Flush()
            Dim TMSPara As String
            TMSPara = sw.GetStringBuilder().ToString()
            ' Inner record linking the source bill to the receiving side's result; it is filled in
            ' stages and saved only after the history row exists.
            Dim oEDIOpInner As New AWSysPrevlige.SysEDIOpInner
            oEDIOpInner.SetService(G_objService)
            oEDIOpInner.MakingDate = Now
            oEDIOpInner.MakingPersonNo = G_objService.LG_GetParaStr(101)
            oEDIOpInner.InnerKey = oReceive.MainKey
            ' The stored type is taken from the operation type passed in.
            oEDIOpInner.InnerMstType = oEDIOpType.EDIOpTypeIdx 'TMS订舱
            oEDIOpInner.FromID = oReceive.KeyID
            oEDIOpInner.FromCode = oReceive.FlowNo
            ' oResult is primed with the outgoing payload and the source ID and key. On a failed
            ' post it stays this way, so the Boolean return is what reports the failure.
            oResult.OK = True
            oResult.DataContent = TMSPara
            oResult.MainID = oReceive.KeyID
            oResult.MainKey = oTrkBill.Obj_Customer.CustomerCode
            Dim oNewResult As New EDIResult
            Dim bResult As Boolean
            ' Passes the URL and both parameter strings from the operation type, plus the payload.
            ' SubHTTPPostData fills oNewResult with the error message or reply text that the
            ' branches below log.
            bResult = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, TMSPara, oNewResult)
            ' Failure path: the history row records the post error, the payload sent and any reply
            ' text, with 0 in the two result positions that the success call sets to 1.
            If bResult = False Then
                '失败
                oEDIOpMain.MakeEDIResult(100, True, 0, oNewResult.ErrorMessage, oReceive.KeyID, -1, oReceive.FlowNo, TMSPara, oNewResult.DataContent, oReceive.Note, 0)
                ' EDIOpHisID is read only after MakeEDIResult, so the inner record points at the
                ' history row just written, which is the row the duplicate guard joins on. No ToID
                ' or ToCode are set on this path.
                oEDIOpInner.FromHisID = oEDIOpMain.EDIOpHisID
                oEDIOpInner.SaveToDB()
                Return False
            Else
                ' Parses the reply text into oResult; ToID and ToCode are then taken from oResult
                ' as MakeLoadResult leaves it.
                oResult.MakeLoadResult(G_objService, oNewResult.DataContent, "")
                ' A successful transport can still be refused by the receiver: oResult.OK after
                ' parsing decides which of the two logging paths runs.
                If oResult.OK Then
                    oEDIOpMain.MakeEDIResult(100, True, 1, "内部EDI成功!", oReceive.KeyID, -1, oReceive.FlowNo, TMSPara, oNewResult.DataContent, oReceive.Note, 1)
                    oEDIOpInner.FromHisID = oEDIOpMain.EDIOpHisID
                    oEDIOpInner.ToID = oResult.MainID
                    oEDIOpInner.ToCode = oResult.FlowNo
                    oEDIOpInner.SaveToDB()
                    Return True
                Else
                    ' Refused by the receiver: the parsed error is logged, the inner record is
                    ' still saved with whatever target ID and code oResult holds, and False is
                    ' returned.
                    oEDIOpMain.MakeEDIResult(100, True, 0, oResult.ErrorMessage, oReceive.KeyID, -1, oReceive.FlowNo, TMSPara, oNewResult.DataContent, oReceive.Note, 0)
                    oEDIOpInner.FromHisID = oEDIOpMain.EDIOpHisID
                    oEDIOpInner.ToID = oResult.MainID
                    oEDIOpInner.ToCode = oResult.FlowNo
                    oEDIOpInner.SaveToDB()
                    Return False
                End If
            End If
        Else
            ' Load failure: nothing is posted, logged or saved.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same sequence as the order-bill sender, but the source is the outbound pre-order whose ID is
    ''' oReceive.KeyID, enriched from the order bill it references.
    ''' </summary>
    Public Function SubInner_WMS2TMS(ByVal G_objService As SysServer, oReceive As EDIReceive, oResult As EDIResult, oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean
        Dim SQLString As String
        Dim loResult As Recordset
        ' Same guard with type 500: a pre-order already linked to a history row with HisResult 1
        ' is refused.
        SQLString = "Select EDIOpInnerID From SysEDIOpInner,SysEDIOpHis Where SysEDIOpInner.FromHisID=SysEDIOpHis.EDIOpHisID And InnerMstType=500 And HisResult=1 And (FromID=" & oReceive.KeyID & ")"
        loResult = G_objService.DB_ExecSelectSQL(SQLString, False)
        If Not loResult.EOF Then
            oResult.OK = False
            oResult.ErrorMessage = "已做过内部EDI，不可重复操作!"
            Return False
        End If
        Dim oEDIOpMain As New AWSysPrevlige.SysEDIOpMain
        oEDIOpMain.SetService(G_objService)
        Dim oWMSOutPre As New Fennoza.AWWMSMain.WMSOutPreMain
        oWMSOutPre.SetService(G_objService)
        Dim oTrkBill As New AWSvcMain.SvcCBWholeBill
        oTrkBill.SetService(G_objService)
        Dim sw As IO.StringWriter = New IO.StringWriter()
        Dim writer As JsonTextWriter = New JsonTextWriter(sw)
        If oWMSOutPre.LoadFromDB(oReceive.KeyID) Then
            ' The pre-order's flow number and customer code replace the receive codes used for
            ' logging and for InnerKey.
            oReceive.FlowNo = oWMSOutPre.OutPreMainFlowNo
            oReceive.MainKey = oWMSOutPre.CustomerCode
            ' The order bill is loaded by the pre-order's OrderBillID only to supply SalesNo, OPNo
            ' and SubCustomerNo below.
            oTrkBill.LoadFromDB(oWMSOutPre.OrderBillID)
            writer.WriteStartObject()
            writer.WritePropertyName(SubMakeOutKeyWord("LoadDepNo"))
            ' Load and destination department numbers are sent blank; only DepartmentNo carries
            ' the pre-order's department.
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestDepNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DepartmentNo"))
            writer.WriteValue(oWMSOutPre.DepartmentNo) '可能要变化
            writer.WritePropertyName(SubMakeOutKeyWord("WareHouseNo"))
            writer.WriteValue(oWMSOutPre.WareHouseNo)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderCode"))
            writer.WriteValue(oWMSOutPre.CustomerCode)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderType"))
            writer.WriteValue("0")
            writer.WritePropertyName(SubMakeOutKeyWord("SalesNo"))
            writer.WriteValue(oTrkBill.Obj_OrderBill.SalesNo)
            writer.WritePropertyName(SubMakeOutKeyWord("OpNo"))
            writer.WriteValue(oTrkBill.Obj_OrderBill.OPNo)
            writer.WritePropertyName(SubMakeOutKeyWord("OrderNote"))
            writer.WriteValue(oWMSOutPre.OutPreMainNote)
            writer.WritePropertyName(SubMakeOutKeyWord("CustomerNo"))
            writer.WriteValue(oWMSOutPre.PreOutCustomerNo)

            writer.WritePropertyName(SubMakeOutKeyWord("CustomerContactor"))
            writer.WriteValue(oWMSOutPre.CustomerContactor)
            writer.WritePropertyName(SubMakeOutKeyWord("CustomerTel"))
            writer.WriteValue(oWMSOutPre.CustomerTel)
            writer.WritePropertyName(SubMakeOutKeyWord("CustomerFax"))
            writer.WriteValue(oWMSOutPre.CustomerFax)
            writer.WritePropertyName(SubMakeOutKeyWord("CustomerEmail"))
            writer.WriteValue(oWMSOutPre.CustomerEmail)
            writer.WritePropertyName(SubMakeOutKeyWord("SubCustomerNo"))
            writer.WriteValue(oTrkBill.Obj_Customer.SubCustomerNo)
            ' Finds an address row owned by the warehouse whose AddressType has bit 0 set.
            ' POWER(2,0) is 1, so AddressType 3 matches (3 & 1 = 1) while 2 does not (2 & 1 = 0).
            ' Single quotes in the warehouse number are doubled so the literal stays intact.
            SQLString = "Select ObjAddressID from TsObjAddress Where ObjectNo='" & Replace(oWMSOutPre.WareHouseNo, "'", "''") & "' And (AddressType & POWER(2,0))!=0"
            loResult = G_objService.DB_ExecSelectSQL(SQLString, False)
            ' Only the first matching row is used. With no match, LoadAddrNo is still written as
            ' an empty string, so the payload keeps the same set of properties.
            If Not loResult.EOF Then
                writer.WritePropertyName(SubMakeOutKeyWord("LoadAddrNo"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("ObjAddressID").Value))
            Else
                writer.WritePropertyName(SubMakeOutKeyWord("LoadAddrNo"))
                writer.WriteValue("")
            End If
            ' The remaining load-side details are all sent empty; only the address ID above
            ' identifies the loading point.
            writer.WritePropertyName(SubMakeOutKeyWord("LoadProvinceNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadProvinceName"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadCityNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadCityName"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadAreaNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadAreaName"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadAddress"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadContactor"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadTel"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadEmail"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadCgoType"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadOrderDate"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("BookDate"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("LoadNote"))
            writer.WriteValue("")

            writer.WritePropertyName(SubMakeOutKeyWord("DestAddrNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestProvinceNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestProvinceName"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestCityNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestCityName"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestAreaNo"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestAreaName"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestAddress"))
            ' In the destination block, only the address text and the buyer agent's contact name,
            ' phone and email come from the pre-order.
            writer.WriteValue(oWMSOutPre.PreSendAddr)
            writer.WritePropertyName(SubMakeOutKeyWord("DestContactor"))
            writer.WriteValue(oWMSOutPre.BuyAgentContactorName)
            writer.WritePropertyName(SubMakeOutKeyWord("DestTel"))
            writer.WriteValue(oWMSOutPre.BuyAgentTel)
            writer.WritePropertyName(SubMakeOutKeyWord("DestEmail"))
            writer.WriteValue(oWMSOutPre.BuyAgentEmail)
            writer.WritePropertyName(SubMakeOutKeyWord("DestCgoType"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestNote"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestOrderDate"))
            writer.WriteValue("")
            writer.WritePropertyName(SubMakeOutKeyWord("DestHour"))
            writer.WriteValue("")

            writer.WritePropertyName(SubMakeOutKeyWord("CgoItems"))
            writer.WriteStartArray()
            ' Items come from the pre-order's own item table by OutPreMainID, not from the order
            ' bill's cargo rows.
            SQLString = "Select * From WMSOutPreItem where OutPreMainID=" & oReceive.KeyID
            loResult = G_objService.DB_ExecSelectSQL(SQLString, False)
            Do Until loResult.EOF

                writer.WriteStartObject()
                writer.WritePropertyName(SubMakeOutKeyWord("CgoNo"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemCargoNo").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoQty"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemQty").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPackage"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("PackageName").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoWt"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemTolWt").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoVol"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemTolVol").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPrice"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemPri").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoAmount"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemAmount").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoNote"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemNote").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPkgQty"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPrePackageQty").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoCodeNo"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemCodeNo").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoStyleNo"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemStyleNo").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoIdx"))
                ' CgoIdx carries the item code column here, whereas the order-bill sender fills it
                ' from the row-number column.
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemCode").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPerWt"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemWeight").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoPerVol"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemVolumn").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoLen"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemLength").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoWid"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemWidth").Value))
                writer.WritePropertyName(SubMakeOutKeyWord("CgoHei"))
                writer.WriteValue(G_objService.SB_MyTrim(loResult.Fields("OutPreItemHeight").Value))

                writer.WriteEndObject()
                loResult.MoveNext()
            Loop
            writer.WriteEndArray()

            writer.WriteEndObject()

            ' As above, the flush must precede reading the text; WMSPara is both the posted body
            ' and the request content logged in every history call.
            writer.Flush()
            Dim WMSPara As String
            WMSPara = sw.GetStringBuilder().ToString()
            Dim oEDIOpInner As New AWSysPrevlige.SysEDIOpInner
            oEDIOpInner.SetService(G_objService)
            oEDIOpInner.MakingDate = Now
            oEDIOpInner.MakingPersonNo = G_objService.LG_GetParaStr(101)
            oEDIOpInner.InnerKey = oReceive.MainKey
            oEDIOpInner.InnerMstType = oEDIOpType.EDIOpTypeIdx 'TMS订舱
            oEDIOpInner.FromID = oReceive.KeyID
            oEDIOpInner.FromCode = oReceive.FlowNo
            oResult.OK = True
            oResult.DataContent = WMSPara
            oResult.MainID = oReceive.KeyID
            oResult.MainKey = oWMSOutPre.CustomerCode
            Dim oNewResult As New EDIResult
            Dim bResult As Boolean
            ' The endpoint and its parameter strings depend entirely on the oEDIOpType passed in.
            bResult = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL, oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, WMSPara, oNewResult)
            If bResult = False Then
                '失败
                oEDIOpMain.MakeEDIResult(100, True, 0, oNewResult.ErrorMessage, oReceive.KeyID, -1, oReceive.FlowNo, WMSPara, oNewResult.DataContent, oReceive.Note, 0)
                oEDIOpInner.FromHisID = oEDIOpMain.EDIOpHisID
                oEDIOpInner.SaveToDB()
                Return False
            Else
                ' The reply is parsed the same way as in the order-bill sender, and the inner
                ' record's ToID and ToCode come from oResult afterwards.
                oResult.MakeLoadResult(G_objService, oNewResult.DataContent, "")
                If oResult.OK Then
                    oEDIOpMain.MakeEDIResult(100, True, 1, "内部EDI成功!", oReceive.KeyID, -1, oReceive.FlowNo, WMSPara, oNewResult.DataContent, oReceive.Note, 1)
                    oEDIOpInner.FromHisID = oEDIOpMain.EDIOpHisID
                    oEDIOpInner.ToID = oResult.MainID
                    oEDIOpInner.ToCode = oResult.FlowNo
                    oEDIOpInner.SaveToDB()
                    Return True
                Else
                    oEDIOpMain.MakeEDIResult(100, True, 0, oResult.ErrorMessage, oReceive.KeyID, -1, oReceive.FlowNo, WMSPara, oNewResult.DataContent, oReceive.Note, 0)
                    oEDIOpInner.FromHisID = oEDIOpMain.EDIOpHisID
                    oEDIOpInner.ToID = oResult.MainID
                    oEDIOpInner.ToCode = oResult.FlowNo
                    oEDIOpInner.SaveToDB()
                    Return False
                End If
            End If
        Else
            ' Pre-order load failed: returns without posting, logging or saving.
            Return False
        End If
    End Function


End Module
