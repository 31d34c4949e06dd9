''' <summary>
''' TMS exchange between AWCargoWebHS and AWCargoWebZT. The push/receive pairs run on two
''' example hosts, HS on 8660 and ZT on 8661, where the SysEDIOpMTType rows of seed_tms_exchange.sql post.
''' </summary>
Public Class TmsExchangeTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own 8 hex characters for
    ''' codes and its own pair of services.
    ''' </summary>
    Private ReadOnly u As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly dbHS As SysServer = Server(HS)
    Private ReadOnly dbZT As SysServer = Server(ZT)

    ''' <summary>Inserts a row (column, value, column, value ...) and returns its id.</summary>
    Private Shared Function Ins(ByVal o As SysServer, ByVal strTable As String, ByVal ParamArray kv() As Object) As Integer
        ' kv alternates names and values: even positions are column names and odd ones their
        ' values. For ("A",1,"B","x") this builds INSERT INTO T (A,B) VALUES (@p0,@p1) with values
        ' {1,"x"}; with an odd count, the last name is dropped.
        Dim names = Enumerable.Range(0, kv.Length \ 2).Select(Function(i) CStr(kv(2 * i)))
        o.DB_Exec("INSERT INTO " & strTable & " (" & String.Join(",", names) & ") VALUES (" &
                  String.Join(",", names.Select(Function(n, i) "@p" & i)) & ")", Enumerable.Range(0, kv.Length \ 2).Select(Function(i) kv(2 * i + 1)).ToArray())
        ' Returns the id of the last auto insert, read through the same service.
        Return CInt(o.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
    End Function

    ''' <summary>The newest history row of method type lIdx.</summary>
    Private Shared Function His(ByVal o As SysServer, ByVal lIdx As Integer) As DataRow
        ' Filtering on EDIType lets a test tell the send side and the receive side of one exchange
        ' apart.
        Return o.DB_Query("SELECT * FROM SysEDIOpHis h JOIN SysEDIOpMain m ON h.EDIOpMainID=m.EDIOpMainID WHERE m.EDIType=@p0 ORDER BY h.EDIOpHisID DESC LIMIT 1", lIdx).Rows(0)
    End Function

    Private Shared Sub WithHosts(ByVal a As Action)
        ' HS listens on 8660 and ZT on 8661. A push posted to one is delivered to the other, so
        ' both run for as long as the action needs them.
        Dim oHS As New Host.EDIHost(HS, 8660), oZT As New Host.EDIHost(ZT, 8661)
        oHS.Start() : oZT.Start()
        Try
            a()
        Finally
            ' Stopped in Finally so the fixed ports are free for the next test, even when the
            ' action throws.
            oHS.Stop() : oZT.Stop()
        End Try
    End Sub

    ''' <summary>A ZT order "ZT&lt;u&gt;" for customer 0791 and its import on HS (SubOrderBillCode = the ZT code); returns {dbZT id, dbHS id}.
    ''' The HS order has the id of another ZT order, "X&lt;u&gt;" of status 2, so a HS id taken for a ZT one shows.</summary>
    Private Function SeedOrders(Optional ByVal lStatus As Integer = 1, Optional ByVal bHS As Boolean = True) As Integer()
        ' One past the highest order id in either database, so the same id is free on both ZT and
        ' HS.
        Dim lX As Integer = CInt(Value(dbZT, "SELECT GREATEST(IFNULL(MAX(OrderBillID),0),(SELECT IFNULL(MAX(OrderBillID),0) FROM AWCargoWebHS.SvcOrderBill))+1 FROM SvcOrderBill"))
        ' The ZT order X<u> takes lX. Code that looked up ZT rows with the HS id would land on
        ' X<u>, and the tests check that it keeps status 2.
        Ins(dbZT, "SvcOrderBill", "OrderBillID", lX, "OrderBillCode", "X" & u, "StatusOrderBillType", 2)
        ' The ZT order under test gets a plain auto id, separate from lX.
        Dim lZT As Integer = Ins(dbZT, "SvcOrderBill", "OrderBillCode", "ZT" & u, "StatusOrderBillType", lStatus)
        ' ZT customer rows share the id of their order.
        Ins(dbZT, "SvcOrderCustomer", "OrderCustomerID", lZT, "CustomerNo", "0791", "SubCustomerNo", "0791")
        ' Without HS rows, the result holds only the ZT id, for tests where HS must create its
        ' copy itself.
        If Not bHS Then Return {lZT}
        ' The HS copy links back to ZT through SubOrderBillCode and has status 3.
        Ins(dbHS, "SvcOrderBill", "OrderBillID", lX, "OrderBillCode", "HS" & u, "SubOrderBillCode", "ZT" & u, "StatusOrderBillType", 3)
        Ins(dbHS, "SvcOrderCustomer", "OrderCustomerID", lX, "CustomerNo", "0791")
        Return {lZT, lX}
    End Function

    ''' <summary>SeedOrders, a cargo line on both, a HS car bill "CB&lt;u&gt;" loading 2 / 20 / 1 of it, ZT stock of 50 to load from; returns the HS car bill id.</summary>
    Private Function SeedCarBill(ByVal ids() As Integer) As Integer
        ' The HS cargo line has the same name and style S1 as the ZT line below, and the receive
        ' test's JSON quotes the same pair.
        Dim lHSCargo As Integer = Ins(dbHS, "TrkCargoItem", "OrderBillID", ids(1), "TrkCargoName", "货" & u, "CargoItemStyleNo", "S1")
        ' The HS car bill carries the fields that the ZT copy is later checked for.
        Dim lCar As Integer = Ins(dbHS, "TrkCarBill", "CarBillFlowNo", "CB" & u, "CarBillStatus", 1, "CarCode", "浙B" & u, "CostFeeGrpNo", "F-01", "LocLoadNo", "NB", "LocDestNo", "SH", "CarBillLinerNo", "L-01")
        Dim lTrans As Integer = Ins(dbHS, "TrkTransBill", "TrkCarBillID", lCar, "OrderBillID", ids(1))
        ' The load itself: qty 2, weight 20, volume 1.
        Ins(dbHS, "TrkTransItem", "TrkTransBillID", lTrans, "TrkCargoItemID", lHSCargo, "TransItemQty", 2, "TransItemWT", 20, "TransItemVol", 1)
        Dim lZTCargo As Integer = Ins(dbZT, "TrkCargoItem", "OrderBillID", ids(0), "TrkCargoName", "货" & u, "CargoItemStyleNo", "S1")
        ' ZT stock at WH-HS of 5 pieces and 50 weight, to load from.
        Dim lStock As Integer = Ins(dbZT, "TrkStock", "OrderBillID", ids(0), "StockSiteNo", "WH-HS")
        Ins(dbZT, "TrkStockItem", "TrkStockID", lStock, "TrkCargoItemID", lZTCargo, "StockItemInQty", 5, "StockItemInWT", 50)
        ' Only the HS car bill id is returned; the tests find the ZT rows later by code.
        Return lCar
    End Function

    <Fact>
    Public Sub OrderBillPushIsImportedOnHS()
        ' Only a ZT order with status 1, so the push may go and HS must create its own copy.
        Dim ids() As Integer = SeedOrders(1, False)
        Ins(dbZT, "SvcOrderShipper", "OrderShipperID", ids(0), "ShipperPersonNo", "示例发货人", "Shipper", "发货地址" & u)
        For Each o As SysServer In {dbZT, dbHS}
            ' The material exists on both sides with the same number and barcode.
            Ins(o, "MTMaterial", "MaterialNo", "M" & u, "MaterialBarCode", "BC" & u, "MaterialNameC", "物料" & u)
        Next
        Ins(dbZT, "TrkCargoItem", "OrderBillID", ids(0), "TrkCargoNo", "M" & u, "CargoItemQty", 3, "CargoItemWT", 30, "MaterialNumbers", "MN" & u)
        Dim strReply As String = Nothing
        ' Posted to ZT, which pushes to HS; the reply reports the push's result.
        WithHosts(Sub() strReply = Post(8661, "method=TMS.OrderBill&keyid=" & ids(0), ""))
        Assert.Contains("""RetStatus"":""1""", strReply)
        ' HS finds its copy by SubOrderBillCode, which holds the ZT code.
        Dim lHS As Integer = CInt(Value(dbHS, "SELECT OrderBillID FROM SvcOrderBill WHERE SubOrderBillCode=@p0", "ZT" & u))
        ' HS numbers the copy itself, with the prefix OB.
        Assert.Equal("OB", CStr(Value(dbHS, "SELECT OrderBillCode FROM SvcOrderBill WHERE OrderBillID=@p0", lHS)).Substring(0, 2))
        Assert.Equal("0791", Value(dbHS, "SELECT CustomerNo FROM SvcOrderCustomer WHERE OrderCustomerID=@p0", lHS))
        ' ShipperNo S-01 and SubDepNo D-SL do not come from the ZT rows seeded here.
        Assert.Equal("S-01", Value(dbHS, "SELECT ShipperNo FROM SvcOrderShipper WHERE OrderShipperID=@p0", lHS))
        Assert.Equal("D-SL", Value(dbHS, "SELECT SubDepNo FROM SvcOrderBill WHERE OrderBillID=@p0", lHS))
        ' The values are compared as text, so the weight shows four decimals: "30.0000".
        Assert.Equal({"30.0000", "MN" & u}, dbHS.DB_Query("SELECT CargoItemWT,MaterialNumbers FROM TrkCargoItem WHERE OrderBillID=@p0 AND TrkCargoNo=@p1", lHS, "M" & u).Rows(0).ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal(1, Value(dbHS, "SELECT OrderNode1Flag FROM SvcOrderNode WHERE OrderBillID=@p0", lHS))
        ' Type 302 on HS is the receive.
        Assert.Equal(1, His(dbHS, 302)("HisResult"))
        Dim drPush As DataRow = His(dbZT, 301)
        ' The ZT push, type 301, keeps the ZT code as MainKey and the target URL in its note.
        Assert.Equal({"1", "ZT" & u, "URL:http://127.0.0.1:8660/"}, {CStr(drPush("HisResult")), drPush("MainKey"), drPush("HisNote")})
        Assert.Contains("导入数据成功", CStr(drPush("HisResultData")))
        ' After the push, the ZT order gets SingleType 1 and a log row of type 182.
        Assert.Equal(1, Value(dbZT, "SELECT SingleType FROM SvcOrderBill WHERE OrderBillID=@p0", ids(0)))
        Assert.Equal("订单已推送至示例承运集团！", Value(dbZT, "SELECT OperateNote FROM SysAccLog WHERE OrderBillID=@p0 AND AccLogType=182", ids(0)))
    End Sub

    <Fact>
    Public Sub OrderBillOfStatus0IsNotPushed()
        Dim ids() As Integer = SeedOrders(0, False)
        ' Exec on ZT directly: the status check refuses before any post, so no host has to run.
        Dim oResult As EDIResult = Exec(dbZT, "TMS.OrderBill", strKeyID:=CStr(ids(0)))
        Assert.Equal({"False", "订单不为受理，不允许推送"}, {CStr(oResult.OK), oResult.ErrorMessage})
        ' The refusal is logged against the order id, with result 0.
        Assert.Equal({"0", CStr(ids(0))}, {CStr(His(dbZT, 301)("HisResult")), CStr(His(dbZT, 301)("MainID"))})
    End Sub

    <Fact>
    Public Sub OrderBillReceiveWithoutCustomerIsRefused()
        ' A receive whose customer matches none is refused, and no HS order is created.
        Dim oResult As EDIResult = Exec(dbHS, "TMS.OrderBillReceive", "{""OrderBillCode"":""ZT" & u & """,""CustomerNo"":""无此客户""}")
        Assert.Equal({"False", "没有对应的委托客户！"}, {CStr(oResult.OK), oResult.ErrorMessage})
        Assert.Null(Value(dbHS, "SELECT OrderBillID FROM SvcOrderBill WHERE SubOrderBillCode=@p0", "ZT" & u))
        Assert.Equal(0, His(dbHS, 302)("HisResult"))
    End Sub

    <Fact>
    Public Sub OrderBillReceiveOfAShippedOrderIsRefused()
        ' The JSON line names the material by barcode only.
        Ins(dbHS, "MTMaterial", "MaterialNo", "M" & u, "MaterialBarCode", "BC" & u, "MaterialNameC", "物料" & u)
        Dim strJson As String = "{""OrderBillCode"":""ZT" & u & """,""CustomerNo"":""演示货主集团"",""TrkCargoItem"":[{""MaterialBarCode"":""BC" & u & """,""CargoItemQty"":3}]}"
        ' The first import creates the HS copy.
        Assert.True(Exec(dbHS, "TMS.OrderBillReceive", strJson).OK)
        Dim lHS As Integer = CInt(Value(dbHS, "SELECT OrderBillID FROM SvcOrderBill WHERE SubOrderBillCode=@p0", "ZT" & u))
        ' once a line has been shipped from, the order is not imported again and keeps its lines
        dbHS.DB_Exec("UPDATE TrkCargoItem SET CargoItemGetQty=1 WHERE OrderBillID=@p0", lHS)
        ' A second import of the same code is now refused.
        Assert.False(Exec(dbHS, "TMS.OrderBillReceive", strJson).OK)
        ' The HS order still has exactly one line, with its shipped quantity, so the refused
        ' import neither removed nor re-added lines.
        Assert.Equal({"1.0000"}, dbHS.DB_Query("SELECT CargoItemGetQty FROM TrkCargoItem WHERE OrderBillID=@p0", lHS).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub CarBillPushIsLoadedOnZT()
        Dim ids() As Integer = SeedOrders()
        Dim lCar As Integer = SeedCarBill(ids)
        ' the first ZT car bill without a CarBillCode keeps its node and trace
        Dim lKeep As Integer = CInt(If(Value(dbZT, "SELECT TrkCarBillID FROM TrkCarBill WHERE CarBillCode='' ORDER BY TrkCarBillID LIMIT 1"), Ins(dbZT, "TrkCarBill", "CarBillStatus", 1)))
        Ins(dbZT, "TrkTrace", "TrkCarBillID", lKeep, "TraceNote", "留" & u)
        Ins(dbZT, "SvcOrderNode", "TrkCarBillID", lKeep, "OrderNode2PersonNo", "留" & u)
        Dim strReply As String = Nothing
        ' Posted to HS, which pushes the car bill to ZT.
        WithHosts(Sub() strReply = Post(8660, "method=TMS.CarBill&keyid=" & lCar, ""))
        Assert.Contains("""RetStatus"":""1""", strReply)
        ' The ZT copy stores the HS flow number CB<u> as its CarBillCode.
        Dim dr As DataRow = dbZT.DB_Query("SELECT * FROM TrkCarBill WHERE CarBillCode=@p0", "CB" & u).Rows(0)
        ' ZT gives the copy its own flow number starting with CL, which is also the MainKey of the
        ' ZT receive history, type 304.
        Dim strFlowNo As String = CStr(dr("CarBillFlowNo"))
        Assert.Equal({"CL", strFlowNo, "运输单" & strFlowNo & " 装车车操作，数据已推送至远帆"},
                     {Left(strFlowNo, 2), His(dbZT, 304)("MainKey"), Value(dbZT, "SELECT OperateNote FROM SysAccLog WHERE OrderBillID=@p0 AND AccLogType=182", ids(0))})
        ' The blank-code bill seeded above still owns its trace and node, so the new bill did not
        ' take them over.
        Assert.Equal({"留" & u, "留" & u}, {Value(dbZT, "SELECT TraceNote FROM TrkTrace WHERE TrkCarBillID=@p0", lKeep), Value(dbZT, "SELECT OrderNode2PersonNo FROM SvcOrderNode WHERE TrkCarBillID=@p0", lKeep)})
        ' TruckCarrierNo C-YL and DepartmentNo D-YL are set on ZT rather than copied; the other
        ' fields are copied from HS.
        Assert.Equal({"浙B" & u, "C-YL", "D-YL", "F-01", "NB", "SH", "L-01"}, {"CarCode", "TruckCarrierNo", "DepartmentNo", "CostFeeGrpNo", "LocLoadNo", "LocDestNo", "CarBillLinerNo"}.Select(Function(c) CStr(dr(c))))
        ' The load of 20 lands on the ZT order ids(0), not on the HS id lX.
        Assert.Equal(20D, CDec(Value(dbZT, "SELECT TransItemWT FROM TrkTransBill b JOIN TrkTransItem i ON b.TrkTransBillID=i.TrkTransBillID WHERE b.TrkCarBillID=@p0 AND b.OrderBillID=@p1", dr("TrkCarBillID"), ids(0))))
        ' The ZT stock of 50 records 20 weight going out.
        Assert.Equal(20D, CDec(Value(dbZT, "SELECT StockItemOutWT FROM TrkStockItem i JOIN TrkStock s ON i.TrkStockID=s.TrkStockID WHERE s.OrderBillID=@p0", ids(0))))
        Assert.Equal({"1", "导入数据成功！"}, {CStr(His(dbZT, 304)("HisResult")), His(dbZT, 304)("HisMsg")})
        ' HS records its push as type 303 and logs it on the HS order.
        Assert.Equal(1, His(dbHS, 303)("HisResult"))
        Assert.Equal("运输单CB" & u & " 装车操作，数据已推送至示例客户", Value(dbHS, "SELECT OperateNote FROM SysAccLog WHERE OrderBillID=@p0", ids(1)))
    End Sub

    <Fact>
    Public Sub CarBillReceiveReportsALoadingThatFails()
        ' Only the ZT order, its cargo line and its stock of 50 matter here.
        SeedCarBill(SeedOrders())
        ' two loadings of 30 from the ZT stock of 50: the second one fails
        Dim strItem As String = "{""SubOrderBillCode"":""ZT" & u & """,""TrkCargoName"":""货" & u & """,""CargoItemStyleNo"":""S1"",""TransItemQty"":1,""TransItemWT"":30,""TransItemVol"":1}"
        ' Each item loads 30: the first leaves 20 of the 50, so the second cannot load.
        Dim oResult As EDIResult = Exec(dbZT, "TMS.CarBillReceive", "{""CarBillFlowNo"":""CR" & u & """,""TrkTransBillItem"":[" & strItem & "," & strItem & "]}")
        ' The receive fails as a whole, and its history says 0.
        Assert.Equal({"False", "0"}, {CStr(oResult.OK), CStr(His(dbZT, 304)("HisResult"))})
        ' The error message mentions what is left in stock.
        Assert.Contains("left", oResult.ErrorMessage)
    End Sub

    <Fact>
    Public Sub CarBillArrivePushIsBookedOnZT()
        Dim ids() As Integer = SeedOrders()
        Dim lCar As Integer = SeedCarBill(ids)
        Dim strReply As String = Nothing
        ' Both steps need the hosts: the car bill must exist on ZT before its arrival can be
        ' booked there.
        WithHosts(
            Sub()
                ' The first post creates the ZT copy of the car bill.
                Post(8660, "method=TMS.CarBill&keyid=" & lCar, "")
                ' the arrival booked on HS: the loaded item into stock at the ZT warehouse
                dbHS.DB_Exec("UPDATE TrkCarBill SET CarBillStatus=5 WHERE TrkCarBillID=@p0", lCar)
                ' Stock at WH-ZT of qty 2, weight 20 and volume 1, linked below to the loaded
                ' item.
                Dim lStock As Integer = Ins(dbHS, "TrkStock", "OrderBillID", ids(1), "StockSiteNo", "WH-ZT", "StockSiteType", 1)
                Dim lItem As Integer = Ins(dbHS, "TrkStockItem", "TrkStockID", lStock, "StockItemInQty", 2, "StockItemInWT", 20, "StockItemInVol", 1)
                ' The HS trans item of this car bill, found through its trans bill.
                Ins(dbHS, "TrkStockDetail", "TrkStockItemID", lItem, "TrkTransItemID", Value(dbHS, "SELECT TrkTransItemID FROM TrkTransBill b JOIN TrkTransItem i ON b.TrkTransBillID=i.TrkTransBillID WHERE TrkCarBillID=@p0", lCar), "StockDtlInOutType", 0)
                ' The HS order arrives, with status 5.
                dbHS.DB_Exec("UPDATE SvcOrderBill SET StatusOrderBillType=5 WHERE OrderBillID=@p0", ids(1))
                ' the HS copy of the ZT order X<u>, on no car bill
                Ins(dbHS, "SvcOrderBill", "OrderBillCode", "HX" & u, "SubOrderBillCode", "X" & u, "StatusOrderBillType", 7)
                ' nodes of the car bill and of the order not reached yet: their dates are NULL
                Ins(dbHS, "SvcOrderNode", "TrkCarBillID", lCar, "OrderNode5PersonNo", "A" & u, "OrderNode5ActualDate", Nothing)
                ' This order node also has its actual date left NULL.
                Ins(dbHS, "SvcOrderNode", "OrderBillID", ids(1), "OrderNode6PersonNo", "A" & u, "OrderNode6ActualDate", Nothing)
                ' The arrival post, sent while both hosts still run.
                strReply = Post(8660, "method=TMS.CarBillArrive&keyid=" & lCar, "")
            End Sub)
        Assert.Contains("""RetStatus"":""1""", strReply)
        Dim lZTCar As Integer = CInt(Value(dbZT, "SELECT TrkCarBillID FROM TrkCarBill WHERE CarBillCode=@p0", "CB" & u))
        ' The ZT trans item gets the arrived weight, 20.
        Assert.Equal(20D, CDec(Value(dbZT, "SELECT TransArriWT FROM TrkTransBill b JOIN TrkTransItem i ON b.TrkTransBillID=i.TrkTransBillID WHERE b.TrkCarBillID=@p0", lZTCar)))
        ' The ZT stock at WH-ZT for ids(0) receives the 2 pieces.
        Assert.Equal(2D, CDec(Value(dbZT, "SELECT StockItemInQty FROM TrkStockItem i JOIN TrkStock s ON i.TrkStockID=s.TrkStockID WHERE s.OrderBillID=@p0 AND s.StockSiteNo='WH-ZT'", ids(0))))
        Assert.Equal(5, Value(dbZT, "SELECT CarBillStatus FROM TrkCarBill WHERE TrkCarBillID=@p0", lZTCar))
        ' The ZT order follows the HS order to 5. X<u>, whose HS copy HX is on no car bill, stays
        ' at 2.
        Assert.Equal({"5", "2"}, {CStr(Value(dbZT, "SELECT StatusOrderBillType FROM SvcOrderBill WHERE OrderBillID=@p0", ids(0))), CStr(Value(dbZT, "SELECT StatusOrderBillType FROM SvcOrderBill WHERE OrderBillCode=@p0", "X" & u))})
        ' The ZT receive history is type 308, keyed by the ZT car bill id.
        Assert.Equal({"1", CStr(lZTCar)}, {CStr(His(dbZT, 308)("HisResult")), CStr(His(dbZT, 308)("MainID"))})
        ' The NULL node dates stay NULL on ZT rather than turning into a date.
        Assert.Equal({1, 1}, {CInt(Value(dbZT, "SELECT OrderNode5ActualDate IS NULL FROM SvcOrderNode WHERE TrkCarBillID=@p0", lZTCar)),
                              CInt(Value(dbZT, "SELECT OrderNode6ActualDate IS NULL FROM SvcOrderNode WHERE OrderBillID=@p0", ids(0)))})
        ' The HS push history is type 307.
        Assert.Equal(1, His(dbHS, 307)("HisResult"))
        Assert.Equal("运输单CB" & u & " 到站操作，数据已推送至远航", Value(dbHS, "SELECT OperateNote FROM SysAccLog WHERE OrderBillID=@p0 AND AccLogType=182", ids(1)))
    End Sub

    <Fact>
    Public Sub CarBillDepReceiveImportsADeparture()
        ' A ZT car bill whose code is the flow number that the receive JSON quotes.
        Dim lCar As Integer = Ins(dbZT, "TrkCarBill", "CarBillCode", "DEP" & u, "CarBillStatus", 1, "CarCode", "浙B" & u)
        ' The receive runs on ZT directly and carries status 2, the stowage flag, a person and a
        ' date.
        Dim oResult As EDIResult = Exec(dbZT, "TMS.CarBillDepReceive", "{""CarBillFlowNo"":""DEP" & u & """,""CarBillStatus"":2,""StowageFlag"":1,""StowagePersonNo"":""P" & u & """,""StowageDate"":""2026-03-04 05:06:07""}")
        Assert.True(oResult.OK)
        Dim dr As DataRow = dbZT.DB_Query("SELECT * FROM TrkCarBill WHERE TrkCarBillID=@p0", lCar).Rows(0)
        ' Status, stowage fields and date are taken over, while CarCode, which the JSON lacks, is
        ' kept.
        Assert.Equal({"2", "1", "P" & u, "浙B" & u, "2026-03-04 05:06:07"}, {CStr(dr("CarBillStatus")), CStr(dr("StowageFlag")), dr("StowagePersonNo"), dr("CarCode"), Format(dr("StowageDate"), "yyyy-MM-dd HH:mm:ss")})
        Assert.Equal({"1", CStr(lCar)}, {CStr(His(dbZT, 306)("HisResult")), CStr(His(dbZT, 306)("MainID"))})
        ' The reply, with status 1, is stored as the result data of history type 306.
        Assert.Contains("""RetStatus"":""1""", CStr(His(dbZT, 306)("HisResultData")))
    End Sub

    ''' <summary>SeedOrders, a HS car bill "CB&lt;u&gt;" of status 4 on that order with its node and trace, and its ZT copy of status 1; returns {HS car bill, ZT car bill}.</summary>
    Private Function SeedCarBillCopy(ByVal ids() As Integer) As Integer()
        ' The HS car bill has status 4 and hangs on the HS copy lX through its trans bill.
        Dim lCar As Integer = Ins(dbHS, "TrkCarBill", "CarBillFlowNo", "CB" & u, "CarBillStatus", 4)
        Ins(dbHS, "TrkTransBill", "TrkCarBillID", lCar, "OrderBillID", ids(1))
        ' The node has a flag, a person and a date but no actual date yet.
        Ins(dbHS, "SvcOrderNode", "TrkCarBillID", lCar, "OrderNode2Flag", 1, "OrderNode2PersonNo", "P" & u, "OrderNode2Date", #2026-01-02#, "OrderNode3ActualDate", Nothing)
        Ins(dbHS, "TrkTrace", "TrkCarBillID", lCar, "TraceNote", "车" & u, "ShowDate", #2026-01-02#)
        ' The ZT copy starts at status 1, so a change to 4 shows that the copy ran.
        Return {lCar, Ins(dbZT, "TrkCarBill", "CarBillCode", "CB" & u, "CarBillStatus", 1)}
    End Function

    <Fact>
    Public Sub CarBillDepCopiesTheBillAndItsOrdersIntoZT()
        Dim ids() As Integer = SeedOrders()
        Dim cars() As Integer = SeedCarBillCopy(ids)
        ' Order-level node, trace, fee log, accident and picture rows on the HS order, each to be
        ' copied into ZT.
        Ins(dbHS, "SvcOrderNode", "OrderBillID", ids(1), "OrderNode3PersonNo", "N" & u, "OrderNode3ActualDate", Nothing)
        Ins(dbHS, "TrkTrace", "OrderBillID", ids(1), "TraceNote", "单" & u)
        Ins(dbHS, "SysAccLog", "OrderBillID", ids(1), "AccLogType", 5, "OperateNote", "费" & u, "OperateDate", Now)
        Ins(dbHS, "TrkAccident", "OrderBillID", ids(1), "AcdNote", "异常" & u)
        Ins(dbHS, "SvcOrderPic", "OrderBillID", ids(1), "PicFileName", "p" & u & ".jpg", "MakingDate", #2026-01-02#)
        ' Runs on HS without any hosts; the copy writes straight into the ZT database.
        Assert.True(Exec(dbHS, "TMS.CarBillDep", strKeyID:=CStr(cars(0))).OK)
        Assert.Equal(4, Value(dbZT, "SELECT CarBillStatus FROM TrkCarBill WHERE TrkCarBillID=@p0", cars(1)))
        Assert.Equal("P" & u, Value(dbZT, "SELECT OrderNode2PersonNo FROM SvcOrderNode WHERE TrkCarBillID=@p0", cars(1)))
        Assert.Equal("车" & u, Value(dbZT, "SELECT TraceNote FROM TrkTrace WHERE TrkCarBillID=@p0", cars(1)))
        ' The ZT order takes the HS order's status, 3.
        Assert.Equal(3, Value(dbZT, "SELECT StatusOrderBillType FROM SvcOrderBill WHERE OrderBillID=@p0", ids(0)))
        ' a node date not reached yet (NULL) stays NULL in the copies of the car bill and of the order
        Assert.Equal({1, 1}, {CInt(Value(dbZT, "SELECT OrderNode3ActualDate IS NULL FROM SvcOrderNode WHERE TrkCarBillID=@p0", cars(1))),
                              CInt(Value(dbZT, "SELECT OrderNode3ActualDate IS NULL FROM SvcOrderNode WHERE OrderNode3PersonNo=@p0", "N" & u))})
        ' Each order-level row must land on the ZT order id, not on lX, which on ZT belongs to
        ' X<u>.
        For Each c In {"SvcOrderNode WHERE OrderNode3PersonNo='N" & u & "'", "TrkTrace WHERE TraceNote='单" & u & "'", "SysAccLog WHERE OperateNote='费" & u & "'",
                       "TrkAccident WHERE AcdNote='异常" & u & "'", "SvcOrderPic WHERE PicFileName='p" & u & ".jpg'"}
            Assert.Equal(ids(0), Value(dbZT, "SELECT OrderBillID FROM " & c))
        Next
        Assert.Equal("运输单CB" & u & " 发车操作，数据已推送至远帆", Value(dbHS, "SELECT OperateNote FROM SysAccLog WHERE OrderBillID=@p0 AND AccLogType=182", ids(1)))
    End Sub

    ''' <summary>Runs a copy helper of ModTMSCarBill, whose result no job reads, and returns that result.</summary>
    Private Shared Function CopyHelper(ByVal strName As String, ByVal ParamArray args() As Object) As Boolean
        ' The method is looked up by name in EDIInterface's assembly. Invoke with Nothing as
        ' target calls the module's shared method, and its object result is converted to a
        ' Boolean.
        Return CBool(GetType(EDIInterface).Assembly.GetType("Fennoza.SysInterface.ModTMSCarBill").GetMethod(strName).Invoke(Nothing, args))
    End Function

    <Fact>
    Public Sub CarBillCopyReportsAFailedStatement()
        Dim cars() As Integer = SeedCarBillCopy(SeedOrders())
        ' the caller's SQL fails on the key of the ZT car bill: each copy is rolled back and says so
        Dim strAttSQL As String = "Insert Into AWCargoWebZT.dbo.TrkCarBill (TrkCarBillID) Values(" & cars(1) & ")"
        ' Both copy helpers get the same failing statement, and each returns False.
        Assert.Equal({False, False}, {CopyHelper("MakeEDIUpdateCarBillInfo", dbHS, cars(0), strAttSQL), CopyHelper("MakeEDIUpdateZTCarBillInfo", dbZT, cars(1), strAttSQL)})
        ' No node row is left for the ZT car bill, so nothing of the failed copy stays.
        Assert.Null(Value(dbZT, "SELECT SvcOrderNodeID FROM SvcOrderNode WHERE TrkCarBillID=@p0", cars(1)))
    End Sub

    <Fact>
    Public Sub CarBillSignCopiesTheStatusIntoZT()
        Dim ids() As Integer = SeedOrders()
        Dim cars() As Integer = SeedCarBillCopy(ids)
        ' Signing on HS copies the HS car bill status 4 and the order status 3 into ZT.
        Assert.True(Exec(dbHS, "TMS.CarBillSign", strKeyID:=CStr(cars(0))).OK)
        Assert.Equal(4, Value(dbZT, "SELECT CarBillStatus FROM TrkCarBill WHERE TrkCarBillID=@p0", cars(1)))
        Assert.Equal(3, Value(dbZT, "SELECT StatusOrderBillType FROM SvcOrderBill WHERE OrderBillID=@p0", ids(0)))
        Assert.Equal("运输单CB" & u & " 签收操作，数据已推送至远航", Value(dbHS, "SELECT OperateNote FROM SysAccLog WHERE OrderBillID=@p0 AND AccLogType=182", ids(1)))
    End Sub

    <Fact>
    Public Sub OrderFeeIsCopiedIntoZT()
        Dim ids() As Integer = SeedOrders()
        ' An HS account for the HS order lX, with fee object 0791 and a total of 100.
        Dim lAcc As Integer = Ins(dbHS, "SvcAccount", "OrderBillID", ids(1), "FeeObjectNo", "0791", "TotalFeeAmount", 100)
        Dim lFee As Integer = Ins(dbHS, "SvcOrderFee", "AccountID", lAcc, "FeeTypeNo", "FT" & u, "FeeAmount", 100, "MakingDate", #2026-01-02#)
        ' The method is keyed by the fee id.
        Assert.True(Exec(dbHS, "TMS.OrderFee", strKeyID:=CStr(lFee)).OK)
        Dim dr As DataRow = dbZT.DB_Query("SELECT f.OrderBillID,a.OrderBillID AS AccOrder,a.AccountObjectNo,f.FeeAmount,a.TotalFeeAmount FROM SvcOrderFee f JOIN SvcAccount a ON f.AccountID=a.AccountID WHERE f.FeeTypeNo=@p0", "FT" & u).Rows(0)
        ' On ZT, both fee and account hang on ids(0), and AccountObjectNo becomes 0388 rather than
        ' 0791; both amounts stay 100.
        Assert.Equal({CStr(ids(0)), CStr(ids(0)), "0388", "100.0000", "100.0000"}, dr.ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal("订单ZT" & u & " 费用，数据已推送至中泰", Value(dbHS, "SELECT OperateNote FROM SysAccLog WHERE OrderBillID=@p0", ids(1)))
    End Sub

    <Fact>
    Public Sub OrderPicIsCopiedIntoZT()
        Dim ids() As Integer = SeedOrders()
        ' Two pictures with the same file name, told apart by path.
        Dim pics() As Integer = {1, 2}.Select(Function(i) Ins(dbHS, "SvcOrderPic", "OrderBillID", ids(1), "PicFileName", "p" & u & ".jpg", "PicPath", "/pic" & i & "/", "MakingDate", #2026-01-02#)).ToArray()
        ' KeyID takes a comma-separated list of ids, and both pictures are copied.
        Assert.True(Exec(dbHS, "TMS.OrderPic", strKeyID:=pics(0) & "," & pics(1)).OK)
        ' Ordering by path makes the two copies comparable in a fixed order.
        Assert.Equal({"/pic1/", "/pic2/"}, dbZT.DB_Query("SELECT PicPath FROM SvcOrderPic WHERE OrderBillID=@p0 AND PicFileName=@p1 ORDER BY PicPath", ids(0), "p" & u & ".jpg").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub EDIExecHisReplaysAStoredReceive()
        Dim strJson As String = "{""OrderBillCode"":""ZT" & u & """,""CustomerNo"":""演示货主集团"",""MBLNote"":""a""}"
        ' The first receive creates the order with MBLNote "a".
        Assert.True(Exec(dbHS, "TMS.OrderBillReceive", strJson).OK)
        Dim lHis As Integer = CInt(His(dbHS, 302)("EDIOpHisID"))
        Dim oInterface As EDIInterface = NewInterface(dbHS)
        ' Replays history row lHis; the newest 302 row then holds the replay note and the same
        ' data.
        Assert.True(oInterface.EDIExecHis(lHis))
        Assert.Equal({"IP：(重新执行) ", strJson}, {His(dbHS, 302)("HisNote"), His(dbHS, 302)("HisData")})
        ' A replay with changed data: the note says so, and the order's MBLNote becomes "b". There
        ' is still one order for the code, so the replay updated it.
        Assert.True(oInterface.EDIExecHis(lHis, strJson.Replace("""a""", """b""")))
        Assert.Equal("IP：(重新执行) 更改报文内容", His(dbHS, 302)("HisNote"))
        Assert.Equal({"b"}, dbHS.DB_Query("SELECT MBLNote FROM SvcOrderBill WHERE SubOrderBillCode=@p0", "ZT" & u).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        ' No history row has id -1, so the replay fails with that message.
        Assert.False(oInterface.EDIExecHis(-1))
        Assert.Equal("对应Method数据未找到!", oInterface.ErrorMessage)
        ' A push is replayed on the record it was made for.
        Dim lOrder As Integer = SeedOrders(0, False)(0)
        ' The status 0 push fails and writes a 301 history row.
        Assert.False(Exec(dbZT, "TMS.OrderBill", strKeyID:=CStr(lOrder)).OK)
        Dim oZTInterface As EDIInterface = NewInterface(dbZT)
        ' Replaying that row runs the push for the same order again, and the status check refuses
        ' it with the same message.
        Assert.False(oZTInterface.EDIExecHis(CInt(His(dbZT, 301)("EDIOpHisID"))))
        Assert.Equal("订单不为受理，不允许推送", oZTInterface.ErrorMessage)
    End Sub
End Class
