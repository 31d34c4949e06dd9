' Stand-in for the maker's AWB2C library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWB2C

    Public Class B2CExpress
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "ExpressID"
        Public Property B2CStatus As Integer
        Public Property MakeingDate As Date
        Public Property MakeingPerson As String
        Public Property B2CCustomerNo As String
        Public Property PlatformNo As String
        Public Property WareHouseNo As String
        Public Property DepartmentNo As String
        Public Property B2CTraceCode As String
        Public Property BookingDate As Date
        Public Property UrgenType As Integer
        Public Property B2CPayMethod As Integer
        Public Property B2CPayType As Integer
        Public Property B2CSaleNo As String
        Public Property B2CStockQty As Double
        Public Property B2CStockWt As Double
        Public Property B2CStockVol As Double
        Public Property B2CNote As String
        Public Property B2CBarCode As String
        Public Property ExpressCorpNo As String
        Public Property FeeRecv1Amount As Double
        Public Property FeeRecv2Amount As Double
        Public Property FeeRecv3Amount As Double
        Public Property FeeRecv4Amount As Double
        Public Property FeeRecv5Amount As Double
        Public Property FeeRecvTotal As Double
        Public Property FeeExchRate As Double
        Public Property BuyerName As String
        Public Property BuyerTel As String
        Public Property BuyerEmail As String
        Public Property BuyerCode As String
        Public Property BuyerPaperType As Integer
        Public Property BuyerPaperCode As String
        Public Property BuyerAddress As String
        Public Property B2CDistributeNote As String
        Public Property B2CToPsn As String
        Public Property B2CToPhone As String
        Public Property B2CToMobile As String
        Public Property B2CToZIP As String
        Public Property B2CToAddr As String
        Public Property B2CToProvinceNo As String
        Public Property B2CToCityNo As String
        Public Property B2CToAreaNo As String
        Public Property B2CFromPsn As String
        Public Property B2CFromMobile As String
        Public Property B2CFromPhone As String
        Public Property B2CFromAddr As String
        Public Property B2CFromCompany As String
        Public Property B2CServiceNote As String
        Public Property B2CFromProvinceNo As String
        Public Property B2CFromCityNo As String
        Public Property B2CFromAreaNo As String
        Public Property B2CDistributeType As Integer
        Public Property ExpressID As Integer
        ''' <summary>Sets the parcel's quantity, weight and volume to the sums of its goods lines (WMSOutPreItem), when it has lines.</summary>
        Public Sub CheckTotal(lExpressID As Integer)
            G_objService.DB_Exec("UPDATE B2CExpress e JOIN (SELECT ExpressID,SUM(OutPreItemQty) q,SUM(OutPreItemTolWt) w,SUM(OutPreItemTolVol) v FROM WMSOutPreItem WHERE ExpressID=@p0 GROUP BY ExpressID) t ON t.ExpressID=e.ExpressID " &
                                 "SET e.B2CStockQty=t.q,e.B2CStockWt=t.w,e.B2CStockVol=t.v", lExpressID)
        End Sub
    End Class

End Namespace
