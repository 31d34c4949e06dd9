' Stand-in for the maker's AWTruckMain library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWTruckMain

    Public Enum TransTaskTypeDefine
        目的仓收货
    End Enum

    Public Class TrkCarBill
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property CarBillStatus As Integer
        Public Property TrkCarBillID As Integer
        Public Property CarBillCode As String
        Public Property TruckCarrierNo As String
        Public Property DepartmentNo As String
        Public Property CostFeeGrpNo As String
        Public Property LocLoadNo As String
        Public Property LocDestNo As String
        Public Property CarBillLinerNo As String
        Public Property ReceiptType As Integer
        Public Property TruckContact As String
        Public Property TruckTel As String
        Public Property TruckEmail As String
        Public Property CarSealCode As String
        Public Property CarCode As String
        Public Property CarBodyCode As String
        Public Property CarTypeNo As String
        Public Property EscortNo As String
        Public Property DriverNo As String
        Public Property DriverMobile As String
        Public Property ReceiptCode As String
        Public Property SubDriverNo As String
        Public Property CarTotalQty As Double
        Public Property CarTotalWT As Double
        Public Property CarTotalVol As Double
        Public Property CarTotalPkg As Double
        Public Property CarPreDepartDate As Date
        Public Property CarActDepartDate As Date
        Public Property CarPreArrDate As Date
        Public Property CarActArrDate As Date
        Public Property CarPreOutStkDate As Date
        Public Property CarBillType As Integer
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property StowageFlag As Integer
        Public Property StowagePersonNo As String
        Public Property StowageDate As Date
        Public Property CarRoadType As Integer
        Public Property CarBillOpType As Integer
        Public Property CarBillNote As String
        Public Property CarBillFlowNo As String
        ''' <summary>Saves the bill; a new one first gets its number, CarBillFlowNo, from series 1310.</summary>
        Public Overrides Function SaveToDB() As Boolean
            If TrkCarBillID = 0 AndAlso CarBillFlowNo = "" Then CarBillFlowNo = G_objService.FL_GenerateFlowNo(1310, "")
            Return MyBase.SaveToDB()
        End Function
        ''' <summary>
        ''' Loads stock item lTrkStockItemID onto car bill lTrkCarBillID: the TrkTransBill of the bill and the
        ''' stock's order (made when missing), a TrkTransItem with the amounts, an outgoing TrkStockDetail
        ''' (StockDtlInOutType 1), and the amounts added to the item's Out columns. Returns the TrkTransItemID, 0 on failure
        ''' (also when the item has less weight left in stock than decWT).
        ''' </summary>
        Public Function SubMakeCarStockItem(lTrkCarBillID As Integer, lTrkStockItemID As Integer, decQty As Decimal, decWT As Decimal, decVol As Decimal) As Integer
            Try
                Dim dt As DataTable = G_objService.DB_Query("SELECT TrkStockItem.TrkCargoItemID,TrkStock.OrderBillID,StockItemInWT-StockItemOutWT AS LeftWT FROM TrkStockItem JOIN TrkStock ON TrkStockItem.TrkStockID=TrkStock.TrkStockID WHERE TrkStockItemID=@p0", lTrkStockItemID)
                If dt.Rows.Count = 0 Then
                    ErrorMessage = "TrkStockItem " & lTrkStockItemID & " not found"
                    Return 0
                End If
                If CDec(dt.Rows(0)("LeftWT")) < decWT Then
                    ErrorMessage = "TrkStockItem " & lTrkStockItemID & " has " & CDec(dt.Rows(0)("LeftWT")) & " left"
                    Return 0
                End If
                Dim lOrderBillID As Integer = CInt(dt.Rows(0)("OrderBillID"))
                Dim dtBill As DataTable = G_objService.DB_Query("SELECT TrkTransBillID FROM TrkTransBill WHERE TrkCarBillID=@p0 AND OrderBillID=@p1", lTrkCarBillID, lOrderBillID)
                Dim lTransBillID As Integer
                If dtBill.Rows.Count > 0 Then
                    lTransBillID = CInt(dtBill.Rows(0)(0))
                Else
                    G_objService.DB_Exec("INSERT INTO TrkTransBill (TrkCarBillID,OrderBillID) VALUES (@p0,@p1)", lTrkCarBillID, lOrderBillID)
                    lTransBillID = LastID()
                End If
                G_objService.DB_Exec("INSERT INTO TrkTransItem (TrkTransBillID,TrkCargoItemID,TransItemQty,TransItemWT,TransItemVol) VALUES (@p0,@p1,@p2,@p3,@p4)",
                                     lTransBillID, dt.Rows(0)("TrkCargoItemID"), decQty, decWT, decVol)
                Dim lTransItemID As Integer = LastID()
                G_objService.DB_Exec("INSERT INTO TrkStockDetail (TrkStockItemID,TrkTransItemID,StockDtlInOutType,StockDtlQty,StockDtlWT,StockDtlVol,MakingDate) VALUES (@p0,@p1,1,@p2,@p3,@p4,NOW())",
                                     lTrkStockItemID, lTransItemID, decQty, decWT, decVol)
                G_objService.DB_Exec("UPDATE TrkStockItem SET StockItemOutQty=StockItemOutQty+@p0,StockItemOutWT=StockItemOutWT+@p1,StockItemOutVol=StockItemOutVol+@p2 WHERE TrkStockItemID=@p3",
                                     decQty, decWT, decVol, lTrkStockItemID)
                Return lTransItemID
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return 0
            End Try
        End Function
    End Class

    Public Class TrkCargoItem
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property TrkCargoNo As String
        Public Property TrkCargoName As String
        Public Property CargoItemQty As Decimal
        Public Property CargoItemPackage As String
        Public Property CargoItemWT As Decimal
        Public Property CargoItemVol As Double
        Public Property CargoItemPri As Decimal
        Public Property CargoItemAmount As Double
        Public Property CargoItemNote As String
        Public Property CargoItemPkgQty As Double
        Public Property CargoItemCodeNo As String
        Public Property CargoItemStyleNo As String
        Public Property CargoItemRow As String
        Public Property CargoItemPerWT As Decimal
        Public Property CargoItemPerVol As Double
        Public Property CargoItemLen As Double
        Public Property CargoItemWid As Double
        Public Property CargoItemHei As Double
        Public Property OrderBillID As Integer
        Public Property MaterialNumbers As String
        Public Property UnNo As String
        Public Property CargoItemType As Integer
        Public Property ItemShipper As String
        Public Property ItemActShipperName As String
        Public Property ItemShipperTel As String
        Public Property Consignee As String
        Public Property ActConsignee As String
        Public Property ConsigneeTel As String
        ''' <summary>Fills the cargo name, when empty, from the material of the cargo number.</summary>
        Public Sub MakeDefFromMaterial()
            Dim dr As DataRow = AWWMSMain.MTMaterial.FindRow(G_objService, TrkCargoNo, "")
            If dr IsNot Nothing AndAlso TrkCargoName.Length = 0 Then TrkCargoName = CStr(dr("MaterialNameC"))
        End Sub
    End Class

    Public Class TrkStock
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        ''' <summary>Books the goods of transport bill lTrkTransBillID into its order's stock at site strSiteNo
        ''' (TrkStock, type lTaskType): a TrkStockItem per TrkTransItem with the carried quantities, linked by an
        ''' inbound TrkStockDetail; the items' arrived quantities become the carried ones.</summary>
        Public Sub MakeStkInTransBill(strSiteNo As String, lTaskType As Integer, lTrkTransBillID As Integer)
            Dim dtBill As DataTable = G_objService.DB_Query("SELECT OrderBillID FROM TrkTransBill WHERE TrkTransBillID=@p0", lTrkTransBillID)
            If dtBill.Rows.Count = 0 Then
                ErrorMessage = "TrkTransBill " & lTrkTransBillID & " not found"
                Exit Sub
            End If
            Dim lOrderBillID As Integer = CInt(dtBill.Rows(0)(0))
            Dim dtStock As DataTable = G_objService.DB_Query("SELECT TrkStockID FROM TrkStock WHERE OrderBillID=@p0 AND StockSiteNo=@p1 AND StockSiteType=@p2", lOrderBillID, strSiteNo, lTaskType)
            Dim lTrkStockID As Integer
            If dtStock.Rows.Count > 0 Then
                lTrkStockID = CInt(dtStock.Rows(0)(0))
            Else
                G_objService.DB_Exec("INSERT INTO TrkStock (OrderBillID,StockSiteNo,StockSiteType) VALUES (@p0,@p1,@p2)", lOrderBillID, strSiteNo, lTaskType)
                lTrkStockID = CInt(G_objService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
            End If
            For Each dr As DataRow In G_objService.DB_Query("SELECT * FROM TrkTransItem WHERE TrkTransBillID=@p0", lTrkTransBillID).Rows
                G_objService.DB_Exec("INSERT INTO TrkStockItem (TrkStockID,TrkCargoItemID,StockItemInQty,StockItemInWT,StockItemInVol) VALUES (@p0,@p1,@p2,@p3,@p4)",
                                     lTrkStockID, dr("TrkCargoItemID"), dr("TransItemQty"), dr("TransItemWT"), dr("TransItemVol"))
                Dim lTrkStockItemID As Integer = CInt(G_objService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
                G_objService.DB_Exec("INSERT INTO TrkStockDetail (TrkStockItemID,TrkTransItemID,StockDtlInOutType) VALUES (@p0,@p1,0)", lTrkStockItemID, dr("TrkTransItemID"))
                G_objService.DB_Exec("UPDATE TrkTransItem SET TransArriQty=TransItemQty,TransArriWT=TransItemWT,TransArriVol=TransItemVol WHERE TrkTransItemID=@p0", dr("TrkTransItemID"))
            Next
        End Sub
        ''' <summary>
        ''' Books the arrival of transport item lTrkTransItemID into stock at the site: the TrkStock of the
        ''' order and site (made when missing), a TrkStockItem with the in and bad-in amounts (d1-d3, d4-d6),
        ''' an incoming TrkStockDetail (StockDtlInOutType 0), and the amounts added to the item's Arri, Bad
        ''' and Small (d7-d9) columns.
        ''' </summary>
        Public Function MakeStkInTransItem(strStockSiteNo As String, lStockSiteType As Integer, lTrkTransItemID As Integer, d1 As Decimal, d2 As Decimal, d3 As Decimal, d4 As Decimal, d5 As Decimal, d6 As Decimal, d7 As Decimal, d8 As Decimal, d9 As Decimal) As Boolean
            Try
                Dim dt As DataTable = G_objService.DB_Query("SELECT TrkTransItem.TrkCargoItemID,TrkTransBill.OrderBillID FROM TrkTransItem JOIN TrkTransBill ON TrkTransItem.TrkTransBillID=TrkTransBill.TrkTransBillID WHERE TrkTransItemID=@p0", lTrkTransItemID)
                If dt.Rows.Count = 0 Then
                    ErrorMessage = "TrkTransItem " & lTrkTransItemID & " not found"
                    Return False
                End If
                Dim dtStock As DataTable = G_objService.DB_Query("SELECT TrkStockID FROM TrkStock WHERE OrderBillID=@p0 AND StockSiteNo=@p1 AND StockSiteType=@p2", dt.Rows(0)("OrderBillID"), strStockSiteNo, lStockSiteType)
                If dtStock.Rows.Count > 0 Then
                    lMyID = CInt(dtStock.Rows(0)(0))
                Else
                    G_objService.DB_Exec("INSERT INTO TrkStock (OrderBillID,StockSiteNo,StockSiteType) VALUES (@p0,@p1,@p2)", dt.Rows(0)("OrderBillID"), strStockSiteNo, lStockSiteType)
                    lMyID = LastID()
                End If
                G_objService.DB_Exec("INSERT INTO TrkStockItem (TrkStockID,TrkCargoItemID,StockItemInQty,StockItemInWT,StockItemInVol,StockItemBadInQty,StockItemBadInQWT,StockItemBadInVol) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7)",
                                     lMyID, dt.Rows(0)("TrkCargoItemID"), d1, d2, d3, d4, d5, d6)
                G_objService.DB_Exec("INSERT INTO TrkStockDetail (TrkStockItemID,TrkTransItemID,StockDtlInOutType,StockDtlQty,StockDtlWT,StockDtlVol,MakingDate) VALUES (@p0,@p1,0,@p2,@p3,@p4,NOW())",
                                     LastID(), lTrkTransItemID, d1, d2, d3)
                G_objService.DB_Exec("UPDATE TrkTransItem SET TransArriQty=TransArriQty+@p0,TransArriWT=TransArriWT+@p1,TransArriVol=TransArriVol+@p2," &
                                     "TransItemBadQty=TransItemBadQty+@p3,TransItemBadWT=TransItemBadWT+@p4,TransItemBadVol=TransItemBadVol+@p5," &
                                     "TransItemSmallQty=TransItemSmallQty+@p6,TransItemSmallWT=TransItemSmallWT+@p7,TransItemSmallVol=TransItemSmallVol+@p8 WHERE TrkTransItemID=@p9",
                                     d1, d2, d3, d4, d5, d6, d7, d8, d9, lTrkTransItemID)
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class TrkStockItem
        Inherits Global.Fennoza.AWSysBase.SysDBObject
    End Class

    Public Class SvcOrderNode
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        ''' <summary>
        ''' Marks node lNodeType (1-10) of the order lOrderBillID, or when that is not positive of the car bill
        ''' lTrkCarBillID, as reached on dNodeDate by strPersonNo (the operator when empty), in their
        ''' SvcOrderNode row, which is made when missing. Another node number only makes sure the row exists.
        ''' </summary>
        Public Function MakeEachSave(lOrderBillID As Integer, lTrkCarBillID As Integer, lNodeType As Integer, dNodeDate As Date, strPersonNo As String) As Boolean
            Try
                Dim dt As DataTable = G_objService.DB_Query("SELECT SvcOrderNodeID FROM SvcOrderNode WHERE " & If(lOrderBillID > 0, "OrderBillID=@p0", "TrkCarBillID=@p1"), lOrderBillID, lTrkCarBillID)
                If dt.Rows.Count > 0 Then
                    lMyID = CInt(dt.Rows(0)(0))
                Else
                    G_objService.DB_Exec("INSERT INTO SvcOrderNode (OrderBillID,TrkCarBillID) VALUES (@p0,@p1)", If(lOrderBillID > 0, lOrderBillID, -1), If(lOrderBillID > 0, -1, lTrkCarBillID))
                    lMyID = LastID()
                End If
                If lNodeType >= 1 AndAlso lNodeType <= 10 Then
                    Dim n As String = "OrderNode" & lNodeType
                    G_objService.DB_Exec("UPDATE SvcOrderNode SET " & n & "Flag=1," & n & "Date=@p0," & If(lNodeType = 1, "OrderNode", n) & "ActualDate=@p0," & n & "PersonNo=@p1 WHERE SvcOrderNodeID=@p2",
                                         dNodeDate, If(strPersonNo = "", G_objService.LG_GetParaStr(101), strPersonNo), lMyID)
                End If
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class MTDriver
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property DriverNo As String
        Public Property StandarCode As String
        Public Property Mobile As String
        Public Property DriverNameC As String
        Public Property IDCode As String
        Public Property MakingDate As Date
        Public Property DriverPic As String

        ''' <summary>MTDriver is keyed by DriverNo (the project's SQL selects and deletes by it).</summary>
        Protected Overrides ReadOnly Property KeyName As String = "DriverNo"

        ''' <summary>Writes the row of this DriverNo (inserted, or replaced when it exists).</summary>
        Public Overrides Function SaveToDB() As Boolean
            Try
                G_objService.DB_Exec("REPLACE INTO MTDriver (DriverNo,StandarCode,Mobile,DriverNameC,IDCode,MakingDate,DriverPic) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)",
                                     DriverNo, StandarCode, Mobile, DriverNameC, IDCode, If(MakingDate = Date.MinValue, Nothing, CObj(MakingDate)), DriverPic)
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class TrkCarBill_Status
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        ''' <summary>Sets the status of the car bill and of the orders it carries (TrkTransBill).</summary>
        Public Sub UpDateOrderStatus(lTrkCarBillID As Integer, lStatus As Integer)
            G_objService.DB_Exec("UPDATE TrkCarBill SET CarBillStatus=@p0 WHERE TrkCarBillID=@p1", lStatus, lTrkCarBillID)
            G_objService.DB_Exec("UPDATE SvcOrderBill SET StatusOrderBillType=@p0 WHERE OrderBillID IN (SELECT OrderBillID FROM TrkTransBill WHERE TrkCarBillID=@p1)", lStatus, lTrkCarBillID)
        End Sub
        ''' <summary>Sets the status of one order.</summary>
        Public Sub SubMakeOrderBillStatus(lOrderBillID As Integer, lStatus As Integer)
            G_objService.DB_Exec("UPDATE SvcOrderBill SET StatusOrderBillType=@p0 WHERE OrderBillID=@p1", lStatus, lOrderBillID)
        End Sub
    End Class

    Public Class TrkFunMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        ''' <summary>Fills the order's shipper (address, contact, phone, fax) and load province/city/area from the address strShipperNo (TsObjAddress.ObjAddressID).</summary>
        Public Sub MakeAddrShipper(oWholeBill As AWSvcMain.SvcCBWholeBill, strShipperNo As String)
            Dim dt As DataTable = G_objService.DB_Query("SELECT * FROM TsObjAddress WHERE ObjAddressID=@p0", strShipperNo)
            If dt.Rows.Count = 0 Then Exit Sub
            Dim dr As DataRow = dt.Rows(0)
            oWholeBill.Obj_Shipper.Shipper = G_objService.SB_MyTrim(dr("Address"))
            oWholeBill.Obj_Shipper.ShipperPersonNo = G_objService.SB_MyTrim(dr("Contactor"))
            oWholeBill.Obj_Shipper.Shippertel = G_objService.SB_MyTrim(dr("Tel"))
            oWholeBill.Obj_Shipper.ShipperFax = G_objService.SB_MyTrim(dr("Fax"))
            oWholeBill.Obj_Port.LoadProvinceNo = G_objService.SB_MyTrim(dr("ProvinceNo"))
            oWholeBill.Obj_Port.LoadCityNo = G_objService.SB_MyTrim(dr("CityNo"))
            oWholeBill.Obj_Port.LoadAreaNo = G_objService.SB_MyTrim(dr("AreaNo"))
        End Sub
    End Class

    Public Class TrkOrderBill
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property Obj_OrderBill As New Global.Fennoza.AWSvcMain.SvcOrderBill

        ''' <summary>Loads the order (SvcOrderBill) lID.</summary>
        Public Overrides Function LoadFromDB(lID As Integer) As Boolean
            Obj_OrderBill.SetService(G_objService)
            If Not Obj_OrderBill.LoadFromDB(lID) Then
                ErrorMessage = Obj_OrderBill.ErrorMessage
                Return False
            End If
            lMyID = lID
            Return True
        End Function
    End Class

    Public Class TrkTrace
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        ''' <summary>Writes a TrkTrace row of an order (lOrderBillID, lTrkCarBillID -1) or of a car bill (-1, lTrkCarBillID):
        ''' the arguments in the order of its columns, made now.</summary>
        Public Sub MakeTrace(lOrderBillID As Integer, lTrkCarBillID As Integer, strSource As String, lOrderEvent As Integer, lCarBillEvent As Integer, lTraceFromType As Integer, strAddress As String, strNote As String, decLongitude As Decimal, decLatitude As Decimal, dTraceDate As Date, lTraceVisType As Integer, lGPSFromType As Integer)
            G_objService.DB_Exec("INSERT INTO TrkTrace (OrderBillID,TrkCarBillID,MakingWX,CurrOBLStatus,CurrCBLStatus,TraceFromType,TraceAddress,TraceNote,TrcLongitude,TrcLatitude,ShowDate,MakingDate,TraceVisType,GPSFromType)" &
                                 " VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,NOW(),@p11,@p12)",
                                 lOrderBillID, lTrkCarBillID, strSource, lOrderEvent, lCarBillEvent, lTraceFromType, strAddress, strNote, decLongitude, decLatitude, dTraceDate, lTraceVisType, lGPSFromType)
        End Sub
    End Class

End Namespace
