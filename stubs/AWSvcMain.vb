' Stand-in for the maker's AWSvcMain library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWSvcMain

    Public Class SvcOrderPic
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "OrderPicID"
        Public Property OrderBillID As Integer
        Public Property B2CExpressID As Integer
        Public Property WMSInMainID As Integer
        Public Property WMSOutPreMainID As Integer
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property PicFileName As String
        Public Property PicNote As String
        Public Property PicDocumentNo As String
        Public Property PicPath As String
        Public Property PicSize As String
        Public Property PicFromType As Integer
        Public Property PicShowType As Integer
        Public Property InnerType As Integer
        Public Property DateTypeNo As String
        Public Property MTKeyNo As String
        Public Property MTType As Integer
        Public Property MstType As Integer
        Public Property PicLatitude As Double
        Public Property PicLongitude As Double
        Public Property PicLocation As String
    End Class

    Public Class SvcCBWholeBill
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property Obj_OrderBill As New SvcOrderBill
        Public Property Obj_Customer As New SvcOrderCustomer
        Public Property Obj_Stock As New SvcOrderStock
        Public Property Obj_Air As New SvcOrderAir
        Public Property Obj_Truck As New SvcOrderTruck
        Public Property Obj_Quantity As New SvcOrderQuantity
        Public Property Obj_Custom As New SvcOrderCustom
        Public Property Obj_Port As New SvcOrderPort
        Public Property Obj_Sea As New SvcOrderSea
        Public Property Obj_Shipper As New SvcOrderShipper

        ''' <summary>The parts kept in a row of their own keyed by the order's OrderBillID.</summary>
        Private Function Parts() As SysOrderPart()
            Return New SysOrderPart() {Obj_Customer, Obj_Stock, Obj_Air, Obj_Truck, Obj_Quantity, Obj_Custom, Obj_Port, Obj_Sea, Obj_Shipper}
        End Function

        ''' <summary>Loads the order (SvcOrderBill) lID and its parts; a part without a row stays empty.</summary>
        Public Overrides Function LoadFromDB(lID As Integer) As Boolean
            Obj_OrderBill.SetService(G_objService)
            If Not Obj_OrderBill.LoadFromDB(lID) Then
                ErrorMessage = Obj_OrderBill.ErrorMessage
                Return False
            End If
            For Each o As SysOrderPart In Parts()
                o.SetService(G_objService)
                If Not o.LoadFromDB(lID) Then o.ClearData()
            Next
            lMyID = lID
            Return True
        End Function

        ''' <summary>Saves the order (a new one when ObjStatus is SysObj_New), then each part under the order's id.</summary>
        Public Overrides Function SaveToDB() As Boolean
            Obj_OrderBill.SetService(G_objService)
            If ObjStatus = Global.Fennoza.AWSysPrevlige.SysConst.SysObjStatusConstants.SysObj_New Then Obj_OrderBill.OrderBillID = 0
            If Not Obj_OrderBill.SaveToDB() Then
                ErrorMessage = Obj_OrderBill.ErrorMessage
                Return False
            End If
            For Each o As SysOrderPart In Parts()
                o.SetService(G_objService)
                o.OrderBillID = Obj_OrderBill.OrderBillID
                If Not o.SaveToDB() Then
                    ErrorMessage = o.ErrorMessage
                    Return False
                End If
            Next
            lMyID = Obj_OrderBill.OrderBillID
            Return True
        End Function
        Public Property ObjStatus As Integer
    End Class

    Public Class MTObject
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Property ObjectNo As String
        Public Property ObjectNameC As String
        Public Property FinCode As String
    End Class

    Public Class SvcOrderBill
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "OrderBillID"
        Public Property SubOrderBillCode As String
        Public Property OrderBillCode As String
        Public Property AirSeaType As Integer
        Public Property ImExType As Integer
        Public Property WholePartType As Integer
        Public Property OBLInnerType As Integer
        Public Property DepartmentNo As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property SysInitTruckBill As Boolean
        Public Property SysInitTruckWithOBLID As Boolean
        Public Property ShippingDate As Date
        Public Property DRCode As String
        Public Property SubPayModeType As Integer
        Public Property VessleCode As String
        Public Property MBLNote As String
        Public Property OrderBillID As Integer
        Public Property VessleName As String
        Public Property VessleNo As String
        Public Property MBLCloseFlag As Integer
        Public Property StatusOrderBillType As Integer
        Public Property VANType As Integer
        Public Property LockFeeFlag As Integer
        Public Property OPNo As String
        Public Property SubDepNo As String
        Public Property OrderBillNote As String
        Public Property TransModeType As Integer
        Public Property PortOverDate As Date
        Public Property ClassNo As String
        Public Property SalesNo As String
        Public Property Voyage As String
    End Class

    Public Class SvcOrderCustomer
        Inherits SysOrderPart
        Public Property CustomerNo As String
        Public Property SubCustomerNo As String
        Public Property Contactor As String
        Public Property Tel As String
        Public Property Fax As String
        Public Property CustomerCode As String
        Public Property ContactorNo As String
        Public Property InvoHead As String
        Public Property FixShippingDate As Date
        Public Property FixArriveDate As Date
        Public Property FixDocType As Integer
        Public Property FixDocIndex As Integer
        Public Property DebitCount As Integer
    End Class

    Public Class SvcOrderStock
        Inherits SysOrderPart
        Public Property StockDate As Date
        Public Property StockCompanyNo As String
        Public Property StkGetType As Integer
        Public Property StockCutDate As Date
        Public Property StockNote As String
    End Class

    Public Class SvcOrderAir
        Inherits SysOrderPart
        Public Property FreightPayType As Integer
        Public Property To1 As String
    End Class

    Public Class SvcOrderTruck
        Inherits SysOrderPart
        Public Property TransportType As Integer
        Public Property TruckCompanyNo As String
        Public Property TruckCompanyEmail As String
        Public Property TruckDriverName As String
        Public Property TruckCode As String
        Public Property TruckCarType As Integer
        Public Property TruckCompanyTel As String
        Public Property TruckCompanyFax As String
    End Class

    Public Class SvcOrderQuantity
        Inherits SysOrderPart
        Public Property QuantityCount As Integer
        Public Property WeightCount As Double
        Public Property VolumnCount As Double
    End Class

    Public Class SvcOrderCustom
        Inherits SysOrderPart
        Public Property DocGetContactor As String
        Public Property CustomAgentNo As String
    End Class

    Public Class SvcOrderPort
        Inherits SysOrderPart
        Public Property PortRegionNo As String
        Public Property LoadProvinceNo As String
        Public Property LoadCityNo As String
        Public Property LoadAreaNo As String
        Public Property DestProvinceNo As String
        Public Property DestCityNo As String
        Public Property DestAreaNo As String
    End Class

    Public Class SvcOrderSea
        Inherits SysOrderPart
        Public Property AllContainerChar As String
    End Class

    Public Class SvcOrderShipper
        Inherits SysOrderPart
        Public Property ConsigneeNo As String
        Public Property Consignee As String
        Public Property ShipperPersonNo As String
        Public Property ActShipperNo As String
        Public Property Shippertel As String
        Public Property ShipperFax As String
        Public Property Shipper As String
        Public Property ActConsigneeNo As String
        Public Property ConsigneeTel As String
        Public Property ConsigneeTax As String
        Public Property ShipperNo As String
        Public Property ConsigneePerson As String
    End Class

    ''' <summary>
    ''' A part of an order, in a table of its own (SvcOrderCustomer ...) keyed by Order<Part>ID, the id that
    ''' SvcOrderBill holds for it; here that id is the order's OrderBillID.
    ''' </summary>
    Public Class SysOrderPart
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyIsIdentity As Boolean = False
        Public Property OrderBillID As Integer

        Protected Overrides ReadOnly Property KeyName As String
            Get
                Return "Order" & TableName.Substring("SvcOrder".Length) & "ID"
            End Get
        End Property

        Public Overrides Function LoadFromDB(lID As Integer) As Boolean
            If Not MyBase.LoadFromDB(lID) Then Return False
            OrderBillID = lID
            Return True
        End Function

        Public Overrides Function SaveToDB() As Boolean
            lMyID = OrderBillID
            Return MyBase.SaveToDB()
        End Function
    End Class

End Namespace
