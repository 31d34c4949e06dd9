Imports System.Data
Imports AWSysBase
''' <summary>
''' Copies picture records from the current database into SvcOrderPic of the AWCargoWebZT database
''' as literal INSERT statements. For each ID in a comma list, the picture is loaded and its order
''' link is translated to the target order. An INSERT is then appended, and the whole batch runs in
''' one DB_ExecUpdateSQL call. The other link columns and PicData are written as -1 or Null rather
''' than carried over. Two helpers map local order and car-bill IDs to target IDs by matching
''' business codes.
''' </summary>
Module modTMSAnnexPic
    ''' <summary>
    ''' The Boolean returned is DB_ExecUpdateSQL's result for the whole batch.
    ''' </summary>
    Public Function SubEDI_TMSToZTPic(ByVal strMethod As String, ByVal G_objService As SysServer, ByVal strCustomerNo As String, _
        ByVal strMyOrderPicID As String, _
        ByVal oResult As EDIResult, _
        ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean
        ' One instance is reused: each LoadFromDB overwrites its fields before that ID's INSERT
        ' reads them.
        Dim oOrderPic As AWSvcMain.SvcOrderPic = New AWSvcMain.SvcOrderPic
        oOrderPic.SetService(G_objService)

        Dim i As Integer = 0
        Dim strTempSQL As String = ""
        ' strMyOrderPicID is a list such as 12,15,20, which is walked by 1-based position.
        Dim j As Integer = G_objService.SB_SeperateGetCount(strMyOrderPicID, ",")
        Dim lTempOrderPicID As Integer = 0
        For i = 1 To j
            lTempOrderPicID = G_objService.SB_SeperateGetItem(strMyOrderPicID, i, ",")
            ' IDs that fail to load are skipped silently, which leaves fewer INSERT lines in the
            ' batch.
            If oOrderPic.LoadFromDB(lTempOrderPicID) = True Then
                ' The column list and value list each hold 36 entries in matching order. Adding a
                ' column means adding a value at the same position.
                strTempSQL += vbCrLf & "Insert Into AWCargoWebZT.dbo.SvcOrderPic ("
                strTempSQL += "OrderBillID,"
                strTempSQL += "HBillID,"
                strTempSQL += "PicDocumentNo,"
                strTempSQL += "PicFileName,"
                strTempSQL += "PicPath,"
                strTempSQL += "PicNote,"
                strTempSQL += "PicData,"
                strTempSQL += "MakingDate,"
                strTempSQL += "MakingPersonNo,"
                strTempSQL += "PicSize,"
                strTempSQL += "OutID1,"
                strTempSQL += "OutID2,"
                strTempSQL += "OutID3,"
                strTempSQL += "OutID4,"
                strTempSQL += "OutID5,"
                strTempSQL += "PicFromType,"
                strTempSQL += "PicShowType,"
                strTempSQL += "InnerType,"
                strTempSQL += "DateTypeNo,"
                strTempSQL += "WMSInPreMainID,"
                strTempSQL += "WMSInMainID,"
                strTempSQL += "WMSOutPreMainID,"
                strTempSQL += "WMSOutMainID,"
                strTempSQL += "TrkCarBillID,"
                strTempSQL += "TrkTruckBillID,"
                strTempSQL += "TrkProcessID,"
                strTempSQL += "ConBillID,"
                strTempSQL += "MTKeyNo,"
                strTempSQL += "MTType,"
                strTempSQL += "B2CExpressID,"
                strTempSQL += "MstType,"
                strTempSQL += "PicLatitude,"
                strTempSQL += "PicLongitude,"
                strTempSQL += "PicLocation,"
                strTempSQL += "OMSLSOrderID,"
                strTempSQL += "MortgageID"
                strTempSQL += ") Values("
                ' Only the order link is translated. A negative ID stays -1, and an order missing
                ' from the target becomes 0.
                strTempSQL += MakeZTOrderBillID(G_objService, oOrderPic.OrderBillID) & ","
                strTempSQL += -1 & ","
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.PicDocumentNo) & "',"
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.PicFileName) & "',"
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.PicPath) & "',"
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.PicNote) & "',"
                ' PicData is written as Null, so only the name and path are copied.
                strTempSQL += "Null,"
                ' Dates are quoted text to the second, so milliseconds are dropped.
                strTempSQL += "'" & Format(oOrderPic.MakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.MakingPersonNo) & "',"
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.PicSize) & "',"
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += oOrderPic.PicFromType & ","
                strTempSQL += oOrderPic.PicShowType & ","
                strTempSQL += oOrderPic.InnerType & ","
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.DateTypeNo) & "',"
                ' These eight warehouse, trucking and container links are written as -1 whatever
                ' the source holds.
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += -1 & ","
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.MTKeyNo) & "',"
                strTempSQL += oOrderPic.MTType & ","
                strTempSQL += -1 & ","
                strTempSQL += oOrderPic.MstType & ","
                ' Numbers are appended unquoted, using their default string conversion.
                strTempSQL += oOrderPic.PicLatitude & ","
                strTempSQL += oOrderPic.PicLongitude & ","
                strTempSQL += "'" & G_objService.SB_FormatSQLString(oOrderPic.PicLocation) & "',"
                strTempSQL += -1 & ","
                strTempSQL += -1 & ""

                strTempSQL += ");"
            End If
        Next
        ' All INSERTs run as one SQL text, separated by line breaks and semicolons.
        Return G_objService.DB_ExecUpdateSQL(strTempSQL, False)
    End Function

    ''' <summary>
    ''' Reads the local order's SubOrderBillCode, then finds the target order whose OrderBillCode
    ''' equals it. Negative input returns -1. When either query finds no row, the function falls
    ''' through and returns the Integer default 0.
    ''' </summary>
    Private Function MakeZTOrderBillID(ByVal G_objService As SysServer, ByVal lMyHSOrderBillID As Integer) As Integer
        If lMyHSOrderBillID < 0 Then
            Return -1
        End If
        Dim strSQL As String = ""
        Dim oTable As DataTable = Nothing
        strSQL = "Select SubOrderBillCode From SvcOrderBill where OrderBillID=" & lMyHSOrderBillID
        oTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        Dim strOutOrderBillCode As String = ""
        If (oTable.Rows.Count > 0) Then
            strOutOrderBillCode = G_objService.SB_MyTrim(oTable.Rows(0)("SubOrderBillCode"))
            strSQL = "Select OrderBillID From AWCargoWebZT.dbo.SvcOrderBill Where OrderBillCode='" & G_objService.SB_FormatSQLString(strOutOrderBillCode) & "'"
            oTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If (oTable.Rows.Count > 0) Then
                Return G_objService.SB_MyVal(oTable.Rows(0)("OrderBillID"))
            Else
                'HS数据已经同步，则目标库应该有这个订单
            End If
        End If
    End Function
    ''' <summary>
    ''' Matches the local CarBillFlowNo against the target's CarBillCode. Negative input returns -1,
    ''' and no match returns 0.
    ''' </summary>
    Private Function MakeZTCarBillID(ByVal G_objService As SysServer, ByVal lMyHSCarBillID As Integer) As Integer
        If lMyHSCarBillID < 0 Then
            Return -1
        End If
        Dim strSQL As String = ""
        Dim oTable As DataTable = Nothing
        strSQL = "Select CarBillFlowNo From TrkCarBill where TrkCarBillID=" & lMyHSCarBillID
        oTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        Dim strOutCarBillCode As String = ""
        If (oTable.Rows.Count > 0) Then
            strOutCarBillCode = G_objService.SB_MyTrim(oTable.Rows(0)("CarBillFlowNo"))
            strSQL = "Select TrkCarBillID From AWCargoWebZT.dbo.TrkCarBill Where CarBillCode='" & G_objService.SB_FormatSQLString(strOutCarBillCode) & "'"
            oTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If (oTable.Rows.Count > 0) Then
                Return G_objService.SB_MyVal(oTable.Rows(0)("TrkCarBillID"))
            Else
                'HS数据已经同步，则目标库应该有这个订单
            End If
        End If
    End Function
End Module
