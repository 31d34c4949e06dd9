Imports AWSysBase
Imports Fennoza.AWTruckMain


Partial Module ModTMSCarBill

    ''' <summary>A date of a source row as an SQL value: quoted as yyyy-MM-dd HH:mm:ss, or Null where the row holds none.</summary>
    Private Function SubSQLDate(ByVal vDate As Object) As String
        ' Turns a column value into SQL text. A DBNull becomes the bare word Null, so the target
        ' column gets SQL NULL. Any other value is formatted as year-month-day with 24-hour time
        ' and wrapped in single quotes, ready to be concatenated into an INSERT.
        Return If(IsDBNull(vDate), "Null", "'" & Format(vDate, "yyyy-MM-dd HH:mm:ss") & "'")
    End Function
    
    '来自EDI的更新单证的附加信息
    Public Function MakeEDIUpdateCarBillInfo(G_objService As SysServer, lMyTrkCarBillID As Integer, strMyAttSQL As String) As Boolean
        ' A zero or negative trip ID returns False before any object or database work, so nothing
        ' is sent to the partner database.
        If lMyTrkCarBillID <= 0 Then Return False
        Dim objMyBill As New TrkCarBill
        objMyBill.SetService(G_objService)
        Dim strSQL As String = ""
        Dim dtMyBill As DataTable = Nothing
        ' If the local trip cannot be loaded, the function returns False. In that case no SQL is
        ' built or run, and the caller's strMyAttSQL is never executed.
        If objMyBill.LoadFromDB(lMyTrkCarBillID) = False Then
            Return False
        End If
        Dim strSvcOrderNodeSQL As String = ""
        Dim strTrkTraceSQL As String = ""
        Dim strMyUpdate As String = ""
        Dim lMyTrkCarBillIDInWebZT As Integer = 0
        ' The partner trip is looked up by comparing the local CarBillFlowNo with the partner's
        ' CarBillCode. The value is passed through SB_FormatSQLString before it is placed inside
        ' the quotes.
        strSQL = "Select TrkCarBillID From AWCargoWebZT.dbo.TrkCarBill " _
                    & " Where CarBillCode='" & G_objService.SB_FormatSQLString(objMyBill.CarBillFlowNo) & "'"
        dtMyBill = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If dtMyBill.Rows.Count > 0 Then
            ' Only the first matching partner row is used, so if several partner rows share the
            ' code, the one taken is not fixed.
            lMyTrkCarBillIDInWebZT = CInt(dtMyBill.Rows(0).Item("TrkCarBillID"))
        End If
        ' When no partner row exists, the function returns False without writing anything. The
        ' caller's strMyAttSQL is discarded as well.
        If lMyTrkCarBillIDInWebZT <= 0 Then
            Return False
        End If

        ' Only the first SvcOrderNode row for the local trip is copied, as a single INSERT. If the
        ' trip has no node row, strSvcOrderNodeSQL stays empty and the batch below only deletes
        ' the partner's node rows.
        strSQL = "Select * From SvcOrderNode Where TrkCarBillID=" & lMyTrkCarBillID
        dtMyBill = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If dtMyBill.Rows.Count > 0 Then
            ' The column list must stay in step with the values appended from the Values( line on.
            ' It holds 42 columns: OrderBillID, TrkCarBillID, then Flag, PersonNo, Date and
            ' ActualDate for each of nodes 1 to 10. Node 1's actual date is named
            ' OrderNodeActualDate, on both the target side and the source read.
            strSvcOrderNodeSQL = "Insert Into AWCargoWebZT.dbo.SvcOrderNode ("
            strSvcOrderNodeSQL &= "OrderBillID,"
            strSvcOrderNodeSQL &= "TrkCarBillID,"
            strSvcOrderNodeSQL &= "OrderNode1Flag,"
            strSvcOrderNodeSQL &= "OrderNode1PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode1Date,"
            strSvcOrderNodeSQL &= "OrderNodeActualDate,"
            strSvcOrderNodeSQL &= "OrderNode2Flag,"
            strSvcOrderNodeSQL &= "OrderNode2PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode2Date,"
            strSvcOrderNodeSQL &= "OrderNode2ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode3Flag,"
            strSvcOrderNodeSQL &= "OrderNode3PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode3Date,"
            strSvcOrderNodeSQL &= "OrderNode3ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode4Flag,"
            strSvcOrderNodeSQL &= "OrderNode4PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode4Date,"
            strSvcOrderNodeSQL &= "OrderNode4ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode5Flag,"
            strSvcOrderNodeSQL &= "OrderNode5PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode5Date,"
            strSvcOrderNodeSQL &= "OrderNode5ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode6Flag,"
            strSvcOrderNodeSQL &= "OrderNode6PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode6Date,"
            strSvcOrderNodeSQL &= "OrderNode6ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode7Flag,"
            strSvcOrderNodeSQL &= "OrderNode7PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode7Date,"
            strSvcOrderNodeSQL &= "OrderNode7ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode8Flag,"
            strSvcOrderNodeSQL &= "OrderNode8PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode8Date,"
            strSvcOrderNodeSQL &= "OrderNode8ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode9Flag,"
            strSvcOrderNodeSQL &= "OrderNode9PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode9Date,"
            strSvcOrderNodeSQL &= "OrderNode9ActualDate,"
            strSvcOrderNodeSQL &= "OrderNode10Flag,"
            strSvcOrderNodeSQL &= "OrderNode10PersonNo,"
            strSvcOrderNodeSQL &= "OrderNode10Date,"
            strSvcOrderNodeSQL &= "OrderNode10ActualDate"
            strSvcOrderNodeSQL &= ") Values("
            ' OrderBillID is copied unchanged from the local row, while TrkCarBillID on the next
            ' line is replaced by the partner database's own trip ID found above.
            strSvcOrderNodeSQL = CStr(strSvcOrderNodeSQL & dtMyBill.Rows(0).Item("OrderBillID") & ",")
            strSvcOrderNodeSQL &= lMyTrkCarBillIDInWebZT & ","
            ' Flags go through SB_MyVal and are written unquoted. Person numbers go through CStr
            ' and are quoted, so a DBNull person number makes CStr throw before any SQL is
            ' executed.
            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode1Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode1PersonNo"))) & "',"
            ' Dates use SubSQLDate, so an empty date is written as Null rather than as a quoted
            ' value.
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode1Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNodeActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode2Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode2PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode2Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode2ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode3Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode3PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode3Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode3ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode4Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode4PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode4Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode4ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode5Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode5PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode5Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode5ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode6Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode6PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode6Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode6ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode7Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode7PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode7Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode7ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode8Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode8PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode8Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode8ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode9Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode9PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode9Date")) & ","
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode9ActualDate")) & ","

            strSvcOrderNodeSQL &= G_objService.SB_MyVal(dtMyBill.Rows(0).Item("OrderNode10Flag")) & ","
            strSvcOrderNodeSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(0).Item("OrderNode10PersonNo"))) & "',"
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode10Date")) & ","
            ' The last value has no trailing comma. The statement is closed with ");" on the next
            ' append.
            strSvcOrderNodeSQL &= SubSQLDate(dtMyBill.Rows(0).Item("OrderNode10ActualDate")) & ""

            strSvcOrderNodeSQL &= ");"

        End If

        ' Every TrkTrace row of the local trip becomes its own INSERT, each starting on a new
        ' line. For example, three trace rows give three INSERT statements in strTrkTraceSQL.
        strSQL = "Select * From TrkTrace Where TrkCarBillID=" & lMyTrkCarBillID
        dtMyBill = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        strTrkTraceSQL = ""
        If dtMyBill.Rows.Count > 0 Then
            For i As Integer = 0 To dtMyBill.Rows.Count - 1
                strTrkTraceSQL &= vbCrLf & "Insert Into AWCargoWebZT.dbo.TrkTrace ("
                strTrkTraceSQL &= "OrderBillID,"
                strTrkTraceSQL &= "TrkCarBillID,"
                strTrkTraceSQL &= "MakingWX,"
                strTrkTraceSQL &= "CurrOBLStatus,"
                strTrkTraceSQL &= "CurrCBLStatus,"
                strTrkTraceSQL &= "TraceFromType,"
                strTrkTraceSQL &= "TraceAddress,"
                strTrkTraceSQL &= "TraceNote,"
                strTrkTraceSQL &= "TrcLongitude,"
                strTrkTraceSQL &= "TrcLatitude,"
                strTrkTraceSQL &= "ShowDate,"
                strTrkTraceSQL &= "MakingDate,"
                strTrkTraceSQL &= "MakingPersonNo,"
                strTrkTraceSQL &= "TraceVisType,"
                strTrkTraceSQL &= "GPSFromType"
                strTrkTraceSQL &= ") Values("
                ' OrderBillID is written as -1 for every trace row, whatever the source row holds.
                ' TrkCarBillID is replaced by the partner trip ID.
                strTrkTraceSQL &= -1 & ","
                strTrkTraceSQL &= lMyTrkCarBillIDInWebZT & ","
                ' Text columns pass through CStr and SB_FormatSQLString and are then quoted. A
                ' DBNull in MakingWX, TraceAddress, TraceNote or MakingPersonNo makes CStr throw.
                strTrkTraceSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(i).Item("MakingWX"))) & "',"
                strTrkTraceSQL &= G_objService.SB_MyVal(dtMyBill.Rows(i).Item("CurrOBLStatus")) & ","
                strTrkTraceSQL &= G_objService.SB_MyVal(dtMyBill.Rows(i).Item("CurrCBLStatus")) & ","
                strTrkTraceSQL &= G_objService.SB_MyVal(dtMyBill.Rows(i).Item("TraceFromType")) & ","
                strTrkTraceSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(i).Item("TraceAddress"))) & "',"
                strTrkTraceSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(i).Item("TraceNote"))) & "',"
                ' Coordinates, statuses and type codes go through SB_MyVal and are written
                ' unquoted.
                strTrkTraceSQL &= G_objService.SB_MyVal(dtMyBill.Rows(i).Item("TrcLongitude")) & ","
                strTrkTraceSQL &= G_objService.SB_MyVal(dtMyBill.Rows(i).Item("TrcLatitude")) & ","
                strTrkTraceSQL &= SubSQLDate(dtMyBill.Rows(i).Item("ShowDate")) & ","
                strTrkTraceSQL &= SubSQLDate(dtMyBill.Rows(i).Item("MakingDate")) & ","
                strTrkTraceSQL &= "'" & G_objService.SB_FormatSQLString(CStr(dtMyBill.Rows(i).Item("MakingPersonNo"))) & "',"
                strTrkTraceSQL &= G_objService.SB_MyVal(dtMyBill.Rows(i).Item("TraceVisType")) & ","
                strTrkTraceSQL &= G_objService.SB_MyVal(dtMyBill.Rows(i).Item("GPSFromType")) & ""
                strTrkTraceSQL &= ");"
            Next
        End If

        ' All statements run as one batch inside a T-SQL TRY block with a transaction. Any failing
        ' statement jumps to the CATCH, which rolls everything back and rethrows the error, so the
        ' partner database never keeps a partial copy.
        strMyUpdate = "Begin Try"
        strMyUpdate &= vbCrLf & "    Begin Transaction"
        strMyUpdate &= vbCrLf & "" & ""
        ' The TrkCarBillID>0 condition is always met here, because the partner ID was checked to
        ' be positive above. Deleting both tables first makes a repeated call replace the copied
        ' rows rather than add duplicates.
        strMyUpdate &= vbCrLf & "Delete AWCargoWebZT.dbo.SvcOrderNode Where TrkCarBillID>0 And " _
                    & " TrkCarBillID=" & lMyTrkCarBillIDInWebZT
        strMyUpdate &= vbCrLf & "Delete AWCargoWebZT.dbo.TrkTrace Where TrkCarBillID>0 And " _
                    & " TrkCarBillID=" & lMyTrkCarBillIDInWebZT
        ' The order is: deletes, then the node insert, then the trace inserts. For example, one
        ' node row and three trace rows give two deletes and four inserts, followed by the
        ' caller's SQL.
        strMyUpdate &= vbCrLf & "" & strSvcOrderNodeSQL
        strMyUpdate &= vbCrLf & "" & strTrkTraceSQL
        ' The caller's SQL runs last, in the same transaction. A status update passed in by the
        ' callers is therefore applied only if the deletes and copies before it succeed.
        strMyUpdate &= vbCrLf & "" & strMyAttSQL
        strMyUpdate &= vbCrLf & "" & ""
        strMyUpdate &= vbCrLf & "    Commit Transaction"
        strMyUpdate &= vbCrLf & "End Try"
        strMyUpdate &= vbCrLf & "Begin Catch"
        strMyUpdate &= vbCrLf & "    Rollback Transaction;"
        strMyUpdate &= vbCrLf & "    Throw;"
        strMyUpdate &= vbCrLf & "End Catch"

        ' The function's result is whatever DB_ExecUpdateSQL returns for the whole batch.
        Return G_objService.DB_ExecUpdateSQL(strMyUpdate, False)
    End Function

End Module
