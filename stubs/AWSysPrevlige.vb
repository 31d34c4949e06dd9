' Stand-in for the maker's AWSysPrevlige library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWSysPrevlige

    Public Enum SysAccLogType
        SendOA
    End Enum

    Public Class SysEDIOpMTType
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "EDIOpMTTypeID"
        Public Property EDIOpTypeIdx As Integer
        Public Property MTSendURL As String
        Public Property MTEDINote As String
        Public Property MTEDIUid As String
        Public Property MTSendParaData As String
        Public Property MTSendParaOther As String
    End Class

    Public Class SysEDIOpMain
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "EDIOpMainID"

        ''' <summary>
        ''' Records one exchange: the SysEDIOpMain row of (type, main id) -- a new one when there is no
        ''' main id -- with its latest status, and a SysEDIOpHis row with the main id as its key (HisKey1, the KeyID
        ''' that EDIExecHis replays with), the data, the reply and the note.
        ''' </summary>
        Public Sub MakeEDIResult(lEDIOpTypeIdx As Integer, bFlag As Boolean, lStatus As Integer, strMsg As String, lMainID As Integer, lSubID As Integer, strMainKey As String, strHisData As String, strResult As String, strNote As String, lFlag2 As Integer)
            Dim dt As DataTable = G_objService.DB_Query("SELECT EDIOpMainID FROM SysEDIOpMain WHERE EDIType=@p0 AND MainID=@p1 AND MainID>0", lEDIOpTypeIdx, lMainID)
            If dt.Rows.Count > 0 Then
                lMyID = CInt(dt.Rows(0)(0))
                G_objService.DB_Exec("UPDATE SysEDIOpMain SET EDIStatus=@p0,EDIMsg=@p1,MainKey=@p2,SubID=@p3,EDIDate=NOW() WHERE EDIOpMainID=@p4", lStatus, strMsg, strMainKey, lSubID, lMyID)
            Else
                G_objService.DB_Exec("INSERT INTO SysEDIOpMain (EDIType,MainID,SubID,MainKey,EDIStatus,EDIMsg,EDIDate) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,NOW())", lEDIOpTypeIdx, lMainID, lSubID, strMainKey, lStatus, strMsg)
                lMyID = CInt(G_objService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
            End If
            G_objService.DB_Exec("INSERT INTO SysEDIOpHis (EDIOpMainID,HisResult,HisMsg,HisKey1,HisData,HisResultData,HisNote,HisFlag,HisDate) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,NOW())",
                                 lMyID, lStatus, strMsg, lMainID, strHisData, strResult, strNote, lFlag2)
            EDIOpHisID = CInt(G_objService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
        End Sub
        Public Property EDIOpHisID As Integer
    End Class

    Public Class SysEDIOpInner
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Protected Overrides ReadOnly Property KeyName As String = "EDIOpInnerID"
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property InnerKey As String
        Public Property InnerMstType As Integer
        Public Property FromID As Integer
        Public Property FromCode As String
        Public Property FromHisID As Integer
        Public Property ToID As Integer
        Public Property ToCode As String
    End Class

    Public Class SysAccLog
        Inherits Global.Fennoza.AWSysBase.SysDBObject
        Public Enum LogType
            LTOpCBNew
        End Enum
        Public Property AccLogType As Integer
        Public Property B2CExpressID As Integer
        Public Property MTKeyNo As String
        Public Property MTType As Integer
        Public Property OperateDate As Date
        Public Property OperateNote As String
        Public Property OperatePersonNo As String
        Public Property OrderBillID As Integer
        Public Property WMSOutPreMainID As Integer
    End Class

    Public Class SysConst
        Public Enum Paras
            LoginSerialNo = 101
        End Enum
        Public Enum MaintainTypeConstants
            CompanyMT = 101
            Company_MT
            ConsigneeMT
            ContactorMT
            Contactor_MT
            RegionMT
            TruckCompanyMT
        End Enum
        Public Enum SysObjStatusConstants
            SysObj_New = 1
        End Enum
    End Class

End Namespace
