''' <summary>
''' WMS.ExpStockList, WMS.ImpMateril, B2C.ImpExpress and the inner EDI pairs
''' Inner.TMS2WMSIn → Inner.WMSImpOBLIn (HS host 8710 → ZT host 8711) and Inner.WMS2TMS → Inner.TMSImpOBL
''' (ZT → HS). The stock list goes to the stand-in on 8712 (stubs/Partners/StockListServer.vb).
''' </summary>
Public Class StockInnerTests
    ''' <summary>
    ''' Counter that Uniq appends, so two keys made in the same millisecond still differ. Test
    ''' parallelization is turned off for the assembly, so no two tests race on this shared
    ''' increment.
    ''' </summary>
    Private Shared lSeq As Integer = 0

    ''' <summary>A key no earlier run used.</summary>
    Private Shared Function Uniq() As String
        lSeq += 1
        ' Ticks \ 10000 is milliseconds; Mod keeps the last 11 digits, and the counter is
        ' appended. If Ticks \ 10000 is 63,812,345,678,901, the Mod leaves 12,345,678,901, and the
        ' first call returns "123456789011". The time part keeps keys from different runs apart,
        ' and the counter keeps calls within one run apart.
        Return (DateTime.Now.Ticks \ 10000 Mod 100000000000L).ToString() & lSeq
    End Function

    ''' <summary>
    ''' Takes the same path as Exec in TestDb but fills ClientNo instead of data content, which
    ''' methods keyed by the calling user need. OK is the return value of EDIExecMethod, and the
    ''' rest of the result is what that call filled in.
    ''' </summary>
    Private Shared Function Run(ByVal oService As SysServer, ByVal strMethod As String, ByVal strClientNo As String) As EDIResult
        Dim oResult As New EDIResult
        oResult.OK = NewInterface(oService).EDIExecMethod(New EDIReceive With {.Method = strMethod, .ClientNo = strClientNo}, oResult)
        Return oResult
    End Function

    ''' <summary>Posts strQuery to the host on lPort while both hosts (HS 8710, ZT 8711) serve; its reply.</summary>
    Private Shared Function PostBetweenHosts(ByVal strQuery As String, ByVal lPort As Integer) As Newtonsoft.Json.Linq.JObject
        ' Both hosts must listen, because the one posted to sends the order on to the other. The
        ' ports are fixed, so each call has to stop both hosts before the next call starts them
        ' again.
        Dim oHS As New Host.EDIHost(HS, 8710), oZT As New Host.EDIHost(ZT, 8711)
        oHS.Start() : oZT.Start()
        Try
            ' Post sends an empty body, so the whole request rides in the query string. A reply
            ' that is not JSON throws here, and the Finally still stops both hosts.
            Return Newtonsoft.Json.Linq.JObject.Parse(Post(lPort, strQuery, ""))
        Finally
            oHS.Stop() : oZT.Stop()
        End Try
    End Function

    <Fact>
    Public Sub StockListOfTheClientsCustomerIsPosted()
        ' Every row below is keyed by u, so repeated runs on the same database don't collide.
        Dim oService As SysServer = Server(), u As String = Uniq()
        ' The employee U<u> is the client; its MTCustomerNo C<u> is the customer whose stock gets
        ' listed.
        oService.DB_Exec("INSERT INTO MTEmployee (EmployeeNo,MTCustomerNo) VALUES (@p0,@p1)", "U" & u, "C" & u)
        oService.DB_Exec("INSERT INTO MTObject (ObjectNo,ObjectNameC) VALUES (@p0,'十号仓')", "W" & u)
        oService.DB_Exec("INSERT INTO MTMaterial (MaterialNo,MaterialBarCode,MaterialNameC) VALUES (@p0,@p1,'矿泉水')", "M" & u, "B" & u)
        ' A random id well above small auto ids; the upper bound leaves room for the +1 below
        ' within Integer range.
        Dim lInMainID As Integer = New Random().Next(100000000, 2000000000)
        ' Two receipts for the same customer and warehouse: the first is confirmed and the second
        ' is not.
        oService.DB_Exec("INSERT INTO WMSInMain (InMainID,InCustomerNo,WareHouseNo,ConfirmFlag) VALUES (@p0,@p1,@p2,1),(@p0+1,@p1,@p2,0)", lInMainID, "C" & u, "W" & u)
        ' Stock per line is in qty minus out qty: (100-30)+(20-0)=90 on the confirmed receipt. The
        ' 999 sits on the unconfirmed receipt, so an expected total of 90 proves it is left out.
        oService.DB_Exec("INSERT INTO WMSInItem (InMainID,InItemCargoNo,InItemQty,InItemOutQty) VALUES (@p0,@p1,100,30),(@p0,@p1,20,0),(@p0+1,@p1,999,0)", lInMainID, "M" & u)
        ' Started before the run so the export has a receiver; Received collects each body it got.
        Dim oPartner As New Fennoza.Partners.StockListServer
        oPartner.Start()
        Try
            Dim oResult As EDIResult = Run(oService, "WMS.ExpStockList", "U" & u)
            Assert.True(oResult.OK)
            ' Last() is the body of the newest post, a JSON array of stock lines.
            Dim arrSent As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(oPartner.Received.Last())
            ' Both lines share customer, warehouse and barcode, so they arrive merged into one
            ' row.
            Assert.Single(arrSent)
            Assert.Equal("C" & u, CStr(arrSent(0)("CustomerNo")))
            ' The warehouse name comes from MTObject and the barcode from MTMaterial, not from the
            ' receipt rows.
            Assert.Equal("十号仓", CStr(arrSent(0)("WareHouseName")))
            Assert.Equal("B" & u, CStr(arrSent(0)("CgoBarCode")))
            Assert.Equal(90D, CDec(arrSent(0)("CgoQty")))
            ' The history row of this export has type 420 and flag 1, and it stores the receiver's
            ' reply as its result data.
            Dim drHis As DataRow = LastHis(oService)
            Assert.Equal(420, CInt(drHis("EDIType")))
            Assert.Equal(1, CInt(drHis("HisFlag")))
            Assert.Contains("received 1 lines", CStr(drHis("HisResultData")))
        Finally
            ' Stopped in Finally so a failed assertion doesn't leave the port taken for later
            ' tests.
            oPartner.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StockListOfAClientWithoutCustomerIsRefused()
        Dim oService As SysServer = Server(), u As String = Uniq()
        ' The employee exists but its customer number is blank, so the export stops before any
        ' post and no receiver needs to run.
        oService.DB_Exec("INSERT INTO MTEmployee (EmployeeNo,MTCustomerNo) VALUES (@p0,'')", "U" & u)
        Dim oResult As EDIResult = Run(oService, "WMS.ExpStockList", "U" & u)
        Assert.False(oResult.OK)
        Assert.Equal("用户对应的客户不能为空!", oResult.ErrorMessage)
        ' The refusal is still written to history, with result 0.
        Assert.Equal(0, CInt(LastHis(oService)("HisResult")))
    End Sub

    <Fact>
    Public Sub MaterialXmlCreatesTheMaterialWithItsPackageThenUpdatesIt()
        ' The key doubles as MATNR, which the import stores as the barcode that the query below
        ' selects on.
        Dim oService As SysServer = Server(), u As String = "MAT" & Uniq()
        ' The import takes the name from TDLINE and the keep temperature from TEMPB. The gross
        ' weight BRGEW 12.5 becomes the package weight, and the E1MARMM pair 24/2 becomes the
        ' package minimum.
        Dim strXml As String = "<xsd:schema xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><MATMAS05><IDOC><E1MARAM><MATNR>" & u &
            "</MATNR><MEINS>CAR</MEINS><BRGEW>12.5</BRGEW><NTGEW>11.8</NTGEW><TEMPB>2-8C</TEMPB><E1MARMM><MEINH>PC</MEINH><UMREZ>24</UMREZ><UMREN>2</UMREN></E1MARMM>" &
            "<E1MTXHM><E1MTXLM><TDLINE>Cold milk</TDLINE></E1MTXLM></E1MTXHM><E1MBEWM><BKLAS>3100</BKLAS></E1MBEWM></E1MARAM></IDOC></MATMAS05></xsd:schema>"
        ' Joins material to package, so a material without a package makes Rows(0) below fail.
        Dim strSQL As String = "SELECT m.MaterialNo,m.MaterialNameC,m.KeepTempliture,p.WTCount,p.MinCount,p.MaterialNo PkgMaterialNo FROM MTMaterial m JOIN WMSMTPackage p ON p.WMSPackageID=m.WMSPackageID WHERE m.MaterialBarCode=@p0"
        Dim oResult As EDIResult = Exec(oService, "WMS.ImpMateril", strXml)
        Assert.True(oResult.OK, oResult.ErrorMessage)
        Dim dr As DataRow = oService.DB_Query(strSQL, u).Rows(0)
        Assert.Equal("Cold milk", dr("MaterialNameC"))
        Assert.Equal("2-8C", dr("KeepTempliture"))
        Assert.Equal(12.5D, CDec(dr("WTCount")))
        ' MinCount is UMREZ divided by UMREN: 24 / 2 = 12.
        Assert.Equal(12D, CDec(dr("MinCount")))
        ' The package row points back at the material it was made for.
        Assert.Equal(dr("MaterialNo"), dr("PkgMaterialNo"))
        ' A second import of the same MATNR, with a new name and a new gross weight. Only BRGEW
        ' holds "12.5", so only the weight changes.
        Assert.True(Exec(oService, "WMS.ImpMateril", strXml.Replace("Cold milk", "Cold milk 1L").Replace("12.5", "13")).OK)
        Dim dt As DataTable = oService.DB_Query(strSQL, u)
        ' There is still one material-and-package row for the barcode, so the import updated the
        ' rows instead of adding new ones.
        Assert.Single(dt.Rows)
        Assert.Equal(dr("MaterialNo"), dt.Rows(0)("MaterialNo"))
        Assert.Equal("Cold milk 1L", dt.Rows(0)("MaterialNameC"))
        Assert.Equal(13D, CDec(dt.Rows(0)("WTCount")))
        ' The package's RemberCode holds the MATNR, and there is still exactly one such package.
        Assert.Equal(1, CInt(oService.DB_Query("SELECT COUNT(*) FROM WMSMTPackage WHERE RemberCode=@p0", u).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub B2CParcelIsImportedWithItsLinesAndARepeatIsRefused()
        Dim oService As SysServer = Server(), u As String = Uniq()
        ' Only barcode B<u> is in master data. The second line's CgoNo N<u> is not, so that line
        ' keeps the name the JSON gives.
        oService.DB_Exec("INSERT INTO MTMaterial (MaterialNo,MaterialBarCode,MaterialNameC) VALUES (@p0,@p1,'饼干')", "M" & u, "B" & u)
        ' The stored names carry one more trailing character than the JSON names below. The
        ' province and city assertions still expect these rows, so the lookup does not need equal
        ' names.
        oService.DB_Exec("INSERT INTO MTProvince (ProvinceNo,ProvinceNameC) VALUES (@p0,@p1)", "P" & u, "省" & u & "省")
        oService.DB_Exec("INSERT INTO MTCity (CityNo,CityNameC) VALUES (@p0,@p1)", "T" & u, "市" & u & "市")
        ' Two lines with quantities 3 and 2 and weights 1.5 and 0.5; the numbers are sent as JSON
        ' strings.
        Dim strJson As String = "{""CustomerNo"":""C" & u & """,""WareHouseNo"":""W1"",""OrderCode"":""E" & u & """,""CnName"":""李四""," &
            """CnProvinceName"":""省" & u & """,""CnCityName"":""市" & u & """,""CgoItems"":[{""CgoBarCode"":""B" & u & """,""CgoQty"":""3"",""CgoWt"":""1.5"",""CgoPrice"":""2.5""}," &
            "{""CgoNo"":""N" & u & """,""CgoName"":""纸箱"",""CgoQty"":""2"",""CgoWt"":""0.5"",""CgoPrice"":""1""}]}"
        Dim oResult As EDIResult = Exec(oService, "B2C.ImpExpress", strJson)
        Assert.True(oResult.OK, oResult.ErrorMessage)
        Dim dr As DataRow = oService.DB_Query("SELECT * FROM B2CExpress WHERE B2CTraceCode=@p0", "E" & u).Rows(0)
        ' The result's MainID is the id of the new B2CExpress row.
        Assert.Equal(oResult.MainID, CInt(dr("ExpressID")))
        Assert.Equal("P" & u, dr("B2CToProvinceNo"))
        Assert.Equal("T" & u, dr("B2CToCityNo"))
        ' The totals are plain sums of the lines: 3+2=5 and 1.5+0.5=2. Weight is not multiplied by
        ' quantity, which would give 5.5.
        Assert.Equal(5D, CDec(dr("B2CStockQty")))
        Assert.Equal(2D, CDec(dr("B2CStockWt")))
        Dim dtItems As DataTable = oService.DB_Query("SELECT OutPreItemCargoNo,OutPreItemCargoName FROM WMSOutPreItem WHERE ExpressID=@p0 ORDER BY WMSOutPreItemID", oResult.MainID)
        Assert.Equal(2, dtItems.Rows.Count)
        ' The barcode line is stored under the material number and name from MTMaterial.
        Assert.Equal("M" & u, dtItems.Rows(0)(0))
        Assert.Equal("饼干", dtItems.Rows(0)(1))
        ' The import is logged as history type 422.
        Assert.Equal(422, CInt(LastHis(oService)("EDIType")))
        ' The same JSON again: the order code already exists, so the import is refused and the
        ' error names the code.
        oResult = Exec(oService, "B2C.ImpExpress", strJson)
        Assert.False(oResult.OK)
        Assert.Equal("订单号E" & u & "已经存在！", oResult.ErrorMessage)
    End Sub

    <Theory>
    <InlineData("B2C.ImpExpress", "OutPreItemNote")>
    <InlineData("Inner.WMSImpOBLIn", "InPreItemNote")>
    <InlineData("Inner.TMSImpOBL", "CargoItemNote")>
    Public Sub ImportRefusesAnOrderWhoseLineCannotBeSaved(ByVal strMethod As String, ByVal strColumn As String)
        Dim oService As SysServer = Server(), u As String = Uniq()
        ' The first line is valid. The second carries a 600-character note, too long for the note
        ' column each method writes, so saving fails on a later line of an order already under
        ' way.
        Dim strJson As String = "{""CustomerNo"":""C10A"",""WareHouseNo"":""WH01"",""OrderCode"":""L" & u & """,""CgoItems"":[{""CgoNo"":""M1"",""CgoQty"":""1""}," &
            "{""CgoNo"":""M2"",""CgoQty"":""1"",""CgoNote"":""" & New String("n"c, 600) & """}]}"
        Dim oResult As EDIResult = Exec(oService, strMethod, strJson)
        Assert.False(oResult.OK)
        ' The error names the column that failed, and the whole order is refused, not just the bad
        ' line.
        Assert.Contains(strColumn, oResult.ErrorMessage)
        ' Even the refused import leaves a history row, with result 0.
        Assert.Equal(0, CInt(LastHis(oService)("HisResult")))
    End Sub

    <Fact>
    Public Sub MaterialWhosePackageCannotBeSavedIsRefused()
        Dim oService As SysServer = Server(), u As String = "MAT" & Uniq()
        ' A 120-character unit is too long for the PackageStyle column the package is written
        ' with, so the material import fails.
        Dim oResult As EDIResult = Exec(oService, "WMS.ImpMateril", "<xsd:schema xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><MATMAS05><IDOC><E1MARAM><MATNR>" & u &
            "</MATNR><MEINS>" & New String("C"c, 120) & "</MEINS></E1MARAM></IDOC></MATMAS05></xsd:schema>")
        Assert.False(oResult.OK)
        ' The error names the package column that could not be saved.
        Assert.Contains("PackageStyle", oResult.ErrorMessage)
    End Sub

    <Fact>
    Public Sub TMS2WMSInCarriesTheOrderIntoTheInboundPlanOnce()
        ' One service per database; u keys every row so repeated runs don't collide.
        Dim oHS As SysServer = Server(HS), oZT As SysServer = Server(ZT), u As String = Uniq()
        ' NewID returns the auto id, which the customer and cargo rows below use as their key.
        Dim lID As Integer = NewID(oHS, "INSERT INTO SvcOrderBill (OrderBillCode,DepartmentNo,OrderBillNote) VALUES (@p0,'D01','到仓请联系')", "TMS" & u)
        ' The customer row shares the order's id; its CustomerCode PO<u> is what the reply echoes
        ' as RetOrderCode.
        oHS.DB_Exec("INSERT INTO SvcOrderCustomer (OrderCustomerID,CustomerNo,CustomerCode) VALUES (@p0,'C10A',@p1)", lID, "PO" & u)
        oHS.DB_Exec("INSERT INTO TrkCargoItem (OrderBillID,TrkCargoNo,TrkCargoName,CargoItemQty,CargoItemWT,CargoItemPri,CargoItemRow) VALUES (@p0,'M1','矿泉水',3,1.5,2.5,'1'),(@p0,'M2','饼干',2,0.4,10,'2')", lID)
        ' Posted to HS, which sends the order to ZT; the reply carries the ZT id, its flow number
        ' and a status.
        Dim oReply As Newtonsoft.Json.Linq.JObject = PostBetweenHosts("method=Inner.TMS2WMSIn&keyid=" & lID, 8710)
        Assert.Equal("1", CStr(oReply("RetStatus")))
        Assert.Equal("PO" & u, CStr(oReply("RetOrderCode")))
        Dim lToID As Integer = CInt(oReply("RetID"))
        ' Reads the ZT order by RetID, with its stock and customer rows joined by id.
        Dim dr As DataRow = oZT.DB_Query("SELECT b.OBLInnerType,b.OrderBillCode,b.MBLNote,s.StockCompanyNo,s.StockDate,c.CustomerCode FROM SvcOrderBill b JOIN SvcOrderStock s ON s.OrderStockID=b.OrderStockID JOIN SvcOrderCustomer c ON c.OrderCustomerID=b.OrderCustomerID WHERE b.OrderBillID=@p0", lToID).Rows(0)
        Assert.Equal(200, CInt(dr("OBLInnerType")))
        ' ZT gives the order its own flow number instead of the HS code TMS<u>.
        Assert.Equal(CStr(oReply("RetFlowNo")), dr("OrderBillCode"))
        Assert.Equal("PO" & u, dr("CustomerCode"))
        Assert.Equal("WH01", dr("StockCompanyNo"))
        ' The HS history of the send has type 100 and result 1, and it stores the sent JSON as
        ' HisData.
        Dim drSent As DataRow = LastHis(oHS)
        Assert.Equal(100, CInt(drSent("EDIType")))
        Assert.Equal(1, CInt(drSent("HisResult")))
        ' The OrderInDate that HS sent is stored as the ZT stock date.
        Assert.Equal(CDate(Newtonsoft.Json.Linq.JObject.Parse(CStr(drSent("HisData")))("OrderInDate")), CDate(dr("StockDate")))
        ' One inbound plan item per HS cargo line, so two.
        Assert.Equal(2, CInt(oZT.DB_Query("SELECT COUNT(*) FROM WMSInPreItem WHERE OrderBillID=@p0", lToID).Rows(0)(0)))
        Assert.Equal(1, CInt(oZT.DB_Query("SELECT COUNT(*) FROM SysAccLog WHERE OrderBillID=@p0 AND B2CExpressID=-1", lToID).Rows(0)(0)))
        Assert.Equal(1, CInt(oZT.DB_Query("SELECT COUNT(*) FROM SysEDIOpMain WHERE EDIType=423 AND MainID=@p0 AND EDIStatus=1", lToID).Rows(0)(0)))
        ' HS keeps a type 510 link from its order to the ZT order, holding the ZT flow number.
        ' That link is what the second post finds.
        Assert.Equal(oReply("RetFlowNo").ToString(), CStr(oHS.DB_Query("SELECT ToCode FROM SysEDIOpInner WHERE InnerMstType=510 AND FromID=@p0 AND ToID=@p1", lID, lToID).Rows(0)(0)))
        ' Posting the same order again is refused with status 0.
        oReply = PostBetweenHosts("method=Inner.TMS2WMSIn&keyid=" & lID, 8710)
        Assert.Equal("0", CStr(oReply("RetStatus")))
        Assert.Equal("已做过内部EDI，不可重复操作!", CStr(oReply("RetMsg")))
    End Sub

    <Fact>
    Public Sub WMS2TMSCarriesTheOutboundPlanIntoATransportOrder()
        Dim oHS As SysServer = Server(HS), oZT As SysServer = Server(ZT), u As String = Uniq()
        ' A ZT order with sales number SALE10, which must reach the HS transport order.
        Dim lOrderID As Integer = NewID(oZT, "INSERT INTO SvcOrderBill (OrderBillCode,SalesNo) VALUES (@p0,'SALE10')", "OUT" & u)
        ' The warehouse's addresses are master data both sides hold under the same id.
        Dim lAddrID As Integer = 1 + Math.Max(CInt(oHS.DB_Query("SELECT IFNULL(MAX(ObjAddressID),0) FROM TsObjAddress").Rows(0)(0)), CInt(oZT.DB_Query("SELECT IFNULL(MAX(ObjAddressID),0) FROM TsObjAddress").Rows(0)(0)))
        ' lAddrID is one past the highest address id on either side, so both inserts can use it.
        ' The type 5 row at lAddrID+1 is the one that becomes the shipper.
        For Each o As SysServer In {oHS, oZT}
            o.DB_Exec("INSERT INTO TsObjAddress (ObjAddressID,ObjectNo,AddressType,Address,Contactor) VALUES (@p0,@p1,4,'后门',''),(@p0+1,@p1,5,'仓库路1号','赵六')", lAddrID, "W" & u)
        Next
        ' The plan carries customer code SO<u> and is linked to the ZT order. Its delivery address
        ' and buyer contact become the consignee fields.
        Dim lPlanID As Integer = NewID(oZT, "INSERT INTO WMSOutPreMain (OutPreMainFlowNo,CustomerCode,OrderBillID,WareHouseNo,PreOutCustomerNo,PreSendAddr,BuyAgentContactorName) VALUES (@p0,@p1,@p2,@p3,'C10A','上海市10号','孙八')",
                                       "OP" & u, "SO" & u, lOrderID, "W" & u)
        oZT.DB_Exec("INSERT INTO WMSOutPreItem (OutPreMainID,OutPreItemCargoNo,OutPreItemQty,OutPreItemTolWt,OutPreItemCode,OutPreItemLength) VALUES (@p0,'M1',4,2,'L1',30)", lPlanID)
        ' Posted to ZT on 8711, which sends the plan to HS.
        Dim oReply As Newtonsoft.Json.Linq.JObject = PostBetweenHosts("method=Inner.WMS2TMS&keyid=" & lPlanID, 8711)
        Assert.Equal("1", CStr(oReply("RetStatus")))
        Dim lToID As Integer = CInt(oReply("RetID"))
        Dim dr As DataRow = oHS.DB_Query("SELECT b.OBLInnerType,b.OrderBillCode,b.SalesNo,c.CustomerCode,h.ShipperNo,h.Shipper,h.ShipperPersonNo,h.Consignee,h.ConsigneePerson FROM SvcOrderBill b " &
                                         "JOIN SvcOrderCustomer c ON c.OrderCustomerID=b.OrderCustomerID JOIN SvcOrderShipper h ON h.OrderShipperID=b.OrderShipperID WHERE b.OrderBillID=@p0", lToID).Rows(0)
        ' The HS order gets type 182 and HS's own flow number.
        Assert.Equal(182, CInt(dr("OBLInnerType")))
        Assert.Equal(CStr(oReply("RetFlowNo")), dr("OrderBillCode"))
        Assert.Equal("SALE10", dr("SalesNo"))
        Assert.Equal("SO" & u, dr("CustomerCode"))
        ' ShipperNo is the id of the type 5 address as text, and Shipper and ShipperPersonNo are
        ' its address and contact. The type 4 row is passed over.
        Assert.Equal(CStr(lAddrID + 1), dr("ShipperNo"))
        Assert.Equal("仓库路1号", dr("Shipper"))
        Assert.Equal("赵六", dr("ShipperPersonNo"))
        Assert.Equal("上海市10号", dr("Consignee"))
        Assert.Equal("孙八", dr("ConsigneePerson"))
        ' OutPreItemCode L1 lands in CargoItemRow, and length 30 lands in CargoItemLen.
        Dim drItem As DataRow = oHS.DB_Query("SELECT TrkCargoNo,CargoItemQty,CargoItemWT,CargoItemRow,CargoItemLen FROM TrkCargoItem WHERE OrderBillID=@p0", lToID).Rows(0)
        Assert.Equal("M1", drItem("TrkCargoNo"))
        Assert.Equal(4D, CDec(drItem("CargoItemQty")))
        Assert.Equal("L1", drItem("CargoItemRow"))
        Assert.Equal(30D, CDec(drItem("CargoItemLen")))
        ' HS records type 424 on the new order, and ZT keeps a type 500 link from the plan to that
        ' order.
        Assert.Equal(1, CInt(oHS.DB_Query("SELECT COUNT(*) FROM SysEDIOpMain WHERE EDIType=424 AND MainID=@p0 AND EDIStatus=1", lToID).Rows(0)(0)))
        Assert.Equal(1, CInt(oZT.DB_Query("SELECT COUNT(*) FROM SysEDIOpInner WHERE InnerMstType=500 AND FromID=@p0 AND ToID=@p1", lPlanID, lToID).Rows(0)(0)))
    End Sub
End Class
