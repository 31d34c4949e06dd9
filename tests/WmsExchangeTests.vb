''' <summary>The two hosts of the WMS exchange: the outsourcing side on HS (8700), the warehouse side on ZT (8701).</summary>
Public Class WmsHosts
    Implements IDisposable
    ''' <summary>
    ''' Both hosts are built with the fixture, so xUnit creates them once for the test class and
    ''' disposes them after its last test.
    ''' </summary>
    Private ReadOnly oOS As New Host.EDIHost(HS, 8700), oWMS As New Host.EDIHost(ZT, 8701)

    ''' <summary>
    ''' Both hosts must be listening before any test runs, because tests post to port 8700 or 8701
    ''' and check the effect on the other side's database.
    ''' </summary>
    Public Sub New()
        oOS.Start()
        oWMS.Start()
    End Sub

    ''' <summary>
    ''' Stops the hosts in the same order they were started, when xUnit disposes the class fixture.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        oOS.Stop()
        oWMS.Stop()
    End Sub
End Class

''' <summary>WMS exchange: modWMSIn, modWMSOut, modWMSOutSource.</summary>
Public Class WmsExchangeTests
    Implements IClassFixture(Of WmsHosts)

    ''' <summary>
    ''' Tests seed rows on one side and assert on the other, so each test uses both handles.
    ''' </summary>
    Private ReadOnly oHS As SysServer = Server(HS), oZT As SysServer = Server(ZT)

    ''' <summary>
    ''' The fixture parameter is never read; taking it makes xUnit create and start the two hosts
    ''' before the first test.
    ''' </summary>
    Public Sub New(ByVal oHosts As WmsHosts)
    End Sub

    Private Shared Function NewKey(ByVal strPrefix As String) As String
        ' Format "N" gives 32 hex digits with no hyphens, and the first 10 are kept. For example,
        ' prefix "M" gives an 11-character key, so each test's codes differ from those of every
        ' other run.
        Return strPrefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>A material on both sides: its number (the barcode is "B" and the number).</summary>
    Private Function NewMaterial() As String
        Dim strNo As String = NewKey("M")
        ' The same material row goes into both databases, so the cargo number a test uses exists
        ' on whichever side reads it.
        For Each oService As SysServer In {oHS, oZT}
            oService.DB_Exec("INSERT INTO MTMaterial (MaterialNo,MaterialBarCode,MaterialNameC) VALUES (@p0,@p1,@p2)", strNo, "B" & strNo, "货物" & strNo)
        Next
        Return strNo
    End Function

    ''' <summary>An approved order of the client CU901 in the warehouse WH901.</summary>
    Private Shared Function NewOrder(ByVal oService As SysServer, ByVal lInnerType As Integer, ByVal strBillCode As String, ByVal strCustomerCode As String) As Integer
        ' NewID returns the new order's ID, and the customer and stock rows reuse it as their key,
        ' one row each per order. Tests pass 200 for inbound orders and 250 for outbound ones.
        Dim lID As Integer = NewID(oService, "INSERT INTO SvcOrderBill (OrderBillCode,OBLInnerType,MBLCloseFlag,DepartmentNo,MBLNote) VALUES (@p0,@p1,1,'D01','')", strBillCode, lInnerType)
        ' strCustomerCode is the code the tests later use to find this order or its receipts on
        ' either side.
        oService.DB_Exec("INSERT INTO SvcOrderCustomer (OrderCustomerID,CustomerNo,CustomerCode) VALUES (@p0,'CU901',@p1)", lID, strCustomerCode)
        oService.DB_Exec("INSERT INTO SvcOrderStock (OrderStockID,StockCompanyNo,StockDate) VALUES (@p0,'WH901','2026-01-15')", lID)
        Return lID
    End Function

    <Fact>
    Public Sub OSExpOBLInCarriesTheInboundOrderToImpOBLIn()
        Dim strCode As String = NewKey("OSI"), strCargo As String = NewMaterial()
        Dim lID As Integer = NewOrder(oHS, 200, NewKey("B"), strCode)
        oHS.DB_Exec("INSERT INTO WMSInPreItem (OrderBillID,InPreItemCargoNo,InPreItemQty,InPreItemMatch1No) VALUES (@p0,@p1,5,'L1')", lID, strCargo)

        ' The export is triggered by posting to the outsourcing host, and its JSON reply must
        ' carry RetStatus "1".
        Assert.Contains("""RetStatus"":""1""", Post(8700, "method=WMS.OSExpOBLIn&keyid=" & lID, ""))
        ' The sent order is marked on the sending side with WebMBLFlag = 1.
        Assert.Equal(1, CInt(Value(oHS, "SELECT WebMBLFlag FROM SvcOrderBill WHERE OrderBillID=@p0", lID)))
        Assert.Contains("导入数据成功！", CStr(LastHis(oHS)("HisResultData")))
        ' On the warehouse side, the order's customer code arrives in InvoHead, which is how the
        ' new order is found.
        Dim lWMS As Integer = CInt(Value(oZT, "SELECT OrderCustomerID FROM SvcOrderCustomer WHERE InvoHead=@p0 AND CustomerNo='CU901'", strCode))
        Assert.Equal("WH901", Value(oZT, "SELECT StockCompanyNo FROM SvcOrderStock WHERE OrderStockID=@p0", lWMS))
        Assert.Equal(5D, CDec(Value(oZT, "SELECT InPreItemQty FROM WMSInPreItem WHERE OrderBillID=@p0 AND InPreItemCargoNo=@p1 AND InPreItemMatch1No='L1'", lWMS, strCargo)))
    End Sub

    <Fact>
    Public Sub ExpReceivedCarriesTheReceiptToOSImpReceived()
        Dim strCode As String = NewKey("RCV"), strCargo As String = NewMaterial()
        Dim lOrder As Integer = NewOrder(oHS, 200, NewKey("B"), strCode)
        oHS.DB_Exec("INSERT INTO WMSInPreItem (OrderBillID,InPreItemCargoNo,InPreItemQty) VALUES (@p0,@p1,4)", lOrder, strCargo)
        Dim lReceipt As Integer = NewID(oZT, "INSERT INTO WMSInMain (ConfirmFlag,InvoiceCode,WareHouseNo,InMainDate) VALUES (1,@p0,'WH901','2026-01-15 10:05:03')", strCode)
        oZT.DB_Exec("INSERT INTO WMSInItem (InMainID,InItemCargoNo,InItemQty,InItemPri) VALUES (@p0,@p1,4,2.5)", lReceipt, strCargo)

        ' This export starts on the warehouse host (8701), and its result is recorded in the
        ' outsourcing side's history.
        Assert.Contains("""RetStatus"":""1""", Post(8701, "method=WMS.ExpReceived&keyid=" & lReceipt, ""))
        ' After the export, the warehouse receipt has ImExType set to 1.
        Assert.Equal(1, CInt(Value(oZT, "SELECT ImExType FROM WMSInMain WHERE InMainID=@p0", lReceipt)))
        Dim drHis As DataRow = LastHis(oHS)
        Assert.Equal(1, CInt(drHis("HisResult")))
        Assert.Contains(strCode & "收货成功！", CStr(drHis("HisResultData")))
        Dim drIn As DataRow = oHS.DB_Query("SELECT InMainID,InMainDate FROM WMSInMain WHERE OrderBillID=@p0", lOrder).Rows(0)
        Assert.Equal(#2026-01-15 10:05:03#, CDate(drIn("InMainDate")))
        ' The received quantity 4 appears as the pallet detail's PalletInCount. The line is found
        ' through InItemMatch4No, which holds the order's customer code.
        Assert.Equal(4D, CDec(Value(oHS, "SELECT d.PalletInCount FROM WMSInItem i JOIN WMSPalletDtl d ON d.InItemID=i.InItemID WHERE i.InMainID=@p0 AND i.InItemCargoNo=@p1 AND i.InItemMatch4No=@p2", drIn("InMainID"), strCargo, strCode)))
    End Sub

    <Fact>
    Public Sub OSImpReceivedThatFailsLeavesNoEmptyReceiptAndSaysWhy()
        Dim strCode As String = NewKey("RCV"), strCargo As String = NewMaterial()
        Dim lOrder As Integer = NewOrder(oHS, 200, NewKey("B"), strCode)
        oHS.DB_Exec("INSERT INTO WMSInPreItem (OrderBillID,InPreItemCargoNo,InPreItemQty) VALUES (@p0,@p1,4)", lOrder, strCargo)
        ' Two lines that must each be refused. The first has no CgoNo. The second names the real
        ' cargo with Match1No "L9", while the seeded forecast line has no Match1No.
        For Each strItem As String In {"{""CgoName"":""纸箱""}", "{""CgoNo"":""" & strCargo & """,""CgoMatch1No"":""L9""}"}
            Assert.False(Exec(oHS, "WMS.OSImpReceived", "{""OrderCode"":""" & strCode & """,""CgoItems"":[" & strItem & "]}").OK)
        Next
        ' Neither refused message may leave a receipt header behind for the order.
        Assert.Equal(0, CInt(Value(oHS, "SELECT COUNT(*) FROM WMSInMain WHERE OrderBillID=@p0", lOrder)))
        ' A note longer than its column: the line is not saved, and the receipt says so.
        Dim oResult As EDIResult = Exec(oHS, "WMS.OSImpReceived", "{""OrderCode"":""" & strCode & """,""CgoItems"":[{""CgoNo"":""" & strCargo & """,""CgoNote"":""" & New String("n"c, 600) & """}]}")
        Assert.False(oResult.OK)
        ' The error message begins with the order code followed by the failure text.
        Assert.StartsWith(strCode & "收货失败！", oResult.ErrorMessage)
    End Sub

    <Fact>
    Public Sub OSExpOBLOutCarriesTheOutboundOrderToImpOBLOut()
        Dim strBill As String = NewKey("OSO"), strCargo As String = NewMaterial()
        ' Here the bill code, not the customer code, is the key that travels, so the customer code
        ' is just a fresh value.
        Dim lID As Integer = NewOrder(oHS, 250, strBill, NewKey("C"))
        oHS.DB_Exec("INSERT INTO WMSOutPreItem (OrderBillID,OutPreItemCargoNo,OutPreItemQty) VALUES (@p0,@p1,3)", lID, strCargo)

        Assert.Contains("""RetStatus"":""1""", Post(8700, "method=WMS.OSExpOBLOut&keyid=" & lID, ""))
        Assert.Equal(1, CInt(Value(oHS, "SELECT WebMBLFlag FROM SvcOrderBill WHERE OrderBillID=@p0", lID)))
        ' On the warehouse side, the outbound order is found by DRCode equal to the sending side's
        ' bill code, with type 250.
        Dim lWMS As Integer = CInt(Value(oZT, "SELECT OrderBillID FROM SvcOrderBill WHERE DRCode=@p0 AND OBLInnerType=250", strBill))
        Assert.Equal(3D, CDec(Value(oZT, "SELECT OutPreItemQty FROM WMSOutPreItem WHERE OrderBillID=@p0 AND OutPreItemCargoNo=@p1", lWMS, strCargo)))
    End Sub

    <Fact>
    Public Sub ExpReleasedCarriesTheReleaseToOSImpReleased()
        Dim strBill As String = NewKey("REL"), strCargo As String = NewMaterial()
        Dim lOrder As Integer = NewOrder(oHS, 250, strBill, NewKey("C"))
        oHS.DB_Exec("INSERT INTO WMSOutPreItem (OrderBillID,OutPreItemCargoNo,OutPreItemQty) VALUES (@p0,@p1,3)", lOrder, strCargo)
        ' This gives the outsourcing side stock to allocate from: an inbound line of 10 with a
        ' pallet detail holding 10.
        Dim lStockItem As Integer = NewID(oHS, "INSERT INTO WMSInItem (InItemCargoNo,InItemQty) VALUES (@p0,10)", strCargo)
        Dim lPalletDtl As Integer = NewID(oHS, "INSERT INTO WMSPalletDtl (InItemID,PalletInCount) VALUES (@p0,10)", lStockItem)
        ' The warehouse plan's TransportCode is the bill code, which links the release back to the
        ' order on the outsourcing side.
        Dim lPlan As Integer = NewID(oZT, "INSERT INTO WMSOutPreMain (OutMainID,TransportCode,WareHouseNo) VALUES (1,@p0,'WH901')", strBill)
        oZT.DB_Exec("INSERT INTO WMSOutPreItem (OutPreMainID,OutPreItemCargoNo,OutPreItemQty) VALUES (@p0,@p1,3)", lPlan, strCargo)

        Assert.Contains("""RetStatus"":""1""", Post(8701, "method=WMS.ExpReleased&keyid=" & lPlan, ""))
        Dim drHis As DataRow = LastHis(oHS)
        Assert.Equal(1, CInt(drHis("HisResult")))
        Assert.Contains(strBill & "自动配货成功!", CStr(drHis("HisResultData")))
        Dim lOSPlan As Integer = CInt(Value(oHS, "SELECT OutPreMainID FROM WMSOutPreMain WHERE OrderBillID=@p0", lOrder))
        ' All 3 released units are allocated from the single pallet detail seeded above.
        Assert.Equal(3D, CDec(Value(oHS, "SELECT AllocateQty FROM WMSAllocate WHERE OutPreMainID=@p0 AND PalletDtlID=@p1", lOSPlan, lPalletDtl)))
        ' The pallet detail's own AllocateQty now shows 3 of its 10 units as taken.
        Assert.Equal(3D, CDec(Value(oHS, "SELECT AllocateQty FROM WMSPalletDtl WHERE PalletDtlID=@p0", lPalletDtl)))
    End Sub

    <Fact>
    Public Sub OrderImpPicStoresTheDownloadedPicture()
        Dim strCode As String = NewKey("PIC")
        Dim lOrder As Integer = NewOrder(oHS, 200, NewKey("B"), strCode)
        Dim arrPic() As Byte = {255, 216, 255, 224, 1, 2, 3, 255, 217}
        ' The picture URL points at this listener on port 8702, so the download stays on the local
        ' machine.
        Using oPicServer As New Net.HttpListener
            oPicServer.Prefixes.Add("http://127.0.0.1:8702/")
            oPicServer.Start()
            ' GetContext blocks until a request arrives, so the reply runs on a pool thread while
            ' Exec makes the request. It answers exactly one request.
            Threading.ThreadPool.QueueUserWorkItem(
                Sub()
                    Dim oContext As Net.HttpListenerContext = oPicServer.GetContext()
                    oContext.Response.OutputStream.Write(arrPic, 0, arrPic.Length)
                    oContext.Response.Close()
                End Sub)
            Dim oResult As EDIResult = Exec(oHS, "WMS.OrderImpPic", "{""OrderCode"":""" & strCode & """,""PicUrl"":""http://127.0.0.1:8702/pics/dock.jpg"",""PicNote"":""到货""}")
            ' This check runs inside the Using block, while the listener is still open.
            Assert.True(oResult.OK, oResult.ErrorMessage)
        End Using
        Dim drPic As DataRow = oHS.DB_Query("SELECT PicFileName,PicNote FROM SvcOrderPic WHERE OrderBillID=@p0", lOrder).Rows(0)
        ' The stored name ends with "_dock.jpg", the last URL segment with something in front of
        ' it.
        Assert.EndsWith("_dock.jpg", CStr(drPic("PicFileName")))
        Assert.Equal("到货", drPic("PicNote"))
        ' PicFileName is joined to system value 10210 to form the path on disk.
        Dim strFile As String = oHS.DB_GetSystemValue(10210) & CStr(drPic("PicFileName"))
        Assert.Equal(arrPic, IO.File.ReadAllBytes(strFile))
        ' The downloaded file is removed once its bytes are checked.
        IO.File.Delete(strFile)
        ' The history row's MainKey is the order's customer code from the message.
        Assert.Equal(strCode, LastHis(oHS)("MainKey"))
    End Sub

    <Fact>
    Public Sub ImpOBLInOutCreatesBothOrdersAndTheirPlans()
        Dim strMove As String = NewKey("MV"), strCargo As String = NewMaterial(), strUnknown As String = NewKey("X")
        ' The placeholders fill BWART, SHKZG, the material number after a "000" prefix, and ERFMG
        ' in that order. All lines share the move number and CHARG "0007".
        Dim strItem As String = "<E1MBXYI><BWART>{0}</BWART><SHKZG>{1}</SHKZG><LGORT>0001</LGORT><SMBLN>" & strMove &
            "</SMBLN><SMBLP>1</SMBLP><MATNR>000{2}</MATNR><CHARG>0007</CHARG><ERFMG>{3}</ERFMG><ERFME>PC</ERFME></E1MBXYI>"
        ' There are four lines: 6, 1 (of an unknown material) and 1 of type 301/S, then 2 of the
        ' test cargo of type 302/H.
        Dim strXML As String = "<WMMBID02><IDOC><E1MBXYH><BUDAT>2026-01-15</BUDAT><BKTXT>2026-01-16</BKTXT>" &
            String.Format(strItem, "301", "S", strCargo, 6) & String.Format(strItem, "301", "S", strUnknown, 1) &
            String.Format(strItem, "301", "S", strCargo, 1) & String.Format(strItem, "302", "H", strCargo, 2) & "</E1MBXYH></IDOC></WMMBID02>"

        Dim oResult As EDIResult = Exec(oZT, "WMS.ImpOBLInOut", strXML)
        Assert.True(oResult.OK, oResult.ErrorMessage)
        ' On success, the reply text is carried in ErrorMessage.
        Assert.Equal("导入出库数据成功！", oResult.ErrorMessage)
        ' Ordering by OBLInnerType puts the order that holds the receipt in row 0 and the one with
        ' the outbound plan in row 1.
        Dim dtOrders As DataTable = oZT.DB_Query("SELECT b.OrderBillID,b.OBLInnerType,b.MBLNote FROM SvcOrderBill b JOIN SvcOrderCustomer c ON c.OrderCustomerID=b.OrderBillID WHERE c.CustomerCode=@p0 ORDER BY b.OBLInnerType", strMove)
        Assert.Equal(2, dtOrders.Rows.Count)
        ' The note is BKTXT, then "/", then the material number that has no MTMaterial row.
        Assert.Equal("2026-01-16/" & strUnknown, dtOrders.Rows(0)("MBLNote"))
        Assert.Equal(1, CInt(Value(oZT, "SELECT COUNT(*) FROM SysAccLog WHERE OrderBillID=@p0 AND B2CExpressID=-1", dtOrders.Rows(0)("OrderBillID"))))
        ' The three 301/S lines add up to 6 + 1 + 1 = 8, so the line with the unknown material is
        ' still received.
        Assert.Equal(8D, CDec(Value(oZT, "SELECT SUM(i.InItemQty) FROM WMSInMain m JOIN WMSInItem i ON i.InMainID=m.InMainID WHERE m.OrderBillID=@p0", dtOrders.Rows(0)("OrderBillID"))))
        ' The 302/H line becomes a plan line of 2, and CHARG "0007" is stored in Match1No as "7".
        Assert.Equal(2D, CDec(Value(oZT, "SELECT i.OutPreItemQty FROM WMSOutPreMain m JOIN WMSOutPreItem i ON i.OutPreMainID=m.OutPreMainID WHERE m.OrderBillID=@p0 AND i.OutPreItemCargoNo=@p1 AND i.OutPreItemMatch1No='7'", dtOrders.Rows(1)("OrderBillID"), strCargo)))
    End Sub

    <Theory>
    <InlineData("WMS.ImpOBLIn", "{""WareHouseNo"":""Example Warehouse Co."",""CustomerNo"":""Sample Client Co.""}", "订单号不能为空！")>
    <InlineData("WMS.ImpOBLIn", "{""WareHouseNo"":""Example Warehouse Co."",""CustomerNo"":""Nobody Co."",""OrderCode"":""N1""}", "解析没有对应的委托客户错误！")>
    <InlineData("WMS.ImpOBLOut", "{""WareHouseNo"":""Example Warehouse Co."",""CustomerNo"":""Sample Client Co.""}", "订单号不能为空！")>
    <InlineData("WMS.ImpOBLOut", "{""WareHouseNo"":""Example Warehouse Co."",""CustomerNo"":""Nobody Co."",""OrderCode"":""N1""}", "没有对应的委托客户！")>
    <InlineData("WMS.OSImpReceived", "{""InDate"":""2026-01-15""}", "报文未找到OrderCode字段！")>
    <InlineData("WMS.OSImpReleased", "{}", "报文未找到OrderCode字段！")>
    Public Sub ReceiveRefusesAMessageWithoutOrderCodeOrClient(ByVal strMethod As String, ByVal strJson As String, ByVal strMessage As String)
        ' Every case runs on the warehouse side, and each message must be refused with the exact
        ' text given.
        Dim oResult As EDIResult = Exec(oZT, strMethod, strJson)
        Assert.False(oResult.OK)
        Assert.Equal(strMessage, oResult.ErrorMessage)
    End Sub

    <Theory>
    <InlineData("WMS.ImpOBLIn")>
    <InlineData("WMS.ImpOBLOut")>
    Public Sub ReceiveRefusesARepeatedOrderCode(ByVal strMethod As String)
        Dim strCode As String = NewKey("DUP")
        Dim strJson As String = "{""WareHouseNo"":""Example Warehouse Co."",""CustomerNo"":""Sample Client Co."",""SubCustomerNo"":""S9"",""OrderCode"":""" & strCode & """}"
        Dim oResult As EDIResult = Exec(oZT, strMethod, strJson)
        Assert.True(oResult.OK, oResult.ErrorMessage)
        ' MainID of the result is the new order's ID, which is also its customer row's key.
        Assert.Equal("S9", Value(oZT, "SELECT SubCustomerNo FROM SvcOrderCustomer WHERE OrderCustomerID=@p0", oResult.MainID))
        ' The same JSON is sent again, so its OrderCode repeats.
        oResult = Exec(oZT, strMethod, strJson)
        Assert.False(oResult.OK)
        Assert.Equal("订单号" & strCode & "已经存在！", oResult.ErrorMessage)
        ' The refusal is written to history with HisResult 0.
        Assert.Equal(0, CInt(LastHis(oZT)("HisResult")))
    End Sub

    <Theory>
    <InlineData("WMS.ImpOBLIn", "InPreItemNote")>
    <InlineData("WMS.ImpOBLOut", "OutPreItemNote")>
    Public Sub ReceiveRefusesAnOrderWhoseLineCannotBeSaved(ByVal strMethod As String, ByVal strColumn As String)
        ' Only the second of the two lines carries a 600-character note. The whole order must be
        ' refused, and the error must name the note column of the line table.
        Dim strJson As String = "{""WareHouseNo"":""Example Warehouse Co."",""CustomerNo"":""Sample Client Co."",""OrderCode"":""" & NewKey("LN") &
            """,""CgoItems"":[{""CgoNo"":""M1""},{""CgoNo"":""M2"",""CgoNote"":""" & New String("n"c, 600) & """}]}"
        Dim oResult As EDIResult = Exec(oZT, strMethod, strJson)
        Assert.False(oResult.OK)
        Assert.Contains(strColumn, oResult.ErrorMessage)
        Assert.Equal(0, CInt(LastHis(oZT)("HisResult")))
    End Sub
End Class
