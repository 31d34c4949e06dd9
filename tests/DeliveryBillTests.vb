''' <summary>TMS.SetDeliverybill, TMS.DleDeliverybill, TMS.SignDeliverybill against the customer's API stand-in on 8670.</summary>
Public Class DeliveryBillTests
    ''' <summary>
    ''' Customer token that NewCarBill writes to MTObject.CustomerToken by default and that WithApi
    ''' hands to the API server; a bill seeded with any other token is one the API refuses, as
    ''' RefusalIsReportedWithTheApiInfo relies on.
    ''' </summary>
    Private Const Token As String = "TMS-TOKEN-8670"

    ''' <summary>A car bill of one order with two cargo lines (2.5 t and 1.25 t), for a customer whose token is strToken.</summary>
    Private Shared Function NewCarBill(ByVal oService As SysServer, Optional ByVal strToken As String = Token) As Integer
        ' Ten hex characters of a fresh GUID give every seeded code (customer, order, car bill,
        ' materials) a suffix unique to this call, so tests sharing one database don't collide on
        ' codes.
        Dim k As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        oService.DB_Exec("INSERT INTO MTObject (ObjectNo, CustomerToken) VALUES (@p0, @p1)", "C" & k, strToken)
        oService.DB_Exec("INSERT INTO SvcOrderBill (OrderBillCode) VALUES (@p0)", "OB" & k)
        ' LAST_INSERT_ID() gives the id of the latest auto-increment insert, so it is read right
        ' after the order INSERT, before a later insert replaces it.
        Dim lOrder As Integer = CInt(oService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
        ' Customer and shipper rows take the order id as their own ID, one each per order;
        ' CustomerNo ties the order to the MTObject row that holds the token.
        oService.DB_Exec("INSERT INTO SvcOrderCustomer (OrderCustomerID, CustomerNo, CustomerCode) VALUES (@p0, @p1, @p2)", lOrder, "C" & k, "PO" & k)
        oService.DB_Exec("INSERT INTO SvcOrderShipper (OrderShipperID, Shipper) VALUES (@p0, '样例路1号')", lOrder)
        ' CarBillCode and CarAirSeaType are left out here; the tests read them back after
        ' SetDeliverybill and DleDeliverybill to see what those methods wrote.
        oService.DB_Exec("INSERT INTO TrkCarBill (CarBillFlowNo, CarPreDepartDate, CarPreArrDate, CarCode) VALUES (@p0, '2026-03-09 08:00', '2026-03-10 16:00', '沪A12345')", "CB" & k)
        Dim lCarBill As Integer = CInt(oService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
        ' The trans bill is the link between the car bill and the order; ItemColumn joins through
        ' it.
        oService.DB_Exec("INSERT INTO TrkTransBill (TrkCarBillID, OrderBillID) VALUES (@p0, @p1)", lCarBill, lOrder)
        Dim lTransBill As Integer = CInt(oService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
        ' Two cargo lines: i=1 gives material suffix 1, vendor V1 and weight 2.5/1 = 2.5; i=2
        ' gives suffix 2, V2 and 2.5/2 = 1.25. The 2500 and 1250 that
        ' SignDeliverybillBooksTheSignedQuantities expects are these weights times 1000.
        For i As Integer = 1 To 2
            oService.DB_Exec("INSERT INTO MTMaterial (MaterialNo, MaterialNameC, VendorCode) VALUES (@p0, '颗粒', @p1)", "M" & k & i, "V" & i)
            oService.DB_Exec("INSERT INTO WMSMTPackage (MaterialNo, PackageStyle) VALUES (@p0, '吨袋')", "M" & k & i)
            oService.DB_Exec("INSERT INTO TrkCargoItem (OrderBillID, TrkCargoNo, CargoItemCodeNo) VALUES (@p0, @p1, @p2)", lOrder, "M" & k & i, "W" & i)
            ' LAST_INSERT_ID() inside VALUES picks up the TrkCargoItem row inserted on the line
            ' above, linking the transport item to its cargo line without a separate query.
            oService.DB_Exec("INSERT INTO TrkTransItem (TrkTransBillID, TrkCargoItemID, TransItemWT) VALUES (@p0, LAST_INSERT_ID(), @p1)", lTransBill, 2.5 / i)
        Next
        ' The car bill id is the key the TMS methods take as strKeyID.
        Return lCarBill
    End Function

    ''' <summary>Runs a with the API stand-in listening.</summary>
    Private Shared Sub WithApi(ByVal a As Action)
        ' The server listens on 8670 and accepts Token; the Finally stops it even when an
        ' assertion inside a fails, so the next test can bind the port again.
        Dim oApi As New Global.Fennoza.Partners.DeliveryBillServer(8670, Token)
        oApi.Start()
        Try
            a()
        Finally
            oApi.Stop()
        End Try
    End Sub

    Private Shared Function CarBill(ByVal oService As SysServer, ByVal lCarBill As Integer) As DataRow
        ' The tests expect CarAirSeaType 1 after SetDeliverybill and 2 after DleDeliverybill.
        Return oService.DB_Query("SELECT CarBillCode, CarAirSeaType FROM TrkCarBill WHERE TrkCarBillID=@p0", lCarBill).Rows(0)
    End Function

    Private Shared Function ItemColumn(ByVal oService As SysServer, ByVal lCarBill As Integer, ByVal strColumn As String) As String()
        ' strColumn is pasted into the SQL, so it can be any expression over the aliases b, t and
        ' c; ordering by cargo item id puts the 2.5 line first and the 1.25 line second.
        Return oService.DB_Query("SELECT " & strColumn & " FROM TrkTransBill b JOIN TrkTransItem t ON t.TrkTransBillID=b.TrkTransBillID JOIN TrkCargoItem c ON c.TrkCargoItemID=t.TrkCargoItemID WHERE b.TrkCarBillID=@p0 ORDER BY c.TrkCargoItemID", lCarBill).
            Rows.Cast(Of DataRow).Select(Function(r) oService.SB_MyVal(r(0)).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub SetDeliverybillStoresTheDeliveryAndLineNumbers()
        Dim oService As SysServer = Server()
        Dim lCarBill As Integer = NewCarBill(oService)
        ' The assertion runs inside the lambda so the call happens while the API is up; the reads
        ' after WithApi only need the database.
        WithApi(Sub() Assert.True(Exec(oService, "TMS.SetDeliverybill", strKeyID:=lCarBill.ToString()).OK))
        Assert.StartsWith("DN", CStr(CarBill(oService, lCarBill)("CarBillCode")))
        Assert.Equal(1, CInt(CarBill(oService, lCarBill)("CarAirSeaType")))
        Assert.Equal({"10", "20"}, ItemColumn(oService, lCarBill, "c.CargoItemRow"))
        Assert.Equal(1, CInt(LastHis(oService)("HisResult")))
    End Sub

    <Fact>
    Public Sub DleDeliverybillConfirmsTheSentBill()
        Dim oService As SysServer = Server()
        Dim lCarBill As Integer = NewCarBill(oService)
        WithApi(Sub()
                    ' The send's result isn't asserted; it only prepares the bill that the
                    ' confirmation then refers to.
                    Exec(oService, "TMS.SetDeliverybill", strKeyID:=lCarBill.ToString())
                    Assert.True(Exec(oService, "TMS.DleDeliverybill", strKeyID:=lCarBill.ToString()).OK)
                End Sub)
        Assert.Equal(2, CInt(CarBill(oService, lCarBill)("CarAirSeaType")))
        Assert.Equal("客户运单确认反馈成功", CStr(LastHis(oService)("HisMsg")))
    End Sub

    <Fact>
    Public Sub SignDeliverybillBooksTheSignedQuantities()
        Dim oService As SysServer = Server()
        Dim lCarBill As Integer = NewCarBill(oService)
        WithApi(Sub()
                    Exec(oService, "TMS.SetDeliverybill", strKeyID:=lCarBill.ToString())
                    Exec(oService, "TMS.DleDeliverybill", strKeyID:=lCarBill.ToString())
                    ' SignDeliverybill takes a date range instead of a bill id: strKeyID is the
                    ' start and strMainKey the end. The seeded bill, sent and confirmed in this
                    ' session, is expected to get its signed weights.
                    Assert.True(Exec(oService, "TMS.SignDeliverybill", strKeyID:="2026-03-01", strMainKey:="2026-03-31").OK)
                End Sub)
        Assert.Equal({"2500", "1250"}, ItemColumn(oService, lCarBill, "t.CustomerSignWT"))
    End Sub

    <Fact>
    Public Sub RefusalIsReportedWithTheApiInfo()
        Dim oService As SysServer = Server()
        ' With a token the API refuses, the API's message becomes ErrorMessage and, behind a
        ' prefix, the history message, while CarBillCode stays empty.
        Dim lCarBill As Integer = NewCarBill(oService, "NO-SUCH-TOKEN")
        Dim oResult As EDIResult = Nothing
        WithApi(Sub() oResult = Exec(oService, "TMS.SetDeliverybill", strKeyID:=lCarBill.ToString()))
        Assert.False(oResult.OK)
        Assert.Equal("token无效: NO-SUCH-TOKEN", oResult.ErrorMessage)
        Assert.Equal("", CStr(CarBill(oService, lCarBill)("CarBillCode")))
        Assert.Equal("客户运单推送行号更新失败token无效: NO-SUCH-TOKEN", CStr(LastHis(oService)("HisMsg")))
        ' A sign request the API refuses (a date that does not exist) gets code 0, info and no rows.
        WithApi(Sub() oResult = Exec(oService, "TMS.SignDeliverybill", strKeyID:="2026-02-01", strMainKey:="2026-02-30"))
        Assert.False(oResult.OK)
        Assert.Equal("日期格式不正确: 2026-02-01 - 2026-02-30", oResult.ErrorMessage)
        ' 323 is the EDIType that the history rows of SignDeliverybill carry, here and in
        ' SendErrorIsRecordedWhenTheApiIsDown.
        Assert.Equal(323, CInt(LastHis(oService)("EDIType")))
        Assert.Equal("客户签收数量反馈失败日期格式不正确: 2026-02-01 - 2026-02-30", CStr(LastHis(oService)("HisMsg")))
    End Sub

    <Fact>
    Public Sub SendErrorIsRecordedWhenTheApiIsDown()
        Dim oService As SysServer = Server()
        ' No WithApi here, so nothing listens on the port and sending fails. The history row gets
        ' HisResult 0 and the same prefix as a refusal, followed by whatever error text the
        ' failure produced.
        Dim oResult As EDIResult = Exec(oService, "TMS.SignDeliverybill", strKeyID:="2026-03-01", strMainKey:="2026-03-31")
        Assert.False(oResult.OK)
        Assert.NotEqual("", oResult.ErrorMessage)
        Dim drHis As DataRow = LastHis(oService)
        Assert.Equal(323, CInt(drHis("EDIType")))
        Assert.Equal(0, CInt(drHis("HisResult")))
        Assert.Equal("客户签收数量" & oResult.ErrorMessage, CStr(drHis("HisMsg")))
    End Sub
End Class
