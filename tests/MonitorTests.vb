''' <summary>The monitoring query jobs (API.GetMonitor ... API.WMSGoodsTransfer), each on rows seeded for it.</summary>
Public Class MonitorTests

    ''' <summary>One test's rows: a user with two customers (A, B), a warehouse, orders of type 182 (TMS, A),
    ''' 200 (inbound, A), 250 (outbound, B) and 10 (forwarding, B, finished, of the OMS order), items, pictures, a transfer.</summary>
    Private Class Seeded
        ''' <summary>
        ''' T is the random suffix every seeded key and code ends in; the other text fields are the
        ''' keys of the seeded user, customers and warehouse.
        ''' </summary>
        Public T, OpenID, CustA, CustB, WH As String
        ''' <summary>
        ''' Ids of the four SvcOrderBill rows and of the OMS order, passed as FlowNo and compared
        ''' with returned ids.
        ''' </summary>
        Public Tms, WmsIn, WmsOut, Fms, Oms As Integer
    End Class

    ''' <summary>
    ''' Inserts one SvcOrderBill of the given type plus one row in each of seven side tables, all
    ''' keyed by the new bill's id, so jobs joining those tables find a match. k prefixes every
    ''' code, so "T" yields TOB, TCAR, TPO and so on, which the tests look up.
    ''' </summary>
    Private Shared Function Order(ByVal o As SysServer, ByVal s As Seeded, ByVal lType As Integer, ByVal strCustomer As String, ByVal k As String) As Integer
        Dim id As Integer = NewID(o, "INSERT INTO SvcOrderBill (OrderBillCode,SubOrderBillCode,DRCode,OBLInnerType,MakingDate,ShippingDate,StatusOrderBillType,VessleName,Voyage) VALUES (@p0,@p1,@p2,@p3,'2023-01-05 10:00:00','2023-01-08',25,'船','V1')",
                                k & "OB" & s.T, k & "SUB" & s.T, k & "BL" & s.T, lType)
        ' @p0 is the bill id in every statement; load and destination cities are the seeded SH and
        ' NB keys, the stock company is the warehouse, DocGetContactor gets the CUS code and
        ' TruckCode the CAR code.
        o.DB_Exec("INSERT INTO SvcOrderCustomer (OrderCustomerID,CustomerNo,CustomerCode,InvoHead) VALUES (@p0,@p1,@p2,@p3);" &
                  "INSERT INTO SvcOrderPort (OrderPortID,LoadCityNo,DestCityNo) VALUES (@p0,@p4,@p5);" &
                  "INSERT INTO SvcOrderQuantity (OrderQuantityID,QuantityCount,WeightCount,VolumnCount) VALUES (@p0,10,100.5,1.5);" &
                  "INSERT INTO SvcOrderStock (OrderStockID,StockDate,StockCompanyNo) VALUES (@p0,'2023-01-06',@p6);" &
                  "INSERT INTO SvcOrderShipper (OrderShipperID,Shipper,Consignee) VALUES (@p0,'发货人','收货人');" &
                  "INSERT INTO SvcOrderCustom (OrderCustomID,DocGetContactor) VALUES (@p0,@p7);" &
                  "INSERT INTO SvcOrderTruck (OrderTruckID,TruckCode) VALUES (@p0,@p8)",
                  id, strCustomer, k & "PO" & s.T, k & "REF" & s.T, "SH" & s.T, "NB" & s.T, s.WH, k & "CUS" & s.T, k & "CAR" & s.T)
        Return id
    End Function

    Private Shared Function Seed(ByVal o As SysServer) As Seeded
        ' Eight hex digits from a new GUID make each test's rows distinct, so one test's filters
        ' never match rows seeded by another.
        Dim s As New Seeded With {.T = Guid.NewGuid().ToString("N").Substring(0, 8)}
        Dim t As String = s.T
        ' Keys get a letter prefix: oM for the user, A and B for the customers, W for the
        ' warehouse.
        s.OpenID = "oM" & t : s.CustA = "A" & t : s.CustB = "B" & t : s.WH = "W" & t
        ' The user is tied to both customers through MTAssociateUser; the warehouse is an MTObject
        ' of its own with CheckCode WH plus T, an address and one valid contact. City and site
        ' rows share the SH and NB keys, and material, package and country all share the M key.
        o.DB_Exec("INSERT INTO MP_User (OpenID) VALUES (@p0);" &
                  "INSERT INTO MTObject (ObjectNo,ObjectNameC,CheckCode,Address) VALUES (@p1,@p4,'CA',''),(@p2,@p5,'CB',''),(@p3,@p6,@p7,'仓库路1号');" &
                  "INSERT INTO MTAssociateUser (OpenID,CustomerNo) VALUES (@p0,@p1),(@p0,@p2);" &
                  "INSERT INTO MTContact (ObjectNo,ContactNameC,Tel1,ContactType,ValidFlag) VALUES (@p3,'张三','021-1',1,1);" &
                  "INSERT INTO MTCity (CityNo,CityNameC) VALUES (@p8,'上海'),(@p9,'宁波');" &
                  "INSERT INTO MTSite (SiteNo,SiteNameC) VALUES (@p8,'上海站'),(@p9,'宁波站');" &
                  "INSERT INTO MTMaterial (MaterialNo,MaterialNameC) VALUES (@p10,'螺丝');" &
                  "INSERT INTO MTPackage (PackageNo,PackageNameC) VALUES (@p10,'箱');" &
                  "INSERT INTO MTCountry (CountryNo,CountryNameC) VALUES (@p10,'中国')",
                  s.OpenID, s.CustA, s.CustB, s.WH, "甲客户" & t, "乙客户" & t, "仓库" & t, "WH" & t, "SH" & t, "NB" & t, "M" & t)
        ' The OMS order runs from SH to NB for customer A with consignee B, 10 signed and 4
        ' received.
        s.Oms = NewID(o, "INSERT INTO OMSLSOrder (LSOrderCode,MakingDate,DepPortNo,ToStanding,Model,CustomerNo,ConsigneeNo,ShipperContractCode,ConsigneeContractCode,SignedQuantity,RcvQtyCount) VALUES (@p0,'2023-01-05',@p1,@p2,'X1',@p3,@p4,'SC','CC',10,4)",
                    "LS" & t, "SH" & t, "NB" & t, s.CustA, s.CustB)
        ' A owns the TMS and inbound orders, B the outbound and forwarding ones; the TMS order is
        ' inserted first.
        s.Tms = Order(o, s, 182, s.CustA, "T")
        s.WmsIn = Order(o, s, 200, s.CustA, "I")
        s.WmsOut = Order(o, s, 250, s.CustB, "O")
        s.Fms = Order(o, s, 10, s.CustB, "F")
        ' Only the forwarding order is set finished, and it alone is linked to the OMS order.
        o.DB_Exec("UPDATE SvcOrderBill SET OMSLSOrderID=@p0, OverFlag=1 WHERE OrderBillID=@p1", s.Oms, s.Fms)
        ' TMS: one cargo line carried on two cars (the second the newest), a picture and a file that is no picture
        Dim lCargo As Integer = NewID(o, "INSERT INTO TrkCargoItem (OrderBillID,TrkCargoNo,CargoItemQty,CargoItemWT,CargoItemVol,CargoItemStyleNo,CargoItemCodeNo) VALUES (@p0,@p1,2,20,0.2,'ST1','CD1')", s.Tms, "M" & t)
        ' The first car is made one hour after the seeded base time and the second two hours
        ' after; each trip carries 1 unit, 10 weight and 0.1 volume of the single cargo line.
        For i As Integer = 1 To 2
            Dim lCar As Integer = NewID(o, "INSERT INTO TrkCarBill (CarCode,MakingDate) VALUES (@p0,'2023-01-05' + INTERVAL @p1 HOUR)", If(i = 1, "沪A1", "沪B2") & t, i)
            Dim lTrans As Integer = NewID(o, "INSERT INTO TrkTransBill (TrkCarBillID,OrderBillID) VALUES (@p0,@p1)", lCar, s.Tms)
            NewID(o, "INSERT INTO TrkTransItem (TrkTransBillID,TrkCargoItemID,TransItemQty,TransItemWT,TransItemVol) VALUES (@p0,@p1,1,10,0.1)", lTrans, lCargo)
        Next
        ' Both files share one stored path; only the .jpg is expected back as a picture.
        o.DB_Exec("INSERT INTO SvcOrderPic (OrderBillID,PicFileName,PicPath,PicFromType) VALUES (@p0,'a.jpg',@p1,3),(@p0,'b.txt',@p1,3)", s.Tms, "\2023\a.jpg")
        ' inbound: pre-items (one name twice), an inbound of two lines on a pallet, no vendor
        o.DB_Exec("INSERT INTO WMSInPreItem (OrderBillID,InPreItemCargoName) VALUES (@p0,'bolt'),(@p0,'nut'),(@p0,'bolt')", s.WmsIn)
        ' The inbound is confirmed with quantity 10, and its CustomerCode PO plus T is the value
        ' WmsStockWarehouse filters on as PoCode.
        Dim lIn As Integer = NewID(o, "INSERT INTO WMSInMain (OrderBillID,InMainFlowNo,InMainDate,InCustomerNo,WareHouseNo,InvoiceCode,CustomerCode,InMainQty,InMainCarNum,ConfirmFlag,WMSInnerType) VALUES (@p0,@p1,'2023-01-06',@p2,@p3,@p4,@p5,10,'沪D1',1,10)",
                                 s.WmsIn, "IN" & t, s.CustA, s.WH, "INV" & t, "PO" & t)
        ' Two lines of one material, alike but for styles S1/S2 and Match3 values C1/C2; the id
        ' NewID returns becomes the pallet detail's InItemID.
        Dim lItem As Integer = NewID(o, "INSERT INTO WMSInItem (InMainID,InItemCargoNo,InItemCargoName,InItemStyleNo,InItemMatch1No,InItemMatch3No,InItemMatch5No,PackageNo,InQtyPerPackage) VALUES (@p0,@p1,'bolt','S1','L1','C1',@p1,@p1,5),(@p0,@p1,'bolt','S2','L1','C2',@p1,@p1,5)", lIn, "M" & t)
        Dim lPallet As Integer = NewID(o, "INSERT INTO WMSPallet (LocationNo) VALUES ('L-01')")
        ' One pallet detail with 12 in, 2 out and 4 allocated; with 5 per package these are the
        ' source of the stock figures WMSStockOrder and WMSStockWarehouse are expected to return.
        o.DB_Exec("INSERT INTO WMSPalletDtl (PalletID,InItemID,PalletInCount,OutPcsQty,AllocateQty) VALUES (@p0,@p1,12,2,4)", lPallet, lItem)
        ' outbound: a notice not yet out (OutMainID<0) of one item, and the transfer of it from A to B
        Dim lPre As Integer = NewID(o, "INSERT INTO WMSOutPreMain (OrderBillID,OutMainID,WareHouseNo,PreOutCustomerNo,OutPreMainCarNum,OutPreMainCarType,OutPreMainQuantity,OutPreMainFlowNo,OutPreMainDate,BuyAgentName,PreSendAddr) VALUES (@p0,-1,@p1,@p2,@p3,1,3,@p4,'2023-01-07','代理','送货地址')",
                                  s.WmsOut, s.WH, s.CustB, "沪C" & t, "PRE" & t)
        ' One pre-item of nut, 1 package of 3 pieces, and a checked sale moving it from A to B out
        ' of the warehouse, tied to the notice by OutPreMainID.
        o.DB_Exec("INSERT INTO WMSOutPreItem (OrderBillID,OutPreMainID,OutPreItemCargoNo,OutPreItemCargoName,OutPreItemStyleNo,OutPreItemMatch1No,OutPreItemMatch3No,OutPreItemMatch5No,OutPreItemMatch4No,OutPrePackageQty,OutPreItemQty) VALUES (@p1,@p0,@p2,'nut','S9','L9','C9',@p2,'B4',1,3);" &
                  "INSERT INTO WMSOPOutSale (OutSaleCode,CheckFlag,CustomerFromNo,CustomerToNo,WareHouseFromNo,OutSaleDate,CustomerFromCode,CustomerToCode,OutPreMainID) VALUES (@p3,1,@p4,@p5,@p6,'2023-01-09','FC','TC',@p0)",
                  lPre, s.WmsOut, "M" & t, "SALE" & t, s.CustA, s.CustB, s.WH)
        Return s
    End Function

    ''' <summary>A JSON object of the pairs key, value, ...</summary>
    Private Shared Function J(ByVal ParamArray kv() As Object) As String
        ' Arguments alternate key and value, so an odd count makes kv(i + 1) run past the end and
        ' throw; JToken.FromObject keeps numbers as numbers, so page 2 goes as 2, not "2".
        Dim oJs As New Newtonsoft.Json.Linq.JObject
        For i As Integer = 0 To kv.Length - 1 Step 2
            oJs(CStr(kv(i))) = Newtonsoft.Json.Linq.JToken.FromObject(kv(i + 1))
        Next
        Return oJs.ToString()
    End Function

    ''' <summary>RetData of a successful list or item reply.</summary>
    Private Shared Function Data(ByVal r As EDIResult) As Newtonsoft.Json.Linq.JToken
        ' The server's error text becomes the assertion message, so a refused call shows why.
        Assert.True(r.OK, r.ErrorMessage)
        Return Newtonsoft.Json.Linq.JObject.Parse(r.DataContent)("RetData")
    End Function

    <Fact>
    Public Sub GetMonitorListsTheCustomersOfTheUser()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' OpenID as MainKey with an empty JSON body.
        Dim d = Data(Exec(o, "API.GetMonitor", "{}", strMainKey:=s.OpenID))
        ' Both associated customers come back, A before B.
        Assert.Equal({s.CustA, s.CustB}, d.Select(Function(r) CStr(r("ObjectNo"))))
        ' The OpenID can also come in the body; the name given lacks the suffix T, so a partial
        ' name must match B alone.
        Assert.Equal(s.CustB, CStr(Data(Exec(o, "API.GetMonitor", J("OpenID", s.OpenID, "CustomerName", "乙客户"))).Single()("ObjectNo")))
        ' With one per page, page 2 holds the second customer, so pages count from 1.
        Assert.Equal(s.CustB, CStr(Data(Exec(o, "API.GetMonitor", J("page", 2, "pageSize", 1), strMainKey:=s.OpenID)).Single()("ObjectNo")))
    End Sub

    <Fact>
    Public Sub GetMonitorObjectListsTheOrdersOfOneCustomer()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' FlowNo chooses the customer; exactly A's two orders must come back.
        Dim d = Data(Exec(o, "API.GetMonitorObject", "{}", strMainKey:=s.OpenID, strFlowNo:=s.CustA))
        ' The inbound order comes before the TMS order although it was inserted later.
        Assert.Equal({s.WmsIn, s.Tms}, d.Select(Function(r) CInt(r("OrderBillID"))))
        ' MakingDate comes back as a date only, without the seeded time.
        Assert.Equal("2023-01-05", CStr(d(0)("MakingDate")))
        Assert.Equal("已收货", CStr(d(0)("status")))
        ' An OBLInnerType of "182", sent as text, narrows the list to the TMS order.
        Dim r182 = Data(Exec(o, "API.GetMonitorObject", J("OBLInnerType", "182"), strMainKey:=s.OpenID, strFlowNo:=s.CustA)).Single()
        Assert.Equal("TOB" & s.T, CStr(r182("OrderBillCode")))
        ' pageSize 1 limits the reply to one row.
        Assert.Single(Data(Exec(o, "API.GetMonitorObject", J("page", 1, "pageSize", 1), strMainKey:=s.OpenID, strFlowNo:=s.CustA)))
        ' A FlowNo naming the warehouse, which is no customer of the user, gives an empty list
        ' rather than an error.
        Assert.Empty(Data(Exec(o, "API.GetMonitorObject", "{}", strMainKey:=s.OpenID, strFlowNo:=s.WH)))
    End Sub

    <Fact>
    Public Sub OmsListsTheOrdersWithTheirNames()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' The OMSLSOrder insert sets no OverFlag; OverFlag 1 still matches, and the finished order
        ' the seed links to this OMS order is the forwarding one.
        Dim r = Data(Exec(o, "API.OMS", J("LSOrderCode", "LS" & s.T, "OverFlag", "1"), strMainKey:=s.OpenID)).Single()
        ' Customer and consignee names come from MTObject, the port names from MTSite, not MTCity.
        Assert.Equal({"甲客户" & s.T, "乙客户" & s.T, "上海站", "宁波站"}, {CStr(r("CustomerName")), CStr(r("ConsigneeName")), CStr(r("DepPortName")), CStr(r("ToStandingName"))})
        ' With OverFlag 0 the same order is filtered out.
        Assert.Empty(Data(Exec(o, "API.OMS", J("LSOrderCode", "LS" & s.T, "OverFlag", "0"), strMainKey:=s.OpenID)))
        Assert.Single(Data(Exec(o, "API.OMS", J("page", 1, "pageSize", 1), strMainKey:=s.OpenID)))
    End Sub

    <Fact>
    Public Sub OmsItemReturnsTheOrderWithItsWeight()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' The OMS order id goes as FlowNo with an empty body.
        Dim r = Data(Exec(o, "API.OMSItem", "", strMainKey:=s.OpenID, strFlowNo:=CStr(s.Oms)))
        ' The expected Qty of 6 goes with the seeded 10 signed and 4 received; weight 100.5 is the
        ' WeightCount Order wrote for the linked forwarding order.
        Assert.Equal({"LS" & s.T, "1", "6", "100.5"}, {CStr(r("LSOrderCode")), CStr(r("OverFlag")), CStr(r("Qty")), CStr(r("weight"))})
    End Sub

    <Fact>
    Public Sub FmsListsTheForwardingOrders()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' FMSCode is compared with SubOrderBillCode, so FSUB plus T picks the forwarding order.
        Dim r = Data(Exec(o, "API.FMS", J("OpenID", s.OpenID, "FMSCode", "FSUB" & s.T))).Single()
        ' BLCode is the seeded DRCode, and the city names come from MTCity, unlike the site names
        ' OMS returns.
        Assert.Equal({CStr(s.Fms), "FBL" & s.T, "乙客户" & s.T, "上海", "宁波", "2023-01-08"}, {CStr(r("OrderBillID")), CStr(r("BLCode")), CStr(r("CustomerName")), CStr(r("LoadCityName")), CStr(r("DestCityName")), CStr(r("ShippingDate"))})
        ' The TMS order's code finds nothing, so the list holds forwarding orders only.
        Assert.Empty(Data(Exec(o, "API.FMS", J("OpenID", s.OpenID, "OrderBillCode", "TOB" & s.T))))
        Assert.Single(Data(Exec(o, "API.FMS", J("OpenID", s.OpenID, "page", 1, "pageSize", 1))))
    End Sub

    <Fact>
    Public Sub FmsItemReturnsOneOrder()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        Dim r = Data(Exec(o, "API.FMSItem", "", strMainKey:=s.OpenID, strFlowNo:=CStr(s.Fms)))
        ' CustomCode is the DocGetContactor written into SvcOrderCustom.
        Assert.Equal({"FOB" & s.T, "FCUS" & s.T, "1"}, {CStr(r("OrderBillCode")), CStr(r("CustomCode")), CStr(r("OverFlag"))})
        ' The TMS order id gets a not-found failure, so FMSItem serves forwarding orders only.
        Dim rNone As EDIResult = Exec(o, "API.FMSItem", "", strMainKey:=s.OpenID, strFlowNo:=CStr(s.Tms))
        Assert.Equal({"False", "未查询到数据！"}, {CStr(rNone.OK), rNone.ErrorMessage})
    End Sub

    <Fact>
    Public Sub TmsOrderListsOrdersWithTheirLatestCarAlsoFilteredByCar()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        Dim r = Data(Exec(o, "API.TMSOrder", J("OpenID", s.OpenID, "OrderBillCode", "TOB" & s.T))).Single()
        ' CarCode is the car made two hours after the base time rather than the one made one hour
        ' after.
        Assert.Equal({"沪B2" & s.T, "2", "已收货"}, {CStr(r("CarCode")), CStr(CDec(r("sumqty"))), CStr(r("status"))})
        ' The older car's code still finds the order, so the car filter looks at every car that
        ' carried it.
        Assert.Equal(s.Tms, CInt(Data(Exec(o, "API.TMSOrder", J("OpenID", s.OpenID, "CarCode", "沪A1" & s.T))).Single()("OrderBillID")))
        Assert.Single(Data(Exec(o, "API.TMSOrder", J("OpenID", s.OpenID, "page", 1, "pageSize", 1))))
    End Sub

    <Fact>
    Public Sub TmsOrderItemReturnsPicturesAndCargoAndSaysWhenNotFound()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        Dim r = Data(Exec(o, "API.TMSOrderItem", "", strMainKey:=s.OpenID, strFlowNo:=CStr(s.Tms)))
        ' Backslashes of the stored path become slashes under an upload prefix, and b.txt is
        ' dropped, leaving one picture.
        Assert.Equal("http://uploads.example/UploadFiels/FMSB/2023/a.jpg", CStr(r("OrderPic").Single()("PicPath")))
        Dim c = r("OrderCargoItem").Single()
        ' CarCode joins both cars with a slash; transnum sums the two trips, 1+1 units, 10+10
        ' weight and 0.1+0.1 volume, giving 2/20/0.2; ItemSum is the cargo line's own 2, 20 and
        ' 0.2 with four decimals.
        Assert.Equal({"螺丝", "沪A1" & s.T & "/沪B2" & s.T, "2/20/0.2", "2.0000/20.0000/0.2000", "发货人"}, {CStr(c("MaterialNameC")), CStr(c("CarCode")), CStr(c("transnum")), CStr(c("ItemSum")), CStr(c("ItemShipper"))})
        ' The forwarding order id has no TMS data, so the call fails and DataContent is empty
        ' text.
        Dim rNone As EDIResult = Exec(o, "API.TMSOrderItem", "", strMainKey:=s.OpenID, strFlowNo:=CStr(s.Fms))
        Assert.Equal({"False", "未查询到数据！", ""}, {CStr(rNone.OK), rNone.ErrorMessage, rNone.DataContent})
    End Sub

    <Fact>
    Public Sub TmsOrderPickListsTheWarehouseOfTheCar()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' The car number on the outbound notice leads to the notice's warehouse.
        Dim r = Data(Exec(o, "API.TMSOrderPick", J("OpenID", s.OpenID, "CarCode", "沪C" & s.T))).Single()
        ' Address comes from the warehouse MTObject, contact name and phone from its MTContact
        ' row.
        Assert.Equal({"仓库路1号", "张三", "021-1"}, {CStr(r("Address")), CStr(r("ContactNameC")), CStr(r("Tel1"))})
        ' without a valid contact the warehouse is still listed (old outer join: the condition limits the join only)
        o.DB_Exec("UPDATE MTContact SET ValidFlag=0 WHERE ObjectNo=@p0", s.WH)
        Assert.Equal("仓库路1号", CStr(Data(Exec(o, "API.TMSOrderPick", J("OpenID", s.OpenID, "CarCode", "沪C" & s.T))).Single()("Address")))
        ' a body cut short is refused with the reason
        Dim rCut As EDIResult = Exec(o, "API.TMSOrderPick", "{""OpenID"":")
        Assert.False(rCut.OK)
        ' Only the fixed text naming the job is checked; the parser's reason after it is not.
        Assert.StartsWith("接口API.TMSOrderPick数据异常！", rCut.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WmsInStockListsInboundOrders()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' CustomerName is A's full name; an InStockStatus of "0" must still include this confirmed
        ' inbound.
        Dim r = Data(Exec(o, "API.WMSInStock", J("OpenID", s.OpenID, "CustomerName", "甲客户" & s.T, "InStockStatus", "0"))).Single()
        ' Three pre-items with bolt twice come back as distinct names joined by a comma; TruckCode
        ' is the ICAR code Order wrote, and WareHouseNameC must carry the warehouse's CheckCode,
        ' not its ObjectNameC.
        Assert.Equal({CStr(s.WmsIn), "bolt,nut", "2023-01-05", "ICAR" & s.T, "WH" & s.T}, {CStr(r("OrderBillID")), CStr(r("InPreItemCargoName")), CStr(r("MakingDate")), CStr(r("TruckCode")), CStr(r("WareHouseNameC"))})
        ' A cargo name found among the pre-items and PoCode matching the order's CustomerCode IPO
        ' plus T both narrow the list to this order.
        Assert.Single(Data(Exec(o, "API.WMSInStock", J("OpenID", s.OpenID, "CargoItemName", "nut", "PoCode", "IPO" & s.T))))
        Assert.Single(Data(Exec(o, "API.WMSInStock", J("OpenID", s.OpenID, "page", 1, "pageSize", 1))))
    End Sub

    <Fact>
    Public Sub WmsInStockItemReturnsTheInboundLinesEachFieldOnce()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        Dim oResult As EDIResult = Exec(o, "API.WMSInStockItem", "", strMainKey:=s.OpenID, strFlowNo:=CStr(s.WmsIn))
        Dim l = Data(oResult)("OrderItem")
        ' One entry per inbound line.
        Assert.Equal(2, l.Count())
        ' Each entry joins the distinct values of both lines: styles S1,S2, Match1 L1 once, Match3
        ' C1,C2; InItemNote comes back as empty text.
        Assert.Equal({"S1,S2", "L1", "C1,C2", "甲客户" & s.T, ""}, {CStr(l(0)("StyleNo")), CStr(l(0)("Math1No")), CStr(l(0)("Math3No")), CStr(l(0)("ObjectNameC")), CStr(l(0)("InItemNote"))})
        ' InMainQty occurs exactly twice in the raw JSON, once per entry, so no field is repeated
        ' within an entry.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(oResult.DataContent, """InMainQty""").Count)
    End Sub

    <Fact>
    Public Sub WmsOutStockListsOutboundOrders()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' CustomerName picks B and CargoItemName the nut line.
        Dim r = Data(Exec(o, "API.WMSOutStock", J("OpenID", s.OpenID, "CustomerName", "乙客户" & s.T, "CargoItemName", "nut"))).Single()
        ' TruckCode is the OCAR code from the outbound order's SvcOrderTruck row.
        Assert.Equal({CStr(s.WmsOut), "OOB" & s.T, "nut", "OCAR" & s.T}, {CStr(r("OrderBillID")), CStr(r("OrderBillCode")), CStr(r("OutPreItemCargoName")), CStr(r("TruckCode"))})
        Assert.Single(Data(Exec(o, "API.WMSOutStock", J("OpenID", s.OpenID, "page", 1, "pageSize", 1))))
    End Sub

    <Fact>
    Public Sub WmsOutStockItemReturnsTheNotices()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        Dim r = Data(Exec(o, "API.WMSOutStockItem", "", strMainKey:=s.OpenID, strFlowNo:=CStr(s.WmsOut)))("OrderItem").Single()
        ' Car type 1 comes back as a text name, and Math3No is the pre-item's Match3 value.
        Assert.Equal({"乙客户" & s.T, "S9", "C9", "厢式货车", "沪C" & s.T}, {CStr(r("ObjectNameC")), CStr(r("StyleNo")), CStr(r("Math3No")), CStr(r("OutPreMainCarType")), CStr(r("OutPreMainCarNum"))})
    End Sub

    <Fact>
    Public Sub WmsOrderPicReturnsThePictureUrls()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' Only FlowNo is sent, with no OpenID.
        Dim r = Data(Exec(o, "API.WMSOrderPic", "", strFlowNo:=CStr(s.Tms))).Single()
        ' b.txt is dropped, and the URL prefix differs from the one TMSOrderItem uses.
        Assert.Equal({"a.jpg", "http://127.0.0.1/UploadFiles/2023/a.jpg"}, {CStr(r("PicFileName")), CStr(r("PicPath"))})
    End Sub

    <Fact>
    Public Sub WmsStockOrderListsTheStockOfEachInboundLine()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        Dim r = Data(Exec(o, "API.WMSStockOrder", J("OpenID", s.OpenID, "CustomerName", "甲客户" & s.T))).Single()
        ' CheckCode is the warehouse's; material, country and package names come from the shared M
        ' key, and the quantities from the one pallet line of 12 in, 2 out and 4 allocated at 5
        ' per package.
        Assert.Equal({"WH" & s.T, "螺丝", "中国", "箱", "2", "10", "2", "8", "2"}, {CStr(r("CheckCode")), CStr(r("MaterialNameC")), CStr(r("CountryNameC")), CStr(r("PackageNameC")),
                     CStr(CDec(r("StockQty"))), CStr(CDec(r("Stockweight"))), CStr(CDec(r("BeOutQty"))), CStr(CDec(r("EquippedWeight"))), CStr(CDec(r("EquippedQty")))})
        Assert.Single(Data(Exec(o, "API.WMSStockOrder", J("OpenID", s.OpenID, "page", 1, "pageSize", 1))))
    End Sub

    <Fact>
    Public Sub WmsStockWarehouseListsTheStockByStyle()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' The warehouse is matched by its ObjectNameC and PoCode by the inbound's CustomerCode PO
        ' plus T.
        Dim r = Data(Exec(o, "API.WMSStockWarehouse", J("OpenID", s.OpenID, "WareHouse", "仓库" & s.T, "PoCode", "PO" & s.T))).Single()
        ' One row, with style S1, is expected.
        Assert.Equal({"S1", "2", "10", "8"}, {CStr(r("InItemStyleNo")), CStr(CDec(r("StockQty"))), CStr(CDec(r("StockWeight"))), CStr(CDec(r("EquippedWeight")))})
        Assert.Single(Data(Exec(o, "API.WMSStockWarehouse", J("OpenID", s.OpenID, "page", 1, "pageSize", 1))))
    End Sub

    <Fact>
    Public Sub WmsGoodsTransferListsTheTransferLines()
        Dim o As SysServer = Server(), s As Seeded = Seed(o)
        ' OriginalShipper names A, the customer the goods leave; the start date equals the sale's
        ' date, so that day counts as in range.
        Dim r = Data(Exec(o, "API.WMSGoodsTransfer", J("OpenID", s.OpenID, "OriginalShipper", "甲客户" & s.T, "StartTransferDate", "2023-01-09"))).Single()
        ' CustomerToName is B's name, and Match4 is the pre-item's B4.
        Assert.Equal({"SALE" & s.T, "乙客户" & s.T, "螺丝", "中国", "B4"}, {CStr(r("OutSaleCode")), CStr(r("CustomerToName")), CStr(r("MaterialNameC")), CStr(r("CountryNameC")), CStr(r("OutPreItemMatch4No"))})
        ' a second line of the same transfer is a row of its own
        o.DB_Exec("INSERT INTO WMSOutPreItem (OrderBillID,OutPreMainID,OutPreItemCargoNo,OutPreItemCargoName) SELECT OrderBillID,OutPreMainID,OutPreItemCargoNo,'washer' FROM WMSOutPreItem WHERE OrderBillID=@p0", s.WmsOut)
        ' The copied washer line makes a second row for the same sale.
        Assert.Equal(2, Data(Exec(o, "API.WMSGoodsTransfer", J("OpenID", s.OpenID, "OriginalShipper", "甲客户" & s.T, "StartTransferDate", "2023-01-09"))).Count())
        Assert.Single(Data(Exec(o, "API.WMSGoodsTransfer", J("OpenID", s.OpenID, "page", 1, "pageSize", 1))))
    End Sub

    <Fact>
    Public Sub UnknownOpenIDIsRefused()
        ' No MP_User row has this OpenID.
        Dim oResult As EDIResult = Exec(Server(), "API.GetMonitor", "{}", strMainKey:="no-such-openid")
        Assert.False(oResult.OK)
        Assert.Equal("获取OpenID数据错误。未查询到用户信息！", oResult.ErrorMessage)
        ' The refused reply still echoes the MainKey that was sent.
        Assert.Equal("no-such-openid", oResult.MainKey)
        ' the WMS lists refuse a request that leaves the OpenID out the same way
        For Each strMethod As String In {"API.WMSInStock", "API.WMSOutStock", "API.WMSStockOrder", "API.WMSStockWarehouse", "API.WMSGoodsTransfer"}
            ' The body carries no OpenID and no MainKey is given.
            oResult = Exec(Server(), strMethod, "{""page"":1}")
            Assert.False(oResult.OK, strMethod)
            Assert.Equal("获取OpenID数据错误。未查询到用户信息！", oResult.ErrorMessage)
        Next
    End Sub
End Class
