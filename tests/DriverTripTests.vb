''' <summary>Driver trips: API.TMSCarBill, API.TMSCarBillItem, API.TMSCarBillStatus, API.TMSTransAdd.</summary>
Public Class DriverTripTests
    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so these initialisers run per test; strKey keeps
    ''' this test's driver, sites and codes apart from other tests'.
    ''' </summary>
    Private ReadOnly oService As SysServer = Server()
    Private ReadOnly strKey As String = Guid.NewGuid().ToString("N").Substring(0, 10)
    ''' <summary>
    ''' The API methods take the driver as this OpenID;
    ''' TripOfAnotherDriverIsNeitherShownNorMovedNorTraced shows that trips are matched through the
    ''' MP_User mobile stored as DriverMobile.
    ''' </summary>
    Private ReadOnly strOpenID As String = "drv" & strKey

    ''' <summary>A driver (MP_User with a mobile of its own) and the two sites of its trips.</summary>
    Public Sub New()
        oService.DB_Exec("INSERT INTO MP_User (OpenId,Mobile) VALUES (@p0,@p1)", strOpenID, "m" & strKey)
        ' TMSCarBill is expected to return these names as LocLoadName and LocDestName.
        oService.DB_Exec("INSERT INTO MTSite (SiteNo,SiteNameC) VALUES (@p0,'上海'),(@p1,'成都')", "L" & strKey, "D" & strKey)
    End Sub

    Private Function Value(ByVal strSQL As String, ByVal ParamArray vValues() As Object) As Object
        ' Returns the first cell of the first row and throws when the query returns none. The
        ' asserts compare COUNT results with Long literals such as 2L, so the boxed value has to
        ' be a Long to match.
        Return oService.DB_Query(strSQL, vValues).Rows(0)(0)
    End Function

    ''' <summary>A trip of the driver in status lStatus carrying lOrders orders of one transport item each.</summary>
    Private Function SeedTrip(ByVal lStatus As Integer, ByVal lOrders As Integer) As Integer
        ' CarBillFlowNo ends in -status, so two trips seeded in one test, as in
        ' TMSCarBillListsTheDriversTripsOfAStatus, get different flow numbers.
        oService.DB_Exec("INSERT INTO TrkCarBill (CarBillStatus,DriverMobile,LocLoadNo,LocDestNo,CarBillFlowNo) VALUES (@p0,@p1,@p2,@p3,@p4)",
                         lStatus, "m" & strKey, "L" & strKey, "D" & strKey, "CB" & strKey & "-" & lStatus)
        Dim lTrip As Integer = CInt(Value("SELECT LAST_INSERT_ID()"))
        For i As Integer = 1 To lOrders
            ' Every order starts with inner type 182 and order status 5; the status test expects
            ' that order status to follow the trip.
            oService.DB_Exec("INSERT INTO SvcOrderBill (OBLInnerType,StatusOrderBillType,OrderBillCode) VALUES (182,5,@p0)", "O" & strKey & i)
            ' LAST_INSERT_ID() chains each insert to the one before it: the trans bill takes the
            ' new order's id, and the transport item takes the new trans bill's id.
            oService.DB_Exec("INSERT INTO TrkTransBill (TrkCarBillID,OrderBillID) VALUES (@p0,LAST_INSERT_ID())", lTrip)
            ' Each item has qty 5, weight 100 and volume 1.5, so two orders weigh 200, the figure
            ' the status test expects as arrived and stocked. TrkCargoItemID is just the loop
            ' index.
            oService.DB_Exec("INSERT INTO TrkTransItem (TrkTransBillID,TrkCargoItemID,TransItemQty,TransItemWT,TransItemVol) VALUES (LAST_INSERT_ID(),@p0,5,100,1.5)", i)
        Next
        Return lTrip
    End Function

    Private Function Trip(ByVal strMethod As String, ByVal lTrip As Integer, ByVal strMore As String) As EDIResult
        ' Builds the JSON by concatenation, so a non-empty strMore must start with a comma; e.g.
        ' trip 7 and strMore ,"Status":50 give {"OpenID":"drv…","TrkCarBillID":7,"Status":50}.
        Return Exec(oService, strMethod, "{""OpenID"":""" & strOpenID & """,""TrkCarBillID"":" & lTrip & strMore & "}")
    End Function

    <Fact>
    Public Sub TMSCarBillListsTheDriversTripsOfAStatus()
        Dim lTrip As Integer = SeedTrip(5, 0)
        SeedTrip(30, 0)
        ' Status "0" in the request is expected to pick the status-5 trip and not the status-30
        ' one, with its status shown as a name.
        Dim oResult As EDIResult = Exec(oService, "API.TMSCarBill", "{""OpenID"":""" & strOpenID & """,""CarBillStatus"":""0""}")
        Assert.True(oResult.OK)
        Dim arrData As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JObject.Parse(oResult.DataContent)("RetData")
        Assert.Equal(1, arrData.Count)
        Assert.Equal(lTrip, CInt(arrData(0)("TrkCarBillID")))
        Assert.Equal("调度受理", CStr(arrData(0)("CarBillStatus")))
        Assert.Equal("上海", CStr(arrData(0)("LocLoadName")))
        Assert.Equal("成都", CStr(arrData(0)("LocDestName")))
    End Sub

    <Fact>
    Public Sub TMSCarBillItemGivesTheTripWithItsNodeFlags()
        Dim lTrip As Integer = SeedTrip(30, 0)
        ' OrderBillID -1 makes this node row the trip's rather than an order's; node 3 is flagged
        ' and node 4 left unset, and the call should report them as 1 and 0.
        oService.DB_Exec("INSERT INTO SvcOrderNode (OrderBillID,TrkCarBillID,OrderNode3Flag,OrderNode3Date) VALUES (-1,@p0,1,NOW())", lTrip)
        ' This method takes OpenID and the trip id as positional arguments of Exec instead of a
        ' JSON body.
        Dim oResult As EDIResult = Exec(oService, "API.TMSCarBillItem", "", "", strOpenID, CStr(lTrip))
        Assert.True(oResult.OK)
        Dim oData As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JObject.Parse(oResult.DataContent)("RetData")
        Assert.Equal("CB" & strKey & "-30", CStr(oData("CarBillFlowNo")))
        Assert.Equal("已安排", CStr(oData("CarBillStatus")))
        Assert.Equal(1, CInt(oData("OrderNode3Flag")))
        Assert.Equal(0, CInt(oData("OrderNode4Flag")))
    End Sub

    <Fact>
    Public Sub TMSCarBillStatusMovesATripTo30Then50Then80()
        Dim lTrip As Integer = SeedTrip(5, 2)
        ' Its @p0 is the trip id, so every query that uses this text passes lTrip first.
        Const strOrders As String = "(SELECT OrderBillID FROM TrkTransBill WHERE TrkCarBillID=@p0)"
        ' Each step lists the target trip status, the status both orders must then have, then the
        ' nodes that must be flagged. E.g. {50, 50, 4, 5} moves the trip to 50, expects both
        ' orders at 50 and nodes 4 and 5 flagged. The steps must run in this order, because 50 is
        ' refused for a trip not at 30.
        For Each arrStep() As Integer In {New Integer() {30, 25, 3}, New Integer() {50, 50, 4, 5}, New Integer() {80, 80, 6}}
            Dim oResult As EDIResult = Trip("API.TMSCarBillStatus", lTrip, ",""Status"":" & arrStep(0) & ",""Address"":""G60"",""Longitude"":""121.47"",""Latitude"":""31.23""")
            Assert.True(oResult.OK, oResult.ErrorMessage)
            Assert.Equal(arrStep(0), CInt(Value("SELECT CarBillStatus FROM TrkCarBill WHERE TrkCarBillID=@p0", lTrip)))
            Assert.Equal(2L, Value("SELECT COUNT(*) FROM SvcOrderBill WHERE StatusOrderBillType=@p1 AND OrderBillID IN " & strOrders, lTrip, arrStep(1)))
            For i As Integer = 2 To arrStep.Length - 1
                ' 3 rows: one for the trip and one for each of the two orders.
                Assert.Equal(3L, Value("SELECT COUNT(*) FROM SvcOrderNode WHERE OrderNode" & arrStep(i) & "Flag=1 AND (TrkCarBillID=@p0 OR OrderBillID IN " & strOrders & ")", lTrip))
            Next
            ' Traces pile up across steps, but the status filter counts only this step's: one for
            ' the trip at the new status and one per order.
            Assert.Equal(3L, Value("SELECT COUNT(*) FROM TrkTrace WHERE TraceAddress='G60' AND (TrkCarBillID=@p0 AND CurrCBLStatus=@p1 OR OrderBillID IN " & strOrders & " AND CurrOBLStatus=@p1)", lTrip, arrStep(0)))
        Next
        ' Only the year is checked, a loose sign that one of the steps stamped StowageDate with
        ' the current time.
        Assert.Equal(Now.Year, CDate(Value("SELECT StowageDate FROM TrkCarBill WHERE TrkCarBillID=@p0", lTrip)).Year)
        ' Two orders of 100 each give 200, both booked into stock at site 0002 and as arrived
        ' weight on the transport items.
        Assert.Equal(200D, CDec(Value("SELECT SUM(StockItemInWT) FROM TrkStock JOIN TrkStockItem ON TrkStock.TrkStockID=TrkStockItem.TrkStockID WHERE StockSiteNo='0002' AND OrderBillID IN " & strOrders, lTrip)))
        Assert.Equal(200D, CDec(Value("SELECT SUM(TransArriWT) FROM TrkTransItem JOIN TrkTransBill ON TrkTransItem.TrkTransBillID=TrkTransBill.TrkTransBillID WHERE TrkCarBillID=@p0", lTrip)))
    End Sub

    <Fact>
    Public Sub TMSCarBillStatusRefusesToDepartATripNotLoaded()
        Dim lTrip As Integer = SeedTrip(5, 1)
        ' Status 50 straight from 5 skips loading at 30; the call must fail and leave the status
        ' and traces as they were.
        Dim oResult As EDIResult = Trip("API.TMSCarBillStatus", lTrip, ",""Status"":50")
        Assert.False(oResult.OK)
        Assert.Equal("状态不为装车，无法保存", oResult.ErrorMessage)
        Assert.Equal(5, CInt(Value("SELECT CarBillStatus FROM TrkCarBill WHERE TrkCarBillID=@p0", lTrip)))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM TrkTrace WHERE TrkCarBillID=@p0", lTrip))
    End Sub

    <Fact>
    Public Sub TripOfAnotherDriverIsNeitherShownNorMovedNorTraced()
        Dim lTrip As Integer = SeedTrip(5, 1)
        ' Only the mobile changes; the orders and a node row stay, so ownership alone decides the
        ' outcome.
        oService.DB_Exec("UPDATE TrkCarBill SET DriverMobile=@p1 WHERE TrkCarBillID=@p0", lTrip, "other" & strKey)
        oService.DB_Exec("INSERT INTO SvcOrderNode (OrderBillID,TrkCarBillID) VALUES (-1,@p0)", lTrip)
        Assert.DoesNotContain("CB" & strKey, Exec(oService, "API.TMSCarBillItem", "", "", strOpenID, CStr(lTrip)).DataContent)
        ' Both the status change and the trace call must fail with the same load message, and
        ' neither may write traces.
        For Each oResult As EDIResult In {Trip("API.TMSCarBillStatus", lTrip, ",""Status"":30"), Trip("API.TMSTransAdd", lTrip, ",""TraceNote"":""x""")}
            Assert.False(oResult.OK)
            Assert.Equal("运单数据加载失败！请重新获取数据", oResult.ErrorMessage)
        Next
        Assert.Equal(5, CInt(Value("SELECT CarBillStatus FROM TrkCarBill WHERE TrkCarBillID=@p0", lTrip)))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM TrkTrace WHERE TrkCarBillID=@p0 OR OrderBillID IN (SELECT OrderBillID FROM TrkTransBill WHERE TrkCarBillID=@p0)", lTrip))
    End Sub

    <Fact>
    Public Sub TMSTransAddTracesEachOrderAndTheTrip()
        Dim lTrip As Integer = SeedTrip(50, 2)
        ' The ShowDate sent by the client is expected to be stored as given.
        Dim oResult As EDIResult = Trip("API.TMSTransAdd", lTrip, ",""TraceNote"":""服务区休息"",""ShowDate"":""2024-03-01 08:00:00""")
        Assert.True(oResult.OK)
        Assert.Equal("登记成功", oResult.ErrorMessage)
        ' 3 traces: the trip plus its two orders.
        Assert.Equal(3L, Value("SELECT COUNT(*) FROM TrkTrace WHERE TraceNote='服务区休息' AND ShowDate='2024-03-01 08:00:00' AND (TrkCarBillID=@p0 OR OrderBillID IN (SELECT OrderBillID FROM TrkTransBill WHERE TrkCarBillID=@p0))", lTrip))
    End Sub

    <Fact>
    Public Sub TMSTransAddRefusesATripWithoutOrders()
        ' A trip without orders has nothing to trace, so the call fails.
        Dim oResult As EDIResult = Trip("API.TMSTransAdd", SeedTrip(50, 0), ",""TraceNote"":""x""")
        Assert.False(oResult.OK)
        Assert.Equal("登记失败，未查询到运输订单数据！", oResult.ErrorMessage)
    End Sub
End Class
