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
        Public Function SubMakeCarStockItem(lTrkCarBillID As Integer, lTrkStockItemID As Integer, decQty As Decimal, decWT As Decimal, decVol As Decimal) As Integer
            Throw New NotImplementedException("SubMakeCarStockItem")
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
        Public Sub MakeStkInTransBill(strSiteNo As String, lTaskType As Integer, lTrkTransBillID As Integer)
            Throw New NotImplementedException("MakeStkInTransBill")
        End Sub
        Public Function MakeStkInTransItem(strStockSiteNo As String, lStockSiteType As Integer, lTrkTransItemID As Integer, d1 As Decimal, d2 As Decimal, d3 As Decimal, d4 As Decimal, d5 As Decimal, d6 As Decimal, d7 As Decimal, d8 As Decimal, d9 As Decimal) As Boolean
            Throw New NotImplementedException("MakeStkInTransItem")
        End Function
    End Class

    Public Class TrkStockItem
        Inherits Global.Fennoza.AWSysBase.SysDBObject
    End Class

    Public Class SvcOrderNode
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Function MakeEachSave(lOrderBillID As Integer, lTrkCarBillID As Integer, lNodeType As Integer, dNodeDate As Date, strPersonNo As String) As Boolean
            Throw New NotImplementedException("MakeEachSave")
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
    End Class

    Public Class TrkCarBill_Status
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Sub UpDateOrderStatus(lTrkCarBillID As Integer, lStatus As Integer)
            Throw New NotImplementedException("UpDateOrderStatus")
        End Sub
        Public Sub SubMakeOrderBillStatus(lOrderBillID As Integer, lStatus As Integer)
            Throw New NotImplementedException("SubMakeOrderBillStatus")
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
    End Class

    Public Class TrkTrace
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Sub MakeTrace(lOrderBillID As Integer, lTrkCarBillID As Integer, strSource As String, lOrderEvent As Integer, lCarBillEvent As Integer, lFlag As Integer, strAddress As String, strNote As String, decLongitude As Decimal, decLatitude As Decimal, dTraceDate As Date, l1 As Integer, l2 As Integer)
            Throw New NotImplementedException("MakeTrace")
        End Sub
    End Class

End Namespace
