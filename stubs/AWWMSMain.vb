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
    End Class

    Public Class WMSInMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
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
        Public Function MakePalletDefLocation(lInMainID As Integer) As Boolean
            Throw New NotImplementedException("MakePalletDefLocation")
        End Function
    End Class

    Public Class WMSInPreItem
        Inherits Global.Fennoza.AWSysBase.SysDBObject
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
        Public Sub MakeDefFromMaterial()
            Throw New NotImplementedException("MakeDefFromMaterial")
        End Sub
    End Class

    Public Class WMSMTPackage
        Inherits Global.Fennoza.AWSysBase.SysDBObject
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
        Public Sub MakeDefFromMaterial()
            Throw New NotImplementedException("MakeDefFromMaterial")
        End Sub
    End Class

    Public Class WMSOutPreMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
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
        Public Function MakeAllocateAuto(lFlag As Integer, lOutPreMainID As Integer, str1 As String, str2 As String, str3 As String) As Boolean
            Throw New NotImplementedException("MakeAllocateAuto")
        End Function
        Public Sub MakeAllocateCancel(lOutPreMainID As Integer)
            Throw New NotImplementedException("MakeAllocateCancel")
        End Sub
        Public Property OutPreMainQuantity As Double
        Public Property CustomerContactor As String
        Public Property CustomerFax As String
    End Class

    Public Class WMSFunMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Function MakeOBLToInMainWithOutItem(lOBLID As Integer) As Integer
            Throw New NotImplementedException("MakeOBLToInMainWithOutItem")
        End Function
        Public Function MakeOBLOutPreMain(lFlag As Integer, lOBLID As Integer) As Integer
            Throw New NotImplementedException("MakeOBLOutPreMain")
        End Function
        Public Function MakeOBLInMain(lOBLID As Integer, b1 As Boolean, b2 As Boolean, b3 As Boolean) As Integer
            Throw New NotImplementedException("MakeOBLInMain")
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
        Public Sub MakeDefFromMaterial()
            Throw New NotImplementedException("MakeDefFromMaterial")
        End Sub
    End Class

End Namespace
