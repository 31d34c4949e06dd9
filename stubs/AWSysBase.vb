' Stand-in for the maker's AWSysBase library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWSysBase

    Public Class SysConst
        Public Enum MaintainTypeConstants
            MTCarrier = 1
            MTDepartment
            MTFeeSort
            MTCity
            MTLine
            City
            ConstCostFeeGrp
            ConstLinerNo
            ConstLocation
            EnumCUSTOMER
            EnumUSER
            Proince
            TrafficArea
            Customer
            Department
            Shipper
        End Enum
        Public Enum AccLogConstants
            ConstAcc_CD_ZCPTZT
        End Enum
        Public Enum ParaMenuDataConstants
            ConstPersonNo = 101
        End Enum
        Public Enum SysObjStatusConstants
            conObjStatus_Add = 1
        End Enum
    End Class

End Namespace
