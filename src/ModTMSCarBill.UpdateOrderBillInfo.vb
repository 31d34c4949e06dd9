' Copies one order's follow-up data from the connection's default database into the matching order
' in AWCargoWebZT and sets that order's status there. The method loads the order through
' TrkOrderBill and uses its SubOrderBillCode to find the target order ID. It then reads the
' order's node, trace, account-log, accident and picture rows and builds INSERT text for each one,
' with the target ID in place of the source ID. All of the text is joined into one T-SQL batch.
' Inside a transaction, the batch deletes the target's old rows of those kinds, inserts the new
' ones and updates the status, and the service then runs it.
Imports AWSvcMain
Imports AWSysBase
Imports Fennoza.AWTruckMain

Partial Module ModTMSCarBill

    ''' <summary>
    ''' lMyOrderBillID is the order's ID in the default database, and lMyStatusOrderBillType is
    ''' written as-is into the target order's StatusOrderBillType. Every read happens before any
    ''' write, and all writes go out in a single call at the end. A False from the early checks
    ''' therefore means nothing was changed. Otherwise the result is whatever DB_ExecUpdateSQL
    ''' returns for the whole batch.
    ''' </summary>
    Function MakeEDIUpdateOrderBillInfo(ByVal G_objService As SysServer,
                                        ByVal lMyOrderBillID As Integer, ByVal lMyStatusOrderBillType As Integer) As Boolean
        ' A zero or negative ID can't name a stored order, so the method stops before any database
        ' call is made.
        If lMyOrderBillID <= 0 Then
            Return False
        End If
        ' The object is used only to load the order and read SubOrderBillCode. No other field of
        ' it takes part in the copy.
        Dim objCBWhole As New TrkOrderBill
        ' The loader needs the same service that runs the later queries, so the service is
        ' attached before LoadFromDB is called.
        objCBWhole.SetService(G_objService)
        ' MyStrSql and MyTableTemp are reused for each query below. Each select replaces the table
        ' from the previous step, so every block must finish reading its rows before the next
        ' select runs.
        Dim MyStrSql As String = ""
        Dim MyTableTemp As DataTable = Nothing
        ' nWayBillID holds the order's ID in AWCargoWebZT. Every INSERT, DELETE and UPDATE built
        ' below uses it, never lMyOrderBillID. For example, local order 1205 whose
        ' SubOrderBillCode matches a target order with OrderBillID 88 has all of its copied rows
        ' written with 88.
        Dim nWayBillID As Integer

        ' Starting at 0 lets the check after the lookup catch a row whose OrderBillID is not
        ' positive.
        nWayBillID = 0
        ' If the order can't be loaded, the method returns False before it reads the target
        ' database.
        If objCBWhole.LoadFromDB(lMyOrderBillID) Then
            ' The match is on the text code, not the ID, because the two databases number their
            ' orders separately. The local SubOrderBillCode is compared with OrderBillCode in the
            ' target's SvcOrderBill. Both the source tables below and this AWCargoWebZT.dbo table
            ' are reached through the same service connection.
            MyStrSql = "Select OrderBillID From AWCargoWebZT.dbo.SvcOrderBill Where OrderBillCode='" & G_objService.SB_FormatSQLString(objCBWhole.Obj_OrderBill.SubOrderBillCode) & "'"
            ' The select has no ORDER BY. If several target orders share the code, which one comes
            ' back first is not fixed.
            MyTableTemp = G_objService.DB_ExecSelectSQLTable(MyStrSql, False)
            ' No target order with that code means there is nothing to copy into, so the method
            ' returns False and writes nothing.
            If MyTableTemp.Rows.Count > 0 Then
                ' Only the first matching row's ID is used.
                nWayBillID = MyTableTemp.Rows(0).Item("OrderBillID")
            Else
                ' Returning here leaves both databases untouched.
                Return False
            End If
        Else
            ' A failed load ends the method with False, in the same way as a missing target.
            Return False
        End If
        ' This guards against a target row whose OrderBillID is zero or negative. The deletes
        ' below also test OrderBillID>0, so such an ID could never be cleared correctly.
        If nWayBillID <= 0 Then
            Return False
        End If
        '订单流程
        MyStrSql = "Select * From SvcOrderNode Where OrderBillID=" & lMyOrderBillID
        ' Only one node row per order is copied, because the values come from Rows(0) alone. If
        ' the source has several rows for the order, the rest are ignored.
        MyTableTemp = G_objService.DB_ExecSelectSQLTable(MyStrSql, False)
        ' The string stays empty when the source has no node row. The DELETE of the target's
        ' SvcOrderNode still runs in the batch, so the target order is left with no node row at
        ' all.
        Dim MyStrSqlInsertNode As String = ""
        ' The node INSERT is built once, outside any loop, with the ten node stages listed one
        ' after another.
        If MyTableTemp.Rows.Count > 0 Then
            ' The column list is written out in full, and the VALUES part below must follow it in
            ' the same order. Adding or removing a column means changing both lists at the same
            ' position.
            MyStrSqlInsertNode = "Insert Into AWCargoWebZT.dbo.SvcOrderNode ("
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderBillID,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "TrkCarBillID,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode1Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode1PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode1Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNodeActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode2Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode2PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode2Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode2ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode3Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode3PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode3Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode3ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode4Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode4PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode4Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode4ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode5Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode5PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode5Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode5ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode6Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode6PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode6Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode6ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode7Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode7PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode7Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode7ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode8Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode8PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode8Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode8ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode9Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode9PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode9Date,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode9ActualDate,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode10Flag,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode10PersonNo,"
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode10Date,"
            ' The last column has no trailing comma, so the list closes cleanly before ")
            ' Values(".
            MyStrSqlInsertNode = MyStrSqlInsertNode & "OrderNode10ActualDate"
            MyStrSqlInsertNode = MyStrSqlInsertNode & ") Values("
            ' The target order ID takes the place of the source OrderBillID. This is the only
            ' value in the statement that doesn't come from the source row.
            MyStrSqlInsertNode = MyStrSqlInsertNode & nWayBillID & ","
            ' Numeric fields go through SB_MyVal and are written without quotes. Whatever it
            ' returns is placed in the SQL as a bare value.
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("TrkCarBillID")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode1Flag")) & ","
            ' Text fields go through SB_FormatSQLString and are then wrapped in single quotes
            ' added here. The helper's output must not add its own quotes.
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode1PersonNo")) & "',"
            ' SubSQLDate's result is inserted with no quotes around it. That output must therefore
            ' already be a complete SQL value, including for an empty date.
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode1Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNodeActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode2Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode2PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode2Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode2ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode3Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode3PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode3Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode3ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode4Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode4PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode4Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode4ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode5Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode5PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode5Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode5ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode6Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode6PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode6Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode6ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode7Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode7PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode7Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode7ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode8Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode8PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode8Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode8ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode9Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode9PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode9Date")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode9ActualDate")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & G_objService.SB_MyVal(MyTableTemp.Rows(0).Item("OrderNode10Flag")) & ","
            MyStrSqlInsertNode = MyStrSqlInsertNode & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(0).Item("OrderNode10PersonNo")) & "',"
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode10Date")) & ","
            ' This is the last value, so it gets no comma, just as OrderNode10ActualDate closes
            ' the column list.
            MyStrSqlInsertNode = MyStrSqlInsertNode & SubSQLDate(MyTableTemp.Rows(0).Item("OrderNode10ActualDate")) & ""
            ' The semicolon ends this statement so that the trace INSERTs appended later in the
            ' batch start as separate statements.
            MyStrSqlInsertNode = MyStrSqlInsertNode & ");"
        End If
        '货运跟踪
        MyStrSql = "Select * From TrkTrace Where OrderBillID=" & lMyOrderBillID
        ' Every trace row of the source order is copied, not just the first, so the target gets
        ' one INSERT per row.
        MyTableTemp = G_objService.DB_ExecSelectSQLTable(MyStrSql, False)

        ' The trace statements build up in this one string. An empty result adds only a blank line
        ' to the batch.
        Dim MyStrSqlInsertTrace As String = ""
        If MyTableTemp.Rows.Count > 0 Then
            ' Each pass appends one complete statement. Two source rows, for example, produce two
            ' INSERTs, each starting on a new line and ending with a semicolon.
            For k As Integer = 0 To MyTableTemp.Rows.Count - 1
                ' The leading vbCrLf keeps each statement on its own line in the batch text.
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & vbCrLf & "Insert Into AWCargoWebZT.dbo.TrkTrace ("
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "OrderBillID,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "TrkCarBillID,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "MakingWX,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "CurrOBLStatus,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "CurrCBLStatus,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "TraceFromType,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "TraceAddress,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "TraceNote,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "TrcLongitude,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "TrcLatitude,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "ShowDate,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "MakingDate,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "MakingPersonNo,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "TraceVisType,"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "GPSFromType"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & ") Values("
                ' As with the node row, the target order ID replaces the source OrderBillID.
                ' TrkCarBillID, on the next line, is copied unchanged.
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & nWayBillID & ","
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrkCarBillID")) & ","
                ' MakingWX is handled as text and so is quoted, while the status and type fields
                ' after it are written bare.
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("MakingWX")) & "',"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("CurrOBLStatus")) & ","
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("CurrCBLStatus")) & ","
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TraceFromType")) & ","
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("TraceAddress")) & "',"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("TraceNote")) & "',"
                ' Longitude and latitude pass through SB_MyVal like the other numeric fields, so
                ' they reach the SQL without quotes.
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrcLongitude")) & ","
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrcLatitude")) & ","
                ' ShowDate and MakingDate both go through SubSQLDate, the same as the node dates.
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & SubSQLDate(MyTableTemp.Rows(k).Item("ShowDate")) & ","
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & SubSQLDate(MyTableTemp.Rows(k).Item("MakingDate")) & ","
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("MakingPersonNo")) & "',"
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TraceVisType")) & ","
                ' GPSFromType is the last column, so no comma follows it.
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("GPSFromType")) & ""
                MyStrSqlInsertTrace = MyStrSqlInsertTrace & ");"
            Next
        End If
        '运输费用
        MyStrSql = "Select * from SysAccLog where AccLogType <> 182 And OrderBillID =" & lMyOrderBillID
        ' Account-log rows with AccLogType 182 are left out of the copy. The matching DELETE in
        ' the batch also excludes type 182, so the target's own 182 rows survive and the source's
        ' 182 rows never reach it.
        MyTableTemp = G_objService.DB_ExecSelectSQLTable(MyStrSql, False)
        ' This string stays empty when no qualifying account-log rows exist. The DELETE still
        ' clears the target's non-182 rows for the order.
        Dim MyStrSqlInsertAcc As String = ""
        If MyTableTemp.Rows.Count > 0 Then
            ' One INSERT is appended per account-log row, in the order the select returned them.
            For k As Integer = 0 To MyTableTemp.Rows.Count - 1
                ' Unlike the other tables, OrderBillID is the last column here, not the first. Its
                ' value is appended at the end of the VALUES list to match.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & vbCrLf & "Insert Into  AWCargoWebZT.dbo.SysAccLog ("
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "AccLogType,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "AccountID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "OperateDate,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "OperatePersonNo,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "InvoiceCode,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "CallCode,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "CheckCode,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "SubAccountCode,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "OverFeeAmount,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "OperateNote,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "TransFlag,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "TransDate,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "BankNo,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "AccountPayType,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "FeeTypeNo,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSInPreMainID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSInMainID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSOutPreMainID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSOutMainID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSStkFeeMakeID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSOutSaleID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSInventoryID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSPalletID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSMortgageID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "WMSProcessID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "TrkCarBillID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "TrkTruckBillID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "TrkProcessID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "ConMConID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "ConBillID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "HBillID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "OrderFeeID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "InvoiceID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "VoucherID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "VoucherFeeID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "MTKeyNo,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "MTType,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "B2CExpressID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "PriPriceID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "Out1ID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "Out2ID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "Out3ID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "Out4ID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "Out5ID,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "MstType,"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "OrderBillID"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & ") Values("
                ' AccLogType is copied from the source row. Because the select excluded 182, no
                ' inserted row carries that type.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AccLogType")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AccountID")) & ","
                ' OperateDate and, further on, TransDate go through SubSQLDate. The fields before
                ' and after them are quoted text.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & SubSQLDate(MyTableTemp.Rows(k).Item("OperateDate")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("OperatePersonNo")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("InvoiceCode")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("CallCode")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("CheckCode")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("SubAccountCode")) & "',"
                ' OverFeeAmount is written bare through SB_MyVal, like the ID fields, while codes
                ' such as InvoiceCode and BankNo are quoted text.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OverFeeAmount")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("OperateNote")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TransFlag")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & SubSQLDate(MyTableTemp.Rows(k).Item("TransDate")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("BankNo")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AccountPayType")) & ","
                ' FeeTypeNo is quoted as text even though it sits among numeric type fields.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("FeeTypeNo")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSInPreMainID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSInMainID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSOutPreMainID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSOutMainID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSStkFeeMakeID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSOutSaleID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSInventoryID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSPalletID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSMortgageID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSProcessID")) & ","
                ' TrkCarBillID is copied from the source row. This differs from the accident and
                ' picture copies, which force it to -1.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrkCarBillID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrkTruckBillID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrkProcessID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("ConMConID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("ConBillID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("HBillID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OrderFeeID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("InvoiceID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("VoucherID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("VoucherFeeID")) & ","
                ' MTKeyNo is the one quoted field in this run of numeric IDs.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("MTKeyNo")) & "',"
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("MTType")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("B2CExpressID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("PriPriceID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("Out1ID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("Out2ID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("Out3ID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("Out4ID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("Out5ID")) & ","
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("MstType")) & ","
                ' The target order ID goes last to match the column list, which ends with
                ' OrderBillID.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & nWayBillID & ""
                ' Each account-log statement is closed with a semicolon so that statements from
                ' the next table follow cleanly.
                MyStrSqlInsertAcc = MyStrSqlInsertAcc & ");"
            Next
        End If
        '异常
        Dim MyStrSqlInsertException As String = ""
        MyStrSql = "Select * From TrkAccident Where OrderBillID=" & lMyOrderBillID
        ' Every accident row of the order is copied, regardless of its car bill. The target's rows
        ' for the order are all deleted first, whatever their TrkCarBillID.
        MyTableTemp = G_objService.DB_ExecSelectSQLTable(MyStrSql, False)
        ' With no accident rows, MyStrSqlInsertException stays empty, and the batch only deletes
        ' the target's accident rows.
        If MyTableTemp.Rows.Count > 0 Then
            For k As Integer = 0 To MyTableTemp.Rows.Count - 1
                MyStrSqlInsertException = MyStrSqlInsertException & vbCrLf & "Insert Into  AWCargoWebZT.dbo.TrkAccident ("
                MyStrSqlInsertException = MyStrSqlInsertException & "OrderBillID,"
                MyStrSqlInsertException = MyStrSqlInsertException & "TrkCarBillID,"
                MyStrSqlInsertException = MyStrSqlInsertException & "TrkTraceID,"
                MyStrSqlInsertException = MyStrSqlInsertException & "MakingPersonNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "MakingDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdFromType,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdStatusType,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdIssuePsnNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdIssueDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdInnerType,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdLevel,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdMakAddress,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdGenerateType,"
                MyStrSqlInsertException = MyStrSqlInsertException & "OBLStatusType,"
                MyStrSqlInsertException = MyStrSqlInsertException & "CarStatusType,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdHappenDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdEventNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdDescription,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdAnalysis,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdToPerson1,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdToCompany1,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdToPerson2,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdToCompany2,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdOverFlag,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdOverDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdOverPersonNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdNote,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdAdvise,"
                MyStrSqlInsertException = MyStrSqlInsertException & "VehicleNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdPointStd,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdPointFact,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdFlowCode,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdMstCode,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdSubCode,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdResult,"
                MyStrSqlInsertException = MyStrSqlInsertException & "Deduction,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdComplaint,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdCmpSource,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdSpecialNote,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdDispatchDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdDispatchPersonNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdPurchaseDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdPurchasePersonNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdProjectManagerDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdProjectManagerPresonNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdQCDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdQCPresonNo,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdGeneralManagerDate,"
                MyStrSqlInsertException = MyStrSqlInsertException & "AcdGeneralManagerPresonNo"
                MyStrSqlInsertException = MyStrSqlInsertException & ") Values("
                ' The first two values are fixed rather than copied: the target order ID here and
                ' -1 for TrkCarBillID on the next line.
                MyStrSqlInsertException = MyStrSqlInsertException & nWayBillID & ","
                ' Every copied accident row is written with TrkCarBillID -1, whatever the source
                ' row held.
                MyStrSqlInsertException = MyStrSqlInsertException & -1 & ","
                ' TrkTraceID is taken unchanged from the source row.
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrkTraceID")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("MakingPersonNo")) & "',"
                ' The accident table has many date columns spread through the list. Each goes
                ' through SubSQLDate and is placed without quotes.
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("MakingDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdFromType")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdStatusType")) & ","
                ' Person and code fields such as AcdIssuePsnNo are quoted text. Type, level and
                ' status fields are written bare through SB_MyVal.
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdIssuePsnNo")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdIssueDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdInnerType")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdLevel")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdMakAddress")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdGenerateType")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OBLStatusType")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("CarStatusType")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdHappenDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdEventNo")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdDescription")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdAnalysis")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdToPerson1")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdToCompany1")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdToPerson2")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdToCompany2")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdOverFlag")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdOverDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdOverPersonNo")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdNote")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdAdvise")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("VehicleNo")) & "',"
                ' AcdPointStd and AcdPointFact are numeric and unquoted, while the flow, master
                ' and sub codes that follow are quoted text.
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdPointStd")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("AcdPointFact")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdFlowCode")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdMstCode")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdSubCode")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdResult")) & "',"
                ' Deduction is numeric, so it is written without quotes between the quoted
                ' AcdResult and AcdComplaint.
                MyStrSqlInsertException = MyStrSqlInsertException & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("Deduction")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdComplaint")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdCmpSource")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdSpecialNote")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdDispatchDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdDispatchPersonNo")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdPurchaseDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdPurchasePersonNo")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdProjectManagerDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdProjectManagerPresonNo")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdQCDate")) & ","
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdQCPresonNo")) & "',"
                MyStrSqlInsertException = MyStrSqlInsertException & SubSQLDate(MyTableTemp.Rows(k).Item("AcdGeneralManagerDate")) & ","
                ' The final value closes its quote with no trailing comma, so the statement ends
                ' with a single quote followed by the closing parenthesis.
                MyStrSqlInsertException = MyStrSqlInsertException & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("AcdGeneralManagerPresonNo")) & "'"
                MyStrSqlInsertException = MyStrSqlInsertException & ");"
            Next
        End If
        '订单图片
        MyStrSql = "Select * From SvcOrderPic Where TrkCarBillID=-1 And OrderBillID=" & lMyOrderBillID
        ' Only pictures with TrkCarBillID -1 are read. The INSERT sets -1 again, and the DELETE in
        ' the batch also limits itself to -1. Pictures tied to a car bill are therefore neither
        ' copied nor removed in the target.
        MyTableTemp = G_objService.DB_ExecSelectSQLTable(MyStrSql, False)
        ' An empty result leaves only the DELETE of the target's -1 pictures in effect.
        Dim MyStrSqlInsertPic As String = ""
        If MyTableTemp.Rows.Count > 0 Then
            ' One INSERT per picture row is appended, each on a new line and ending with a
            ' semicolon.
            For k As Integer = 0 To MyTableTemp.Rows.Count - 1
                MyStrSqlInsertPic = MyStrSqlInsertPic & vbCrLf & "Insert Into AWCargoWebZT.dbo.SvcOrderPic ("
                MyStrSqlInsertPic = MyStrSqlInsertPic & "OrderBillID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "HBillID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicDocumentNo,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicFileName,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicPath,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicNote,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "MakingDate,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "MakingPersonNo,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicSize,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "OutID1,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "OutID2,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "OutID3,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "OutID4,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "OutID5,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicFromType,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicShowType,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "InnerType,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "DateTypeNo,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "WMSInPreMainID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "WMSInMainID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "WMSOutPreMainID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "WMSOutMainID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "TrkCarBillID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "TrkTruckBillID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "TrkProcessID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "ConBillID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "MTKeyNo,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "MTType,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "B2CExpressID,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "MstType,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicLatitude,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicLongitude,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "PicLocation,"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "OMSLSOrderID"
                MyStrSqlInsertPic = MyStrSqlInsertPic & ") Values("
                ' OrderBillID comes first here and receives the target ID, as in the trace and
                ' accident copies.
                MyStrSqlInsertPic = MyStrSqlInsertPic & nWayBillID & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("HBillID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("PicDocumentNo")) & "',"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("PicFileName")) & "',"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("PicPath")) & "',"
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("PicNote")) & "',"
                MyStrSqlInsertPic = MyStrSqlInsertPic & SubSQLDate(MyTableTemp.Rows(k).Item("MakingDate")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("MakingPersonNo")) & "',"
                ' PicSize is placed between quotes as text. The OutID fields that follow are
                ' written bare.
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("PicSize")) & "',"
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OutID1")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OutID2")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OutID3")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OutID4")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OutID5")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("PicFromType")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("PicShowType")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("InnerType")) & ","
                ' DateTypeNo is quoted text, unlike the WMS ID fields that follow it.
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("DateTypeNo")) & "',"
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSInPreMainID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSInMainID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSOutPreMainID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("WMSOutMainID")) & ","
                ' TrkCarBillID is written as the constant -1 instead of being read from the row.
                ' This keeps the copied pictures inside the set that the batch's DELETE clears on
                ' the next run.
                MyStrSqlInsertPic = MyStrSqlInsertPic & -1 & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrkTruckBillID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("TrkProcessID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("ConBillID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("MTKeyNo")) & "',"
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("MTType")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("B2CExpressID")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("MstType")) & ","
                ' Latitude comes before longitude in this table, the reverse of TrkTrace. The
                ' VALUES order matches this table's own column list.
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("PicLatitude")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("PicLongitude")) & ","
                MyStrSqlInsertPic = MyStrSqlInsertPic & "'" & G_objService.SB_FormatSQLString(MyTableTemp.Rows(k).Item("PicLocation")) & "',"
                ' OMSLSOrderID closes the list, so no comma follows it.
                MyStrSqlInsertPic = MyStrSqlInsertPic & G_objService.SB_MyVal(MyTableTemp.Rows(k).Item("OMSLSOrderID")) & ""
                MyStrSqlInsertPic = MyStrSqlInsertPic & ");"
            Next
        End If

        ' The whole update goes out as one script. Because of this, the deletes, inserts and
        ' status change either all take effect or none do.
        Dim MySQL1 As String
        ' TRY/CATCH wraps the transaction so that any failing statement jumps to the rollback in
        ' the CATCH block.
        MySQL1 = "Begin Try"
        MySQL1 = MySQL1 & vbCrLf & "    Begin Transaction"
        MySQL1 = MySQL1 & vbCrLf & ""
        ' All deletes run before any insert. Because of this, running the method again for the
        ' same order replaces the target's copied rows instead of adding duplicates.
        MySQL1 = MySQL1 & vbCrLf & "Delete AWCargoWebZT.dbo.SvcOrderNode Where OrderBillID>0 And OrderBillID=" & nWayBillID
        MySQL1 = MySQL1 & vbCrLf & "Delete AWCargoWebZT.dbo.TrkTrace Where OrderBillID>0 And OrderBillID=" & nWayBillID
        ' The AccLogType <> 182 filter mirrors the source select, so type-182 account rows already
        ' in the target are kept.
        MySQL1 = MySQL1 & vbCrLf & "Delete AWCargoWebZT.dbo.SysAccLog Where AccLogType <> 182 And OrderBillID>0 And OrderBillID=" & nWayBillID
        MySQL1 = MySQL1 & vbCrLf & "Delete AWCargoWebZT.dbo.TrkAccident Where  OrderBillID>0 And OrderBillID=" & nWayBillID
        ' The TrkCarBillID=-1 filter mirrors the source select and the fixed -1 in the picture
        ' INSERTs. Picture rows tied to a car bill are left in place.
        MySQL1 = MySQL1 & vbCrLf & "Delete AWCargoWebZT.dbo.SvcOrderPic Where TrkCarBillID=-1 And OrderBillID>0 And  OrderBillID=" & nWayBillID
        ' The five insert strings are appended in a fixed order: nodes, traces, account logs,
        ' accidents, pictures. Any of them may be empty, which adds only a blank line.
        MySQL1 = MySQL1 & vbCrLf & MyStrSqlInsertNode
        MySQL1 = MySQL1 & vbCrLf & MyStrSqlInsertTrace
        MySQL1 = MySQL1 & vbCrLf & MyStrSqlInsertAcc
        MySQL1 = MySQL1 & vbCrLf & MyStrSqlInsertException
        MySQL1 = MySQL1 & vbCrLf & MyStrSqlInsertPic
        ' The status update runs last, after all copied rows are in place. It uses the target ID,
        ' and the OrderBillID>0 guard limits it to a valid ID.
        MySQL1 = MySQL1 & "" & vbCrLf & "Update AWCargoWebZT.dbo.SvcOrderBill Set StatusOrderBillType=" & lMyStatusOrderBillType & " Where OrderBillID>0 And OrderBillID=" & nWayBillID & ";"
        MySQL1 = MySQL1 & vbCrLf & ""
        ' The commit is reached only if every statement above succeeded.
        MySQL1 = MySQL1 & vbCrLf & "    Commit Transaction"
        MySQL1 = MySQL1 & vbCrLf & "End Try"
        ' The CATCH block runs when any statement inside the TRY fails.
        MySQL1 = MySQL1 & vbCrLf & "Begin Catch"
        ' The rollback also undoes the deletes, so a failed run leaves no order in the portal
        ' half-cleared. The error is then raised again, so the call reports the failure.
        MySQL1 = MySQL1 & vbCrLf & "    Rollback Transaction;"
        MySQL1 = MySQL1 & vbCrLf & "    Throw;"
        MySQL1 = MySQL1 & vbCrLf & "End Catch"

        ' The batch is executed only here, in one call. The method returns DB_ExecUpdateSQL's
        ' result directly, so a failure raised by the script is reported through that call.
        Return G_objService.DB_ExecUpdateSQL(MySQL1, False)

    End Function

End Module
