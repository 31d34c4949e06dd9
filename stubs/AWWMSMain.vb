' Stand-in for the maker's AWWMSMain library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWWMSMain

    Public Class MTMaterial
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property WMSPackageID As Integer
        Public Property ObjStatus As Integer
        Public Property MaterialNo As String
        Public Property SBUName As String
        Public Property MaterialBarCode As String
        Public Property MaterialNameC As String
        Public Property MaterialNameE As String
        Public Property RemberCode As String
        Public Property UnitType As Integer
        Public Property StyleName As String
        Public Property MaterialType As Integer
        Public Property CustomerNo As String
        Public Property CargoCodeNo As String
        Public Property PCSPerPallet As Integer
        Public Property SubLevel As Integer
        Public Property MakingPersonNo As String
        Public Property MakingDate As Date
        Public Property KeepTempliture As String

        ''' <summary>Loads the material whose MaterialNo is strMaterialNo.</summary>
        Public Overloads Function LoadFromDB(ByVal strMaterialNo As String) As Boolean
            Return LoadWhere("MaterialNo", strMaterialNo)
        End Function

        ''' <summary>ObjStatus conObjStatus_Add (1) marks a new material: it is inserted, not written over the one loaded last.</summary>
        Public Overrides Function SaveToDB() As Boolean
            If ObjStatus = 1 Then lMyID = 0 : ObjStatus = 0
            Return MyBase.SaveToDB()
        End Function

        ''' <summary>The material of the cargo number, else of the barcode or material number (MaterialNo, MaterialNameC); Nothing when none.</summary>
        Friend Shared Function FindRow(ByVal oService As Global.Fennoza.AWSysBase.SysServer, ByVal strCargoNo As String, ByVal strBarCode As String) As DataRow
            Dim dt As DataTable = oService.DB_Query("SELECT MaterialNo,MaterialNameC FROM MTMaterial WHERE (MaterialNo=@p0 AND @p0<>'') OR ((MaterialBarCode=@p1 OR MaterialNo=@p1) AND @p1<>'') ORDER BY MaterialNo=@p0 DESC LIMIT 1", If(strCargoNo, ""), If(strBarCode, ""))
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function
    End Class

    Public Class WMSInMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "InMainID"
        Public Property OrderBillID As Integer
        Public Property InMainDate As Date
        Public Property CustomerCode As String
        Public Property ConfirmFlag As Integer
        Public Property WareHouseNo As String
        Public Property DepartmentNo As String
        Public Property InvoiceCode As String
        Public Property InMainType As Integer
        Public Property InMainID As Integer
        Public Property InCustomerNo As String
        Public Property TruckCompanyName As String
        Public Property InMainDriverTel As String
        Public Property InMainDriverName As String
        Public Property InMainCarNum As String
        Public Property InMainCarType As Integer
        Public Property InMainQty As Double
        Public Property InMainWT As Double
        Public Property InMainVol As Double
        Public Property InMainNote As String
        ''' <summary>Puts each line of receipt lInMainID that has no pallet yet on a pallet of its own (WMSPallet and
        ''' WMSPalletDtl with the line's quantity) at the default location (none given: '').</summary>
        Public Function MakePalletDefLocation(lInMainID As Integer) As Boolean
            Try
                Dim dtMain As DataTable = G_objService.DB_Query("SELECT WareHouseNo FROM WMSInMain WHERE InMainID=@p0", lInMainID)
                If dtMain.Rows.Count = 0 Then
                    ErrorMessage = "WMSInMain: InMainID=" & lInMainID & " not found"
                    Return False
                End If
                For Each dr As DataRow In G_objService.DB_Query("SELECT InItemID,InItemQty FROM WMSInItem WHERE InMainID=@p0 AND InItemID NOT IN (SELECT InItemID FROM WMSPalletDtl)", lInMainID).Rows
                    G_objService.DB_Exec("INSERT INTO WMSPallet (InMainID,WareHouseNo,LocationNo) VALUES (@p0,@p1,'')", lInMainID, dtMain.Rows(0)(0))
                    G_objService.DB_Exec("INSERT INTO WMSPalletDtl (PalletID,InItemID,PalletInCount) VALUES (LAST_INSERT_ID(),@p0,@p1)", dr("InItemID"), dr("InItemQty"))
                Next
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class WMSInPreItem
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "InPreItemID"
        Public Property InPreItemCargoNo As String
        Public Property InPreItemCargoName As String
        Public Property InPreItemCode As String
        Public Property InPreItemQty As Double
        Public Property InPreItemTolWt As Double
        Public Property InPreItemTolVol As Double
        Public Property InPreItemPri As Decimal
        Public Property InPreItemAmount As Double
        Public Property InPreItemNote As String
        Public Property InPrePackageQty As Double
        Public Property InPreQtyPerPackage As Double
        Public Property InPreItemCodeNo As String
        Public Property InPreItemStyleNo As String
        Public Property InPreItemMatch1No As String
        Public Property InPreItemMatch2No As String
        Public Property InPreItemColor As String
        Public Property InPreItemNetWt As Double
        Public Property InPreItemHSCode As String
        Public Property OrderBillID As Integer
        Public Property ObjStatus As Integer
        Public Property PackageName As String
        Public Property InPreItemStatus As Integer
        Public Property PackageNo As String
        Public Property InPreItemWeight As Double
        Public Property InPreItemVolumn As Double
        Public Property InPreItemMatch1Type As Integer
        Public Property InPreItemCargoModel As String
        Public Property InPreItemMatch3No As String
        Public Property InPreItemMatch5No As String
        Public Property InPreItemLossQty As Double
        Public Property InPreItemLossWt As Double
        Public Property InPreItemBrokenQty As Double
        Public Property InPreItemActualLossQty As Double
        Public Property InPreItemActualLossWt As Double
        Public Property InPreCompensationWt As Double
        Public Property InPreCompensationAmount As Double
        ''' <summary>Fills the cargo number and name that are empty from the material of the cargo number or barcode (InPreItemCode).</summary>
        Public Sub MakeDefFromMaterial()
            Dim dr As DataRow = MTMaterial.FindRow(G_objService, InPreItemCargoNo, InPreItemCode)
            If dr Is Nothing Then Exit Sub
            If InPreItemCargoNo.Length = 0 Then InPreItemCargoNo = CStr(dr("MaterialNo"))
            If InPreItemCargoName.Length = 0 Then InPreItemCargoName = CStr(dr("MaterialNameC"))
        End Sub
    End Class

    Public Class WMSMTPackage
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "WMSPackageID"

        ''' <summary>ObjStatus conObjStatus_Add (1) marks a new package: it is inserted, not written over the one loaded last.</summary>
        Public Overrides Function SaveToDB() As Boolean
            If ObjStatus = 1 Then WMSPackageID = 0 : ObjStatus = 0
            Return MyBase.SaveToDB()
        End Function
        Public Property ObjStatus As Integer
        Public Property MinCount As Double
        Public Property RemberCode As String
        Public Property WTCount As Double
        Public Property NetWTCount As Double
        Public Property PalletCount As Integer
        Public Property WMSPackageID As Integer
        Public Property PackageStyle As String
    End Class

    Public Class WMSOutPreItem
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property OutPreItemCargoNo As String
        Public Property OutPreItemCargoName As String
        Public Property OutPreItemCode As String
        Public Property OutPreItemQty As Double
        Public Property OutPreItemStatus As Integer
        Public Property PackageName As String
        Public Property OutPreItemWeight As Double
        Public Property OutPreItemTolWt As Double
        Public Property OutPreItemVolumn As Double
        Public Property OutPreItemTolVol As Double
        Public Property OutPreItemPri As Decimal
        Public Property OutPreItemAmount As Double
        Public Property OutPreItemNote As String
        Public Property OutPrePackageQty As Double
        Public Property OutPreQtyPerPackage As Double
        Public Property OutPreItemCodeNo As String
        Public Property OutPreItemStyleNo As String
        Public Property OutPreItemMatch1Type As Integer
        Public Property OutPreItemMatch1No As String
        Public Property OutPreItemMatch2No As String
        Public Property OutPreItemCargoModel As String
        Public Property OutPreItemColor As String
        Public Property OutPreItemMatch3No As String
        Public Property OutPreItemMatch5No As String
        Public Property OutPreItemMatch4No As String
        Public Property OrderBillID As Integer
        Public Property OutPreItemDesc As String
        Public Property OutPreItemNetWt As Double
        Public Property OutPreItemHSCode As String
        Public Property ExpressID As Integer
        Public Property ObjStatus As Integer
        Public Property OutPreMainID As Integer
        ''' <summary>Fills the cargo number and name that are empty from the material of the cargo number or barcode (OutPreItemCode).</summary>
        Public Sub MakeDefFromMaterial()
            Dim dr As DataRow = MTMaterial.FindRow(G_objService, OutPreItemCargoNo, OutPreItemCode)
            If dr Is Nothing Then Exit Sub
            If OutPreItemCargoNo.Length = 0 Then OutPreItemCargoNo = CStr(dr("MaterialNo"))
            If OutPreItemCargoName.Length = 0 Then OutPreItemCargoName = CStr(dr("MaterialNameC"))
        End Sub
    End Class

    Public Class WMSOutPreMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "OutPreMainID"
        Public Property OutMainID As Integer
        Public Property WareHouseNo As String
        Public Property DepartmentNo As String
        Public Property TransportCode As String
        Public Property OutPreMainDate As Date
        Public Property OutPreMainType As Integer
        Public Property OutPreMainID As Integer
        Public Property PreOutCustomerNo As String
        Public Property OutPreMainDriverTel As String
        Public Property OutPreMainDriverName As String
        Public Property OutPreMainCarNum As String
        Public Property OutPreMainCarType As Integer
        Public Property OutPreMainWT As Double
        Public Property OutPreMainVol As Double
        Public Property OutPreMainNote As String
        Public Property OutPreMainFlowNo As String
        Public Property CustomerCode As String
        Public Property OrderBillID As Integer
        Public Property CustomerTel As String
        Public Property CustomerEmail As String
        Public Property PreSendAddr As String
        Public Property BuyAgentContactorName As String
        Public Property BuyAgentTel As String
        Public Property BuyAgentEmail As String
        ''' <summary>Allocates each line of plan lOutPreMainID from the free stock of its cargo number on pallets
        ''' (WMSPalletDtl: PalletInCount-AllocateQty, oldest first), each allocation kept in WMSAllocate.
        ''' False (ErrorMessage) when a line cannot be allocated in full; what was allocated stays.</summary>
        Public Function MakeAllocateAuto(lFlag As Integer, lOutPreMainID As Integer, str1 As String, str2 As String, str3 As String) As Boolean
            Try
                For Each drItem As DataRow In G_objService.DB_Query("SELECT OutPreItemCargoNo,OutPreItemQty FROM WMSOutPreItem WHERE OutPreMainID=@p0", lOutPreMainID).Rows
                    Dim dNeed As Decimal = CDec(drItem("OutPreItemQty"))
                    For Each drPallet As DataRow In G_objService.DB_Query("SELECT d.PalletDtlID,d.PalletInCount-d.AllocateQty AS FreeQty FROM WMSPalletDtl d JOIN WMSInItem i ON i.InItemID=d.InItemID " &
                                                                          "WHERE i.InItemCargoNo=@p0 AND d.FreezeFlag=0 AND d.PalletInCount>d.AllocateQty ORDER BY d.PalletDtlID", drItem("OutPreItemCargoNo")).Rows
                        If dNeed <= 0 Then Exit For
                        Dim dQty As Decimal = Math.Min(dNeed, CDec(drPallet("FreeQty")))
                        G_objService.DB_Exec("UPDATE WMSPalletDtl SET AllocateQty=AllocateQty+@p0 WHERE PalletDtlID=@p1", dQty, drPallet("PalletDtlID"))
                        G_objService.DB_Exec("INSERT INTO WMSAllocate (OutPreMainID,PalletDtlID,AllocateQty) VALUES (@p0,@p1,@p2)", lOutPreMainID, drPallet("PalletDtlID"), dQty)
                        dNeed -= dQty
                    Next
                    If dNeed > 0 Then
                        ErrorMessage = "商品" & CStr(drItem("OutPreItemCargoNo")) & "库存不足！"
                        Return False
                    End If
                Next
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>Gives back to the pallets what plan lOutPreMainID has allocated.</summary>
        Public Sub MakeAllocateCancel(lOutPreMainID As Integer)
            G_objService.DB_Exec("UPDATE WMSPalletDtl SET AllocateQty=AllocateQty-(SELECT SUM(a.AllocateQty) FROM WMSAllocate a WHERE a.OutPreMainID=@p0 AND a.PalletDtlID=WMSPalletDtl.PalletDtlID) " &
                                 "WHERE PalletDtlID IN (SELECT PalletDtlID FROM WMSAllocate WHERE OutPreMainID=@p0)", lOutPreMainID)
            G_objService.DB_Exec("DELETE FROM WMSAllocate WHERE OutPreMainID=@p0", lOutPreMainID)
        End Sub
        Public Property OutPreMainQuantity As Double
        Public Property CustomerContactor As String
        Public Property CustomerFax As String
    End Class

    Public Class WMSFunMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        ''' <summary>Loads order lOBLID (SvcCBWholeBill); Nothing when it is not found (ErrorMessage).</summary>
        Private Function LoadOrder(lOBLID As Integer) As Global.Fennoza.AWSvcMain.SvcCBWholeBill
            Dim oOrder As New Global.Fennoza.AWSvcMain.SvcCBWholeBill
            oOrder.SetService(G_objService)
            If oOrder.LoadFromDB(lOBLID) Then Return oOrder
            ErrorMessage = oOrder.ErrorMessage
            Return Nothing
        End Function

        ''' <summary>The inbound receipt (WMSInMain) of order lOBLID, without lines: its InMainID, or -1 (ErrorMessage).</summary>
        Public Function MakeOBLToInMainWithOutItem(lOBLID As Integer) As Integer
            Dim oOrder As Global.Fennoza.AWSvcMain.SvcCBWholeBill = LoadOrder(lOBLID)
            If oOrder Is Nothing Then Return -1
            Dim oIn As New WMSInMain
            oIn.SetService(G_objService)
            oIn.OrderBillID = lOBLID
            oIn.WareHouseNo = oOrder.Obj_Stock.StockCompanyNo
            oIn.DepartmentNo = oOrder.Obj_OrderBill.DepartmentNo
            oIn.CustomerCode = oOrder.Obj_Customer.CustomerCode
            oIn.InvoiceCode = oOrder.Obj_Customer.InvoHead
            oIn.InCustomerNo = oOrder.Obj_Customer.CustomerNo
            oIn.InMainDate = oOrder.Obj_Stock.StockDate
            oIn.InMainType = oOrder.Obj_Stock.StkGetType
            oIn.TruckCompanyName = oOrder.Obj_Truck.TruckCompanyNo
            oIn.InMainDriverName = oOrder.Obj_Truck.TruckDriverName
            oIn.InMainDriverTel = oOrder.Obj_Truck.TruckCompanyTel
            oIn.InMainCarNum = oOrder.Obj_Truck.TruckCode
            oIn.InMainCarType = oOrder.Obj_Truck.TruckCarType
            oIn.InMainQty = oOrder.Obj_Quantity.QuantityCount
            oIn.InMainWT = oOrder.Obj_Quantity.WeightCount
            oIn.InMainVol = oOrder.Obj_Quantity.VolumnCount
            oIn.InMainNote = oOrder.Obj_OrderBill.MBLNote
            If oIn.SaveToDB() Then Return oIn.InMainID
            ErrorMessage = oIn.ErrorMessage
            Return -1
        End Function

        ''' <summary>The outbound plan (WMSOutPreMain) of order lOBLID, taking the order's outbound lines
        ''' (WMSOutPreItem) that no plan has yet: its OutPreMainID, or -1 (ErrorMessage).</summary>
        Public Function MakeOBLOutPreMain(lFlag As Integer, lOBLID As Integer) As Integer
            Dim oOrder As Global.Fennoza.AWSvcMain.SvcCBWholeBill = LoadOrder(lOBLID)
            If oOrder Is Nothing Then Return -1
            Dim oPlan As New WMSOutPreMain
            oPlan.SetService(G_objService)
            oPlan.OrderBillID = lOBLID
            oPlan.OutPreMainFlowNo = oOrder.Obj_OrderBill.OrderBillCode
            oPlan.TransportCode = oOrder.Obj_OrderBill.DRCode
            oPlan.WareHouseNo = oOrder.Obj_Stock.StockCompanyNo
            oPlan.DepartmentNo = oOrder.Obj_OrderBill.DepartmentNo
            oPlan.OutPreMainDate = oOrder.Obj_Stock.StockDate
            oPlan.OutPreMainType = oOrder.Obj_Stock.StkGetType
            oPlan.PreOutCustomerNo = oOrder.Obj_Customer.CustomerNo
            oPlan.CustomerCode = oOrder.Obj_Customer.CustomerCode
            oPlan.CustomerContactor = oOrder.Obj_Customer.Contactor
            oPlan.CustomerTel = oOrder.Obj_Customer.Tel
            oPlan.CustomerFax = oOrder.Obj_Customer.Fax
            oPlan.PreSendAddr = oOrder.Obj_Shipper.Consignee
            oPlan.OutPreMainDriverName = oOrder.Obj_Truck.TruckDriverName
            oPlan.OutPreMainDriverTel = oOrder.Obj_Truck.TruckCompanyTel
            oPlan.OutPreMainCarNum = oOrder.Obj_Truck.TruckCode
            oPlan.OutPreMainCarType = oOrder.Obj_Truck.TruckCarType
            oPlan.OutPreMainQuantity = oOrder.Obj_Quantity.QuantityCount
            oPlan.OutPreMainWT = oOrder.Obj_Quantity.WeightCount
            oPlan.OutPreMainVol = oOrder.Obj_Quantity.VolumnCount
            oPlan.OutPreMainNote = oOrder.Obj_OrderBill.MBLNote
            If Not oPlan.SaveToDB() Then
                ErrorMessage = oPlan.ErrorMessage
                Return -1
            End If
            G_objService.DB_Exec("UPDATE WMSOutPreItem SET OutPreMainID=@p0 WHERE OrderBillID=@p1 AND OutPreMainID=0", oPlan.OutPreMainID, lOBLID)
            Return oPlan.OutPreMainID
        End Function

        ''' <summary>The inbound receipt of order lOBLID with a line (WMSInItem) for each of the order's
        ''' pre-advised lines (WMSInPreItem): its InMainID, or -1 (ErrorMessage).</summary>
        Public Function MakeOBLInMain(lOBLID As Integer, b1 As Boolean, b2 As Boolean, b3 As Boolean) As Integer
            Dim lInMainID As Integer = MakeOBLToInMainWithOutItem(lOBLID)
            If lInMainID <= 0 Then Return lInMainID
            G_objService.DB_Exec("INSERT INTO WMSInItem (InMainID,OrderBillID,InItemCargoNo,InItemCargoName,InItemCode,InItemQty,InItemStatus,PackageName,PackageNo," &
                                 "InItemWeight,InItemTolWt,InItemVolumn,InItemTolVol,InItemPri,InItemAmount,InItemNote,InPackageQty,InQtyPerPackage,InItemCodeNo,InItemStyleNo," &
                                 "InItemMatch1Type,InItemMatch1No,InItemMatch2No,InItemCargoModel,InItemColor,InItemMatch3No,InItemMatch4No,InItemMatch5No,InItemNetWt,InItemHSCode) " &
                                 "SELECT @p0,OrderBillID,InPreItemCargoNo,InPreItemCargoName,InPreItemCode,InPreItemQty,InPreItemStatus,PackageName,PackageNo," &
                                 "InPreItemWeight,InPreItemTolWt,InPreItemVolumn,InPreItemTolVol,InPreItemPri,InPreItemAmount,InPreItemNote,InPrePackageQty,InPreQtyPerPackage,InPreItemCodeNo,InPreItemStyleNo," &
                                 "InPreItemMatch1Type,InPreItemMatch1No,InPreItemMatch2No,InPreItemCargoModel,InPreItemColor,InPreItemMatch3No,InPreItemMatch4No,InPreItemMatch5No,InPreItemNetWt,InPreItemHSCode " &
                                 "FROM WMSInPreItem WHERE OrderBillID=@p1", lInMainID, lOBLID)
            Return lInMainID
        End Function
    End Class

    Public Class WMSInItem
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "InItemID"
        Public Property InItemCargoNo As String
        Public Property InItemCargoName As String
        Public Property InItemCode As String
        Public Property InItemQty As Double
        Public Property InItemStatus As Integer
        Public Property PackageName As String
        Public Property PackageNo As String
        Public Property InItemWeight As Double
        Public Property InItemTolWt As Double
        Public Property InItemVolumn As Double
        Public Property InItemTolVol As Double
        Public Property InItemPri As Decimal
        Public Property InItemAmount As Double
        Public Property InItemNote As String
        Public Property InPackageQty As Double
        Public Property InQtyPerPackage As Double
        Public Property InItemCodeNo As String
        Public Property InItemStyleNo As String
        Public Property InItemMatch1Type As Integer
        Public Property InItemMatch1No As String
        Public Property InItemMatch2No As String
        Public Property InItemCargoModel As String
        Public Property InItemColor As String
        Public Property InItemMatch3No As String
        Public Property InItemMatch4No As String
        Public Property InItemMatch5No As String
        Public Property InItemNetWt As Double
        Public Property InItemHSCode As String
        Public Property InItemLossQty As Double
        Public Property InItemLossWt As Double
        Public Property InItemBrokenQty As Double
        Public Property InItemActualLossQty As Double
        Public Property InItemActualLossWt As Double
        Public Property InCompensationWt As Double
        Public Property InCompensationAmount As Double
        Public Property InMainID As Integer
        Public Property OrderBillID As Integer
        ''' <summary>Cargo number and name from the material (MTMaterial) of the cargo number, or else of the code.</summary>
        Public Sub MakeDefFromMaterial()
            Dim dr As DataRow = MTMaterial.FindRow(G_objService, InItemCargoNo, InItemCode)
            If dr Is Nothing Then Return
            InItemCargoNo = CStr(dr("MaterialNo"))
            If InItemCargoName = "" Then InItemCargoName = CStr(dr("MaterialNameC"))
        End Sub
    End Class

End Namespace
