' Copies the order-node and trace records of one car bill from the AWCargoWebHS database into
' AWCargoWebZT. MakeEDIUpdateZTCarBillInfo loads the local TrkCarBill and finds the source car
' bill whose CarBillFlowNo matches its CarBillCode. It then builds INSERT text from that car
' bill's SvcOrderNode and TrkTrace rows. The deletes of the existing target rows, those inserts
' and SQL supplied by the caller are wrapped into one SQL Server TRY/CATCH batch and sent in a
' single update call. Target rows are keyed by the local car bill id, so each run replaces what
' the previous run wrote.
Option Explicit On
Imports AWSysBase
Imports AWSysBase.SysUserLogin
Imports AWSysBase.SysMacro
Imports AWSysBase.SysData
Imports AWSysBase.SysEmp
Imports AWSysBase.SysContactInfo
Imports AWSysBase.SysOrgInfo
Imports AWSysBase.SysOrgBill
Imports AWSysBase.SysUNCode
Imports AWSysBase.SysCommon
Imports AWSysPrevlige.SysSvcRight
Imports AWWMSMain.WarehouseTransfer
Imports AWWMSMain.WMSOrder
Imports AWWMSMain.WMSOrderOut
Imports Fennoza.AWTruckBase
Imports Newtonsoft.Json
Imports Fennoza.AWTruckBase.TrkReport


Partial Module ModTMSCarBill


    ''' <summary>
    ''' Returns False without touching the target database in three cases: the id is zero or
    ''' negative, the car bill can't be loaded, or no source car bill matches. Otherwise it returns
    ''' whatever DB_ExecUpdateSQL returns for the batch. strMyAttSQL is appended verbatim, so it
    ''' must hold complete T-SQL statements; an empty string adds nothing to the batch.
    ''' </summary>
    Public Function MakeEDIUpdateZTCarBillInfo(ByVal G_objService As AWSysBase.SysServer, ByVal lMyTrkCarBillID As Integer, ByVal strMyAttSQL As String) As Boolean

        If lMyTrkCarBillID <= 0 Then Return False
        ' The loaded car bill supplies CarBillCode, the only link used to find the matching record
        ' in the source database.
        Dim objCarBill As New Fennoza.AWTruckMain.TrkCarBill
        objCarBill.SetService(G_objService)

        Dim strSQL As String = ""
        Dim objMyData As DataTable = Nothing
        Dim lEDICarBillID As Integer

        If objCarBill.LoadFromDB(lMyTrkCarBillID) = False Then
            Return False
        End If
        Dim strOrderNode As String = ""
        Dim strTraceSQL As String = ""
        '----------------------------------------------------------------------------------------------
        strSQL = "Select TrkCarBillID From AWCargoWebHS.dbo.TrkCarBill " &
                " Where CarBillFlowNo='" & G_objService.SB_FormatSQLString(objCarBill.CarBillCode) & "'"
        ' The source row is found by code rather than by id, because it has its own id, read into
        ' lEDICarBillID and used for the two source queries that follow. If several rows match,
        ' only the first is used.
        objMyData = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If objMyData.Rows.Count > 0 Then

            lEDICarBillID = objMyData.Rows(0)("TrkCarBillID")

            strSQL = "Select * From AWCargoWebHS.dbo.SvcOrderNode Where TrkCarBillID=" & lEDICarBillID
            objMyData = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' Only the first SvcOrderNode row is copied. With no row, strOrderNode stays empty, so
            ' the batch deletes the target node row and inserts none.
            If objMyData.Rows.Count > 0 Then
                ' The column list and the value list below must keep the same order and count:
                ' OrderBillID, TrkCarBillID, then four columns for each of the ten nodes, giving 2
                ' + 10 × 4 = 42 columns. A column added here needs its value added at the same
                ' position below.
                strOrderNode = "Insert Into AWCargoWebZT.dbo.SvcOrderNode ("
                strOrderNode += "OrderBillID,"
                strOrderNode += "TrkCarBillID,"
                strOrderNode += "OrderNode1Flag,"
                strOrderNode += "OrderNode1PersonNo,"
                strOrderNode += "OrderNode1Date,"
                ' Node 1's actual date is the column OrderNodeActualDate, without the digit, and
                ' the value at the matching position reads the source column of the same name.
                strOrderNode += "OrderNodeActualDate,"
                strOrderNode += "OrderNode2Flag,"
                strOrderNode += "OrderNode2PersonNo,"
                strOrderNode += "OrderNode2Date,"
                strOrderNode += "OrderNode2ActualDate,"
                strOrderNode += "OrderNode3Flag,"
                strOrderNode += "OrderNode3PersonNo,"
                strOrderNode += "OrderNode3Date,"
                strOrderNode += "OrderNode3ActualDate,"
                strOrderNode += "OrderNode4Flag,"
                strOrderNode += "OrderNode4PersonNo,"
                strOrderNode += "OrderNode4Date,"
                strOrderNode += "OrderNode4ActualDate,"
                strOrderNode += "OrderNode5Flag,"
                strOrderNode += "OrderNode5PersonNo,"
                strOrderNode += "OrderNode5Date,"
                strOrderNode += "OrderNode5ActualDate,"
                strOrderNode += "OrderNode6Flag,"
                strOrderNode += "OrderNode6PersonNo,"
                strOrderNode += "OrderNode6Date,"
                strOrderNode += "OrderNode6ActualDate,"
                strOrderNode += "OrderNode7Flag,"
                strOrderNode += "OrderNode7PersonNo,"
                strOrderNode += "OrderNode7Date,"
                strOrderNode += "OrderNode7ActualDate,"
                strOrderNode += "OrderNode8Flag,"
                strOrderNode += "OrderNode8PersonNo,"
                strOrderNode += "OrderNode8Date,"
                strOrderNode += "OrderNode8ActualDate,"
                strOrderNode += "OrderNode9Flag,"
                strOrderNode += "OrderNode9PersonNo,"
                strOrderNode += "OrderNode9Date,"
                strOrderNode += "OrderNode9ActualDate,"
                strOrderNode += "OrderNode10Flag,"
                strOrderNode += "OrderNode10PersonNo,"
                strOrderNode += "OrderNode10Date,"
                strOrderNode += "OrderNode10ActualDate"
                strOrderNode += ") Values("

                ' OrderBillID is copied from the source row unchanged and without quotes, unlike
                ' the trace rows below, which all get -1.
                strOrderNode = strOrderNode & objMyData.Rows(0)("OrderBillID") & ","
                ' The target row is stored under the local id, not the source id, so the
                ' delete below can find it on the next run.
                strOrderNode += lMyTrkCarBillID & ","
                ' Each node adds four values in a fixed pattern. The flag goes through SB_MyVal.
                ' The person number is escaped by SB_FormatSQLString and then quoted. The two
                ' dates go through SubSQLDate with no quotes added here, so its output must
                ' already be a valid SQL value.
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode1Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode1PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode1Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNodeActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode2Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode2PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode2Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode2ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode3Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode3PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode3Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode3ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode4Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode4PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode4Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode4ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode5Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode5PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode5Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode5ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode6Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode6PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode6Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode6ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode7Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode7PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode7Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode7ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode8Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode8PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode8Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode8ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode9Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode9PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode9Date")) & ","
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode9ActualDate")) & ","
                strOrderNode += G_objService.SB_MyVal(objMyData.Rows(0)("OrderNode10Flag")) & ","
                strOrderNode += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(0)("OrderNode10PersonNo")) & "',"
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode10Date")) & ","
                ' The last value has no trailing comma, and the closing ");" ends the statement so
                ' the trace inserts can follow it in the same batch.
                strOrderNode += SubSQLDate(objMyData.Rows(0)("OrderNode10ActualDate")) & ""
                strOrderNode += ");"
            End If
            ' Unlike the node row, every trace row of the source car bill is copied, one INSERT
            ' per row.
            strSQL = "Select * From AWCargoWebHS.dbo.TrkTrace" &
                        " Where TrkCarBillID=" & lEDICarBillID
            objMyData = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If objMyData.Rows.Count > 0 Then
                For i As Integer = 0 To objMyData.Rows.Count - 1

                    ' Each trace insert starts on a new line and ends with ";", so any number
                    ' of rows can be joined into one batch. With no trace rows, strTraceSQL
                    ' stays empty, and the target traces are only deleted.
                    strTraceSQL += vbCrLf & "Insert Into AWCargoWebZT.dbo.TrkTrace ("
                    strTraceSQL += "OrderBillID,"
                    strTraceSQL += "TrkCarBillID,"
                    strTraceSQL += "MakingWX,"
                    strTraceSQL += "CurrOBLStatus,"
                    strTraceSQL += "CurrCBLStatus,"
                    strTraceSQL += "TraceFromType,"
                    strTraceSQL += "TraceAddress,"
                    strTraceSQL += "TraceNote,"
                    strTraceSQL += "TrcLongitude,"
                    strTraceSQL += "TrcLatitude,"
                    strTraceSQL += "ShowDate,"
                    strTraceSQL += "MakingDate,"
                    strTraceSQL += "MakingPersonNo,"
                    strTraceSQL += "TraceVisType,"
                    strTraceSQL += "GPSFromType"
                    ' The 15 columns above are matched one to one, in order, by the 15 values that
                    ' follow.
                    strTraceSQL += ") Values("

                    ' Every copied trace gets -1 as OrderBillID rather than a source value. Only
                    ' TrkCarBillID, set to the local id, ties the trace to the car bill.
                    strTraceSQL += -1 & ","
                    strTraceSQL += lMyTrkCarBillID & ","
                    strTraceSQL += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(i)("MakingWX")) & "',"
                    strTraceSQL += G_objService.SB_MyVal(objMyData.Rows(i)("CurrOBLStatus")) & ","
                    strTraceSQL += G_objService.SB_MyVal(objMyData.Rows(i)("CurrCBLStatus")) & ","
                    strTraceSQL += G_objService.SB_MyVal(objMyData.Rows(i)("TraceFromType")) & ","
                    strTraceSQL += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(i)("TraceAddress")) & "',"
                    strTraceSQL += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(i)("TraceNote")) & "',"
                    strTraceSQL += G_objService.SB_MyVal(objMyData.Rows(i)("TrcLongitude")) & ","
                    strTraceSQL += G_objService.SB_MyVal(objMyData.Rows(i)("TrcLatitude")) & ","
                    strTraceSQL += SubSQLDate(objMyData.Rows(i)("ShowDate")) & ","
                    strTraceSQL += SubSQLDate(objMyData.Rows(i)("MakingDate")) & ","
                    strTraceSQL += "'" & G_objService.SB_FormatSQLString(objMyData.Rows(i)("MakingPersonNo")) & "',"
                    strTraceSQL += G_objService.SB_MyVal(objMyData.Rows(i)("TraceVisType")) & ","
                    strTraceSQL += G_objService.SB_MyVal(objMyData.Rows(i)("GPSFromType")) & ""
                    strTraceSQL += ");"
                Next
            End If


            ' The deletes, the inserts and strMyAttSQL run as one batch inside one
            ' transaction, so they commit together or are rolled back together. The catch
            ' block rolls back and raises the error again, so the call reports the failure.
            strSQL = "Begin Try"
            strSQL += vbCrLf & "    Begin Transaction"
            strSQL += vbCrLf & ""
            '先删除由托运单中（SvcOrderNode，TrkTrace）
            strSQL += vbCrLf & "Delete AWCargoWebZT.dbo.SvcOrderNode Where AWCargoWebZT.dbo.SvcOrderNode.TrkCarBillID>0 And AWCargoWebZT.dbo.SvcOrderNode.TrkCarBillID=" & lMyTrkCarBillID
            strSQL += vbCrLf & "Delete AWCargoWebZT.dbo.TrkTrace Where AWCargoWebZT.dbo.TrkTrace.TrkCarBillID>0 And AWCargoWebZT.dbo.TrkTrace.TrkCarBillID=" & lMyTrkCarBillID
            '插入节点和跟踪信息
            strSQL += vbCrLf & strOrderNode
            strSQL += vbCrLf & strTraceSQL
            ' The caller's SQL runs after the copies inside the same transaction, so a failure in
            ' it also undoes the deletes and inserts.
            strSQL += vbCrLf & strMyAttSQL
            strSQL += vbCrLf & ""

            strSQL += vbCrLf & "    Commit Transaction"
            strSQL += vbCrLf & "End Try"
            strSQL += vbCrLf & "Begin Catch"
            strSQL += vbCrLf & "    Rollback Transaction;"
            strSQL += vbCrLf & "    Throw;"
            strSQL += vbCrLf & "End Catch"
            ' The whole batch goes to the server in one call, so its result covers the deletes,
            ' the inserts and the caller's statements together.
            Return G_objService.DB_ExecUpdateSQL(strSQL, False)
        Else
            ' No source car bill matched, so nothing is deleted or inserted and the target rows
            ' stay as they were.
            Return False
        End If


    End Function


End Module
