Imports System.Data.SqlClient
Imports Fennoza.AWFinMain
Imports Fennoza.AWFMSMainBase
Imports Fennoza.AWSysBase
Imports Fennoza.AWSysPrevlige
Imports Fennoza.AWTruckBase
Imports Fennoza.AWTruckMain
Imports Fennoza.AWWMSMain
Imports Fennoza.AWB2C
Imports Newtonsoft.Json
Imports System.Data
Imports Fennoza.AWSvcMain

Partial Module ModTMSCarBill

''' <summary>
''' 数据库表迁移时，把总部数据传到镇海数据库
''' </summary>
''' <param name="G_objService"></param>
''' <param name="lMyOrderBillID">选中那票订单的ID</param>
''' <param name="lMyStatusOrderBillType"></param>
''' <returns></returns>
'''
Public Function MakeEDIUpdateZTOrderBillInfo(ByVal G_objService As SysServer, ByVal lMyOrderBillID As Integer, ByVal lMyStatusOrderBillType As Integer) As Boolean
        ' Returns False, with nothing written, when the ID is not positive, when the order cannot
        ' be loaded, or when no head-office order carries its code. Otherwise the result is
        ' whatever DB_ExecUpdateSQL returns for the batch.
        MakeEDIUpdateZTOrderBillInfo = False
        ' Zero and negative IDs stop here, before a TrkOrderBill is created or any query is sent.
        ' Because of this, the OrderBillID>0 condition in each branch delete never excludes a row:
        ' the ID that reaches those deletes is always at least 1.
        If lMyOrderBillID <= 0 Then Exit Function
        ' The loaded order is read only for its OrderBillCode, which links it to the head-office
        ' order. No other property of obj is used, and obj is never saved back.
        Dim obj As New TrkOrderBill
        ' SetService runs before LoadFromDB. obj gets the same G_objService instance that every
        ' select and the final update batch in this function go through.
        obj.SetService(G_objService)
        ' sSQL is reused for each head-office select and finally holds the whole update batch.
        Dim sSQL As String = ""
        ' tb is reassigned by each of the six selects. Each builder block reads its rows right
        ' after its own select, before the next assignment replaces the table, so no block can see
        ' another table's rows.
        Dim tb As DataTable = Nothing
        ' Stays 0 unless the code lookup below returns a row. Every later select sits inside that
        ' row check and filters on this value.
        Dim iOrderBillID As Integer = 0
        ' When the order cannot be loaded, the function ends here and returns False.
        If obj.LoadFromDB(lMyOrderBillID) = True Then
            ' The head-office order is found by matching its SubOrderBillCode to this order's
            ' OrderBillCode. The head-office ID found here (iOrderBillID) is used for every read.
            ' The branch ID (lMyOrderBillID) is written into every inserted row and used by every
            ' delete and update.
            sSQL = "Select OrderBillID From AWCargoWebHS.dbo.SvcOrderBill Where SubOrderBillCode='" & G_objService.SB_FormatSQLString(obj.Obj_OrderBill.OrderBillCode) & "'"
            ' The order code is passed through SB_FormatSQLString before it is placed between the
            ' quotes, the same treatment every text value gets in the inserts below.
            tb = G_objService.DB_ExecSelectSQLTable(sSQL, False)
            ' With zero rows, control drops into the empty Else branch. None of the five copy
            ' selects runs, no batch is built, and the branch tables stay as they were.
            If tb.Rows.Count > 0 Then
                ' When several head-office orders share the code, only the first row returned is
                ' used.
                iOrderBillID = tb.Rows(0).Item("OrderBillID")
                ' iOrderBillID is an Integer, so it is concatenated as bare digits. An ID of 1234
                ' gives ...Where OrderBillID=1234, with no quotes.
                sSQL = "Select * From AWCargoWebHS.dbo.SvcOrderNode Where OrderBillID=" & iOrderBillID
                ' The result of the code lookup is replaced by the node rows here. The head-office
                ' ID is already saved in iOrderBillID, so nothing else from that first table is
                ' needed.
                tb = G_objService.DB_ExecSelectSQLTable(sSQL, False)
                ' This stays empty when the head office has no node row, and an empty string adds
                ' nothing to the batch.
                Dim sSvcOrderNode = ""
                ' Only the first node row is copied, as a single insert. When the head office has
                ' none, the string stays empty but the branch delete still runs, leaving the
                ' branch with no node row for this order.
                If tb.Rows.Count > 0 Then
                    ' The column list and the value list below are built in the same order. Adding
                    ' or moving a column means changing both at the same position.
                    sSvcOrderNode = "Insert Into AWCargoWebZT.dbo.SvcOrderNode ("
                    ' The column list has 42 entries: OrderBillID and TrkCarBillID, then ten
                    ' groups of four (flag, person number, date, actual date) for nodes 1 to 10.
                    ' The value list below supplies the same 42 items in the same order.
                    sSvcOrderNode += "OrderBillID,"
                    sSvcOrderNode += "TrkCarBillID,"
                    sSvcOrderNode += "OrderNode1Flag,"
                    sSvcOrderNode += "OrderNode1PersonNo,"
                    sSvcOrderNode += "OrderNode1Date,"
                    ' The first group's actual-date column is named OrderNodeActualDate, without
                    ' the node number. The value side reads the same column name from the
                    ' head-office row, so the pair stays aligned.
                    sSvcOrderNode += "OrderNodeActualDate,"

                    ' Groups 2 to 10 repeat one naming pattern: OrderNodeNFlag,
                    ' OrderNodeNPersonNo, OrderNodeNDate, OrderNodeNActualDate, where N is the
                    ' node number.
                    sSvcOrderNode += "OrderNode2Flag,"
                    sSvcOrderNode += "OrderNode2PersonNo,"
                    sSvcOrderNode += "OrderNode2Date,"
                    sSvcOrderNode += "OrderNode2ActualDate,"

                    sSvcOrderNode += "OrderNode3Flag,"
                    sSvcOrderNode += "OrderNode3PersonNo,"
                    sSvcOrderNode += "OrderNode3Date,"
                    sSvcOrderNode += "OrderNode3ActualDate,"

                    sSvcOrderNode += "OrderNode4Flag,"
                    sSvcOrderNode += "OrderNode4PersonNo,"
                    sSvcOrderNode += "OrderNode4Date,"
                    sSvcOrderNode += "OrderNode4ActualDate,"

                    sSvcOrderNode += "OrderNode5Flag,"
                    sSvcOrderNode += "OrderNode5PersonNo,"
                    sSvcOrderNode += "OrderNode5Date,"
                    sSvcOrderNode += "OrderNode5ActualDate,"

                    sSvcOrderNode += "OrderNode6Flag,"
                    sSvcOrderNode += "OrderNode6PersonNo,"
                    sSvcOrderNode += "OrderNode6Date,"
                    sSvcOrderNode += "OrderNode6ActualDate,"

                    sSvcOrderNode += "OrderNode7Flag,"
                    sSvcOrderNode += "OrderNode7PersonNo,"
                    sSvcOrderNode += "OrderNode7Date,"
                    sSvcOrderNode += "OrderNode7ActualDate,"

                    sSvcOrderNode += "OrderNode8Flag,"
                    sSvcOrderNode += "OrderNode8PersonNo,"
                    sSvcOrderNode += "OrderNode8Date,"
                    sSvcOrderNode += "OrderNode8ActualDate,"

                    sSvcOrderNode += "OrderNode9Flag,"
                    sSvcOrderNode += "OrderNode9PersonNo,"
                    sSvcOrderNode += "OrderNode9Date,"
                    sSvcOrderNode += "OrderNode9ActualDate,"

                    sSvcOrderNode += "OrderNode10Flag,"
                    sSvcOrderNode += "OrderNode10PersonNo,"
                    sSvcOrderNode += "OrderNode10Date,"
                    ' Node 10's actual date is the last column, so it has no comma. Its value is
                    ' likewise the last item of the value list and ends without one.
                    sSvcOrderNode += "OrderNode10ActualDate"
                    ' The values start right after this text. The branch order ID comes first, to
                    ' match OrderBillID at the head of the column list.
                    sSvcOrderNode += ") Values("
                    ' The branch order ID replaces the head-office OrderBillID. TrkCarBillID and
                    ' the node values are copied unchanged.
                    sSvcOrderNode = sSvcOrderNode & lMyOrderBillID & ","
                    ' TrkCarBillID is carried over from the head-office node row unchanged. The
                    ' incident and picture copies further down differ: they write -1 in that
                    ' column.
                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("TrkCarBillID")) & ","

                    ' Every value in this insert comes from tb.Rows(0). Any further node rows the
                    ' head office holds for the same order are read into tb but never used.
                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode1Flag")) & ","
                    ' Text values go through SB_FormatSQLString and are wrapped in single quotes.
                    ' Numeric values go through SB_MyVal and are written unquoted.
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode1PersonNo")) & "',"
                    ' Dates are written as quoted literals in "yyyy-MM-dd HH:mm:ss" form, for
                    ' example '2020-03-05 14:07:09'.
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode1Date")) & ","
                    ' This reads OrderNodeActualDate, the first group's actual date, which keeps
                    ' it opposite the column of the same name in the list above.
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNodeActualDate")) & ","

                    ' From node 2 onward, each group has one fixed shape: the flag through
                    ' SB_MyVal, the person number escaped and quoted, then two dates through
                    ' SubSQLDate.
                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode2Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode2PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode2Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode2ActualDate")) & ","

                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode3Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode3PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode3Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode3ActualDate")) & ","

                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode4Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode4PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode4Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode4ActualDate")) & ","

                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode5Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode5PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode5Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode5ActualDate")) & ","

                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode6Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode6PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode6Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode6ActualDate")) & ","

                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode7Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode7PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode7Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode7ActualDate")) & ","

                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode8Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode8PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode8Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode8ActualDate")) & ","

                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode9Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode9PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode9Date")) & ","
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode9ActualDate")) & ","

                    ' Node 10 is the last group, so its last value closes the list instead of
                    ' adding a comma.
                    sSvcOrderNode = sSvcOrderNode & G_objService.SB_MyVal(tb.Rows(0).Item("OrderNode10Flag")) & ","
                    sSvcOrderNode = sSvcOrderNode & "'" & G_objService.SB_FormatSQLString(tb.Rows(0).Item("OrderNode10PersonNo")) & "',"
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode10Date")) & ","
                    ' The empty string appended here has no effect. The closing bracket added next
                    ' follows this date directly.
                    sSvcOrderNode = sSvcOrderNode & SubSQLDate(tb.Rows(0).Item("OrderNode10ActualDate")) & ""

                    ' The closing bracket and semicolon end the single node insert. This text is
                    ' placed in the batch after the five deletes, so the branch node row is
                    ' removed before this one is added.
                    sSvcOrderNode = sSvcOrderNode & ");"

                End If

                ' All trace rows of the head-office order are copied, one insert per row.
                sSQL = "Select * From AWCargoWebHS.dbo.TrkTrace Where OrderBillID=" & iOrderBillID
                ' The node table is replaced here. Its values already live in sSvcOrderNode as
                ' text, so the node insert is not affected.
                tb = G_objService.DB_ExecSelectSQLTable(sSQL, False)
                ' Starts empty, so a head-office order with no trace rows adds only a blank line
                ' to the batch, while the trace delete still runs.
                Dim sTrkTrace = ""
                ' A For loop from 0 To -1 runs zero times, so the loop alone would already add
                ' nothing for an empty table. This check only makes the empty case explicit.
                If tb.Rows.Count > 0 Then
                    ' Rows are visited in the order the select returned them. The select has no
                    ' Order By, so this code does not fix the order of the inserted branch rows.
                    For i As Integer = 0 To tb.Rows.Count - 1
                        ' Each row adds its own complete Insert statement ending in ";", separated
                        ' by a line break. Ten head-office rows give ten inserts, and no rows
                        ' leaves the string empty.
                        sTrkTrace = sTrkTrace & vbCrLf & "Insert Into AWCargoWebZT.dbo.TrkTrace ("
                        ' The 15-entry column list is repeated inside every statement. Three
                        ' head-office rows give three complete inserts, each with its own column
                        ' list.
                        sTrkTrace = sTrkTrace & "OrderBillID,"
                        sTrkTrace = sTrkTrace & "TrkCarBillID,"
                        sTrkTrace = sTrkTrace & "MakingWX,"
                        sTrkTrace = sTrkTrace & "CurrOBLStatus,"
                        sTrkTrace = sTrkTrace & "CurrCBLStatus,"
                        sTrkTrace = sTrkTrace & "TraceFromType,"
                        sTrkTrace = sTrkTrace & "TraceAddress,"
                        sTrkTrace = sTrkTrace & "TraceNote,"
                        sTrkTrace = sTrkTrace & "TrcLongitude,"
                        sTrkTrace = sTrkTrace & "TrcLatitude,"
                        sTrkTrace = sTrkTrace & "ShowDate,"
                        sTrkTrace = sTrkTrace & "MakingDate,"
                        sTrkTrace = sTrkTrace & "MakingPersonNo,"
                        sTrkTrace = sTrkTrace & "TraceVisType,"
                        ' GPSFromType closes the column list without a comma, and its value is
                        ' likewise the last one appended for each row.
                        sTrkTrace = sTrkTrace & "GPSFromType"
                        ' The values begin with the branch order ID, which takes the place of the
                        ' head-office OrderBillID held in the row.
                        sTrkTrace = sTrkTrace & ") Values("
                        ' Each trace row gets the branch order ID. Its TrkCarBillID is copied from
                        ' the head-office row.
                        sTrkTrace = sTrkTrace & lMyOrderBillID & ","
                        sTrkTrace = sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("TrkCarBillID")) & ","
                        ' MakingWX is treated as text: it is escaped by SB_FormatSQLString and
                        ' wrapped in single quotes.
                        sTrkTrace = sTrkTrace & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("MakingWX")) & "',"
                        ' The two status columns and TraceFromType are numeric, so they pass
                        ' through SB_MyVal and are written without quotes.
                        sTrkTrace = sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("CurrOBLStatus")) & ","
                        sTrkTrace = sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("CurrCBLStatus")) & ","
                        sTrkTrace = sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("TraceFromType")) & ","
                        sTrkTrace = sTrkTrace & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("TraceAddress")) & "',"
                        sTrkTrace = sTrkTrace & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("TraceNote")) & "',"
                        ' Longitude and latitude go through SB_MyVal like the integer fields, so
                        ' their text enters the SQL unquoted.
                        sTrkTrace = sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("TrcLongitude")) & ","
                        sTrkTrace = sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("TrcLatitude")) & ","
                        ' Unlike text values, no quotes are added around SubSQLDate's result here.
                        ' The literal it returns is used as it stands.
                        sTrkTrace = sTrkTrace & SubSQLDate(tb.Rows(i).Item("ShowDate")) & ","
                        sTrkTrace = sTrkTrace & SubSQLDate(tb.Rows(i).Item("MakingDate")) & ","
                        ' MakingPersonNo is text, so it is escaped and quoted like MakingWX.
                        sTrkTrace = sTrkTrace & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("MakingPersonNo")) & "',"
                        ' TraceVisType is the second-to-last value. GPSFromType follows it as the
                        ' last.
                        sTrkTrace = sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("TraceVisType")) & ","
                        ' The last value takes no trailing comma, since the closing ");" follows
                        ' it.
                        sTrkTrace = (sTrkTrace & G_objService.SB_MyVal(tb.Rows(i).Item("GPSFromType"))) & ""
                        ' The statement ends with ");" and the next row's insert starts on a new
                        ' line, so the rows together form a run of separate statements.
                        sTrkTrace = sTrkTrace & ");"

                    Next

                End If

                ' Log rows of AccLogType 182 are not copied. The branch delete skips the same
                ' type, so both sides must keep this filter in step.
                sSQL = "Select * from AWCargoWebHS.dbo.SysAccLog where AccLogType <> 182 And OrderBillID =" & iOrderBillID
                ' tb now holds the head-office log rows. The trace rows were already turned into
                ' text in sTrkTrace.
                tb = G_objService.DB_ExecSelectSQLTable(sSQL, False)
                ' Stays empty when the head office has no log rows of a type other than 182 for
                ' this order.
                Dim sAccLog = ""
                If tb.Rows.Count > 0 Then
                    For i As Integer = 0 To tb.Rows.Count - 1
                        ' Unlike the other tables, this column list does not begin with
                        ' OrderBillID. AccLogType comes first and OrderBillID is placed at the
                        ' end.
                        sAccLog = sAccLog & vbCrLf & "Insert Into  AWCargoWebZT.dbo.SysAccLog ("
                        ' There are 46 columns in all. The first 45, from AccLogType to MstType,
                        ' are copied from the head-office row, and OrderBillID receives the branch
                        ' ID.
                        sAccLog = sAccLog & "AccLogType,"
                        sAccLog = sAccLog & "AccountID,"
                        sAccLog = sAccLog & "OperateDate,"
                        sAccLog = sAccLog & "OperatePersonNo,"
                        sAccLog = sAccLog & "InvoiceCode,"
                        sAccLog = sAccLog & "CallCode,"
                        sAccLog = sAccLog & "CheckCode,"
                        sAccLog = sAccLog & "SubAccountCode,"
                        sAccLog = sAccLog & "OverFeeAmount,"
                        sAccLog = sAccLog & "OperateNote,"
                        sAccLog = sAccLog & "TransFlag,"
                        sAccLog = sAccLog & "TransDate,"
                        sAccLog = sAccLog & "BankNo,"
                        sAccLog = sAccLog & "AccountPayType,"
                        sAccLog = sAccLog & "FeeTypeNo,"
                        ' The WMS, truck, contract, fee, invoice and voucher IDs in this run of
                        ' columns are copied as the head-office values. Only OrderBillID is
                        ' replaced with the branch ID.
                        sAccLog = sAccLog & "WMSInPreMainID,"
                        sAccLog = sAccLog & "WMSInMainID,"
                        sAccLog = sAccLog & "WMSOutPreMainID,"
                        sAccLog = sAccLog & "WMSOutMainID,"
                        sAccLog = sAccLog & "WMSStkFeeMakeID,"
                        sAccLog = sAccLog & "WMSOutSaleID,"
                        sAccLog = sAccLog & "WMSInventoryID,"
                        sAccLog = sAccLog & "WMSPalletID,"
                        sAccLog = sAccLog & "WMSMortgageID,"
                        sAccLog = sAccLog & "WMSProcessID,"
                        sAccLog = sAccLog & "TrkCarBillID,"
                        sAccLog = sAccLog & "TrkTruckBillID,"
                        sAccLog = sAccLog & "TrkProcessID,"
                        sAccLog = sAccLog & "ConMConID,"
                        sAccLog = sAccLog & "ConBillID,"
                        sAccLog = sAccLog & "HBillID,"
                        sAccLog = sAccLog & "OrderFeeID,"
                        sAccLog = sAccLog & "InvoiceID,"
                        sAccLog = sAccLog & "VoucherID,"
                        sAccLog = sAccLog & "VoucherFeeID,"
                        sAccLog = sAccLog & "MTKeyNo,"
                        sAccLog = sAccLog & "MTType,"
                        sAccLog = sAccLog & "B2CExpressID,"
                        sAccLog = sAccLog & "PriPriceID,"
                        sAccLog = sAccLog & "Out1ID,"
                        sAccLog = sAccLog & "Out2ID,"
                        sAccLog = sAccLog & "Out3ID,"
                        sAccLog = sAccLog & "Out4ID,"
                        sAccLog = sAccLog & "Out5ID,"
                        sAccLog = sAccLog & "MstType,"
                        ' OrderBillID is the last column here, so its value is appended last as
                        ' well.
                        sAccLog = sAccLog & "OrderBillID"
                        ' The value list below mirrors the column list item for item and ends with
                        ' the branch order ID.
                        sAccLog = sAccLog & ") Values("


                        ' The select excludes type 182, so every copied AccLogType is some other
                        ' value. The next run's delete uses the same filter and therefore removes
                        ' these rows again before re-inserting.
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("AccLogType")) & ","
                        ' AccountID is copied unchanged from the head-office row.
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("AccountID")) & ","
                        ' OperateDate goes through SubSQLDate, the same as TransDate further down.
                        sAccLog = sAccLog & SubSQLDate(tb.Rows(i).Item("OperateDate")) & ","
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("OperatePersonNo")) & "',"
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("InvoiceCode")) & "',"
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("CallCode")) & "',"
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("CheckCode")) & "',"
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("SubAccountCode")) & "',"
                        ' OverFeeAmount is numeric and is written unquoted, like the IDs.
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("OverFeeAmount")) & ","
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("OperateNote")) & "',"
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("TransFlag")) & ","
                        sAccLog = sAccLog & SubSQLDate(tb.Rows(i).Item("TransDate")) & ","
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("BankNo")) & "',"
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("AccountPayType")) & ","
                        ' FeeTypeNo is handled as text, escaped and quoted, not as a number.
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("FeeTypeNo")) & "',"
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSInPreMainID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSInMainID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSOutPreMainID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSOutMainID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSStkFeeMakeID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSOutSaleID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSInventoryID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSPalletID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSMortgageID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("WMSProcessID")) & ","
                        ' TrkCarBillID is copied from the head-office row as it is. The -1 used
                        ' for incidents and pictures is not applied to log rows.
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("TrkCarBillID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("TrkTruckBillID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("TrkProcessID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("ConMConID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("ConBillID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("HBillID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("OrderFeeID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("InvoiceID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("VoucherID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("VoucherFeeID")) & ","
                        ' MTKeyNo is the only text value among these key columns. MTType next to
                        ' it is numeric.
                        sAccLog = sAccLog & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("MTKeyNo")) & "',"
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("MTType")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("B2CExpressID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("PriPriceID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("Out1ID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("Out2ID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("Out3ID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("Out4ID")) & ","
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("Out5ID")) & ","
                        ' MstType is the last value taken from the row. It keeps its trailing
                        ' comma because the branch order ID is appended after it.
                        sAccLog = sAccLog & G_objService.SB_MyVal(tb.Rows(i).Item("MstType")) & ","
                        ' The branch order ID is written as the last value, matching the column
                        ' list.
                        sAccLog = (sAccLog & lMyOrderBillID) & ""
                        ' Closes this log insert. The next iteration opens a new one on its own
                        ' line.
                        sAccLog = sAccLog & ");"

                    Next
                End If

                ' All incident rows of the head-office order are copied, one insert per row.
                sSQL = "Select * From AWCargoWebHS.dbo.TrkAccident Where OrderBillID=" & iOrderBillID
                ' tb now holds the head-office incident rows.
                tb = G_objService.DB_ExecSelectSQLTable(sSQL, False)
                ' Stays empty when the order has no incidents at the head office. The incident
                ' delete in the batch still runs in that case, so the branch ends with no
                ' incidents for the order.
                Dim sTrkAccident = ""
                If tb.Rows.Count > 0 Then
                    For i As Integer = 0 To tb.Rows.Count - 1
                        ' The 49 columns are built fresh for each row. The second column,
                        ' TrkCarBillID, always gets -1, and every value after it comes from the
                        ' head-office row.
                        sTrkAccident = sTrkAccident & vbCrLf & "Insert Into  AWCargoWebZT.dbo.TrkAccident ("
                        sTrkAccident = sTrkAccident & "OrderBillID,"
                        sTrkAccident = sTrkAccident & "TrkCarBillID,"
                        sTrkAccident = sTrkAccident & "TrkTraceID,"
                        sTrkAccident = sTrkAccident & "MakingPersonNo,"
                        sTrkAccident = sTrkAccident & "MakingDate,"
                        sTrkAccident = sTrkAccident & "AcdFromType,"
                        sTrkAccident = sTrkAccident & "AcdStatusType,"
                        sTrkAccident = sTrkAccident & "AcdIssuePsnNo,"
                        sTrkAccident = sTrkAccident & "AcdIssueDate,"
                        sTrkAccident = sTrkAccident & "AcdInnerType,"
                        sTrkAccident = sTrkAccident & "AcdLevel,"
                        sTrkAccident = sTrkAccident & "AcdMakAddress,"
                        sTrkAccident = sTrkAccident & "AcdGenerateType,"
                        sTrkAccident = sTrkAccident & "OBLStatusType,"
                        sTrkAccident = sTrkAccident & "CarStatusType,"
                        sTrkAccident = sTrkAccident & "AcdHappenDate,"
                        sTrkAccident = sTrkAccident & "AcdEventNo,"
                        sTrkAccident = sTrkAccident & "AcdDescription,"
                        sTrkAccident = sTrkAccident & "AcdAnalysis,"
                        sTrkAccident = sTrkAccident & "AcdToPerson1,"
                        sTrkAccident = sTrkAccident & "AcdToCompany1,"
                        sTrkAccident = sTrkAccident & "AcdToPerson2,"
                        sTrkAccident = sTrkAccident & "AcdToCompany2,"
                        sTrkAccident = sTrkAccident & "AcdOverFlag,"
                        sTrkAccident = sTrkAccident & "AcdOverDate,"
                        sTrkAccident = sTrkAccident & "AcdOverPersonNo,"
                        sTrkAccident = sTrkAccident & "AcdNote,"
                        sTrkAccident = sTrkAccident & "AcdAdvise,"
                        sTrkAccident = sTrkAccident & "VehicleNo,"
                        sTrkAccident = sTrkAccident & "AcdPointStd,"
                        sTrkAccident = sTrkAccident & "AcdPointFact,"
                        sTrkAccident = sTrkAccident & "AcdFlowCode,"
                        sTrkAccident = sTrkAccident & "AcdMstCode,"
                        sTrkAccident = sTrkAccident & "AcdSubCode,"
                        sTrkAccident = sTrkAccident & "AcdResult,"
                        sTrkAccident = sTrkAccident & "Deduction,"
                        sTrkAccident = sTrkAccident & "AcdComplaint,"
                        sTrkAccident = sTrkAccident & "AcdCmpSource,"
                        sTrkAccident = sTrkAccident & "AcdSpecialNote,"
                        sTrkAccident = sTrkAccident & "AcdDispatchDate,"
                        sTrkAccident = sTrkAccident & "AcdDispatchPersonNo,"
                        sTrkAccident = sTrkAccident & "AcdPurchaseDate,"
                        sTrkAccident = sTrkAccident & "AcdPurchasePersonNo,"
                        sTrkAccident = sTrkAccident & "AcdProjectManagerDate,"
                        sTrkAccident = sTrkAccident & "AcdProjectManagerPresonNo,"
                        sTrkAccident = sTrkAccident & "AcdQCDate,"
                        sTrkAccident = sTrkAccident & "AcdQCPresonNo,"
                        sTrkAccident = sTrkAccident & "AcdGeneralManagerDate,"
                        ' AcdGeneralManagerPresonNo is both the last column and the last value, so
                        ' neither side has a trailing comma.
                        sTrkAccident = sTrkAccident & "AcdGeneralManagerPresonNo"


                        ' The first value is the branch order ID, followed by the fixed -1 for
                        ' TrkCarBillID.
                        sTrkAccident = sTrkAccident & ") Values("


                        ' Each incident gets the branch order ID. TrkTraceID is copied as read
                        ' from the head-office row.
                        sTrkAccident = sTrkAccident & lMyOrderBillID & ","
                        ' TrkCarBillID is always written as -1 for copied incidents. The incident
                        ' delete does not filter on TrkCarBillID, so every incident of the order
                        ' is replaced.
                        sTrkAccident = sTrkAccident & -1 & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("TrkTraceID")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("MakingPersonNo")) & "',"
                        ' MakingDate, AcdIssueDate, AcdHappenDate, AcdOverDate and the dates of
                        ' the later approval steps all go through SubSQLDate.
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("MakingDate")) & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdFromType")) & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdStatusType")) & ","
                        ' Person-number columns such as AcdIssuePsnNo are text, so they are
                        ' escaped and quoted.
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdIssuePsnNo")) & "',"
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdIssueDate")) & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdInnerType")) & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdLevel")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdMakAddress")) & "',"
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdGenerateType")) & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("OBLStatusType")) & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("CarStatusType")) & ","
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdHappenDate")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdEventNo")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdDescription")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdAnalysis")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdToPerson1")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdToCompany1")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdToPerson2")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdToCompany2")) & "',"
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdOverFlag")) & ","
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdOverDate")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdOverPersonNo")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdNote")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdAdvise")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("VehicleNo")) & "',"
                        ' AcdPointStd, AcdPointFact and, further on, Deduction are numeric and are
                        ' written unquoted.
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdPointStd")) & ","
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("AcdPointFact")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdFlowCode")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdMstCode")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdSubCode")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdResult")) & "',"
                        sTrkAccident = sTrkAccident & G_objService.SB_MyVal(tb.Rows(i).Item("Deduction")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdComplaint")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdCmpSource")) & "',"
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdSpecialNote")) & "',"
                        ' From here the values alternate between a date and a person number for
                        ' the dispatch, purchase, project-manager, QC and general-manager steps,
                        ' in the same order as the columns.
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdDispatchDate")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdDispatchPersonNo")) & "',"
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdPurchaseDate")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdPurchasePersonNo")) & "',"
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdProjectManagerDate")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdProjectManagerPresonNo")) & "',"
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdQCDate")) & ","
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdQCPresonNo")) & "',"
                        sTrkAccident = sTrkAccident & SubSQLDate(tb.Rows(i).Item("AcdGeneralManagerDate")) & ","
                        ' This is the last value: its closing quote has no comma after it, and the
                        ' bracket and semicolon follow.
                        sTrkAccident = sTrkAccident & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("AcdGeneralManagerPresonNo")) & "'"
                        sTrkAccident = sTrkAccident & ");"
                    Next
                End If

                ' Only order-level pictures (TrkCarBillID=-1) are copied, matching the delete
                ' filter in the batch below.
                sSQL = "Select * From AWCargoWebHS.dbo.SvcOrderPic Where TrkCarBillID=-1 And OrderBillID=" & iOrderBillID
                ' tb now holds only the head-office pictures whose TrkCarBillID is -1.
                tb = G_objService.DB_ExecSelectSQLTable(sSQL, False)
                ' Stays empty when the head office has no order-level pictures. The picture delete
                ' in the batch still removes the branch's order-level pictures in that case.
                Dim sSvcOrderPic = ""
                If tb.Rows.Count > 0 Then
                    For i As Integer = 0 To tb.Rows.Count - 1
                        sSvcOrderPic = sSvcOrderPic & vbCrLf & "Insert Into AWCargoWebZT.dbo.SvcOrderPic ("
                        ' There are 34 columns. OrderBillID comes first and gets the branch ID,
                        ' TrkCarBillID in the middle gets -1, OMSLSOrderID comes last, and every
                        ' other value is taken from the head-office row.
                        sSvcOrderPic = sSvcOrderPic & "OrderBillID,"
                        sSvcOrderPic = sSvcOrderPic & "HBillID,"
                        sSvcOrderPic = sSvcOrderPic & "PicDocumentNo,"
                        sSvcOrderPic = sSvcOrderPic & "PicFileName,"
                        sSvcOrderPic = sSvcOrderPic & "PicPath,"
                        sSvcOrderPic = sSvcOrderPic & "PicNote,"
                        sSvcOrderPic = sSvcOrderPic & "MakingDate,"
                        sSvcOrderPic = sSvcOrderPic & "MakingPersonNo,"
                        sSvcOrderPic = sSvcOrderPic & "PicSize,"
                        sSvcOrderPic = sSvcOrderPic & "OutID1,"
                        sSvcOrderPic = sSvcOrderPic & "OutID2,"
                        sSvcOrderPic = sSvcOrderPic & "OutID3,"
                        sSvcOrderPic = sSvcOrderPic & "OutID4,"
                        sSvcOrderPic = sSvcOrderPic & "OutID5,"
                        sSvcOrderPic = sSvcOrderPic & "PicFromType,"
                        sSvcOrderPic = sSvcOrderPic & "PicShowType,"
                        sSvcOrderPic = sSvcOrderPic & "InnerType,"
                        sSvcOrderPic = sSvcOrderPic & "DateTypeNo,"
                        sSvcOrderPic = sSvcOrderPic & "WMSInPreMainID,"
                        sSvcOrderPic = sSvcOrderPic & "WMSInMainID,"
                        sSvcOrderPic = sSvcOrderPic & "WMSOutPreMainID,"
                        sSvcOrderPic = sSvcOrderPic & "WMSOutMainID,"
                        sSvcOrderPic = sSvcOrderPic & "TrkCarBillID,"
                        sSvcOrderPic = sSvcOrderPic & "TrkTruckBillID,"
                        sSvcOrderPic = sSvcOrderPic & "TrkProcessID,"
                        sSvcOrderPic = sSvcOrderPic & "ConBillID,"
                        sSvcOrderPic = sSvcOrderPic & "MTKeyNo,"
                        sSvcOrderPic = sSvcOrderPic & "MTType,"
                        sSvcOrderPic = sSvcOrderPic & "B2CExpressID,"
                        sSvcOrderPic = sSvcOrderPic & "MstType,"
                        sSvcOrderPic = sSvcOrderPic & "PicLatitude,"
                        sSvcOrderPic = sSvcOrderPic & "PicLongitude,"
                        sSvcOrderPic = sSvcOrderPic & "PicLocation,"
                        sSvcOrderPic = sSvcOrderPic & "OMSLSOrderID"
                        sSvcOrderPic = sSvcOrderPic & ") Values("

                        ' Each picture gets the branch order ID. The remaining values are copied
                        ' from the head-office row, except TrkCarBillID.
                        sSvcOrderPic = sSvcOrderPic & lMyOrderBillID & ","
                        ' HBillID is copied as the head-office value.
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("HBillID")) & ","
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("PicDocumentNo")) & "',"
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("PicFileName")) & "',"
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("PicPath")) & "',"
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("PicNote")) & "',"
                        sSvcOrderPic = sSvcOrderPic & SubSQLDate(tb.Rows(i).Item("MakingDate")) & ","
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("MakingPersonNo")) & "',"
                        ' PicSize is written as quoted text, not through SB_MyVal.
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("PicSize")) & "',"
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("OutID1")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("OutID2")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("OutID3")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("OutID4")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("OutID5")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("PicFromType")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("PicShowType")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("InnerType")) & ","
                        ' DateTypeNo is text and is quoted, while the WMS IDs around it are
                        ' numeric.
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("DateTypeNo")) & "',"
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("WMSInPreMainID")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("WMSInMainID")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("WMSOutPreMainID")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("WMSOutMainID")) & ","
                        ' TrkCarBillID is written as -1 whatever the source row holds. That keeps
                        ' the copied row inside the TrkCarBillID=-1 filter, so the next run's
                        ' delete will find and replace it.
                        sSvcOrderPic = sSvcOrderPic & -1 & ","
                        ' The IDs after TrkCarBillID are copied from the head-office row
                        ' unchanged.
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("TrkTruckBillID")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("TrkProcessID")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("ConBillID")) & ","
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("MTKeyNo")) & "',"
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("MTType")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("B2CExpressID")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("MstType")) & ","
                        ' Latitude and longitude are numeric and unquoted. PicLocation after them
                        ' is text.
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("PicLatitude")) & ","
                        sSvcOrderPic = sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("PicLongitude")) & ","
                        sSvcOrderPic = sSvcOrderPic & "'" & G_objService.SB_FormatSQLString(tb.Rows(i).Item("PicLocation")) & "',"
                        ' The last value takes no trailing comma, since the closing ");" follows
                        ' it.
                        sSvcOrderPic = (sSvcOrderPic & G_objService.SB_MyVal(tb.Rows(i).Item("OMSLSOrderID"))) & ""
                        ' Closes this picture insert. The next row, if any, starts its own
                        ' statement on a new line.
                        sSvcOrderPic = sSvcOrderPic & ");"

                    Next
                End If


                ' Everything below runs as one T-SQL batch inside Begin Try / Begin Transaction.
                ' If any delete, insert or the status update raises an error, the Catch block
                ' rolls back all of them, so the branch never keeps a half-replaced set of rows.
                ' The Catch block then raises the error again, so the call reports the failure.
                sSQL = "Begin Try"
                sSQL = sSQL & vbCrLf & "    Begin Transaction"
                ' Appending an empty string adds only a line break, which does not change how the
                ' batch runs.
                sSQL = sSQL & vbCrLf & "" & ""

                ' Each delete runs before the inserts from the same batch, and each uses the same
                ' filter as the matching head-office select. Running the copy twice therefore
                ' replaces the branch rows instead of adding a second set.
                sSQL = sSQL & vbCrLf & "Delete AWCargoWebZT.dbo.SvcOrderNode Where OrderBillID>0 And OrderBillID=" & lMyOrderBillID
                ' All trace rows of the branch order are deleted, with no type filter, matching
                ' the unfiltered head-office select.
                sSQL = sSQL & vbCrLf & "Delete AWCargoWebZT.dbo.TrkTrace Where OrderBillID>0 And OrderBillID=" & lMyOrderBillID
                ' AccLogType 182 is left out here as in the select, so branch log rows of that
                ' type are neither deleted nor replaced.
                sSQL = sSQL & vbCrLf & "Delete AWCargoWebZT.dbo.SysAccLog Where AccLogType <> 182 And  OrderBillID>0 And OrderBillID=" & lMyOrderBillID
                ' All incident rows of the branch order are deleted, whatever their TrkCarBillID.
                sSQL = sSQL & vbCrLf & "Delete AWCargoWebZT.dbo.TrkAccident Where   OrderBillID>0 And OrderBillID=" & lMyOrderBillID
                ' Only pictures with TrkCarBillID=-1 are deleted, which matches the select. Branch
                ' pictures tied to any other car bill survive the copy.
                sSQL = sSQL & vbCrLf & "Delete AWCargoWebZT.dbo.SvcOrderPic Where TrkCarBillID=-1 And  OrderBillID>0 And OrderBillID=" & lMyOrderBillID
                ' The inserts follow all five deletes. An empty builder string adds only a line
                ' break, so a table with no head-office rows ends up with its branch rows deleted
                ' and none inserted.
                sSQL = sSQL & vbCrLf & sSvcOrderNode
                sSQL = sSQL & vbCrLf & sTrkTrace
                sSQL = sSQL & vbCrLf & sAccLog
                sSQL = sSQL & vbCrLf & sTrkAccident
                ' The picture inserts are the last copied rows, and the status update follows
                ' them. If no branch SvcOrderBill row has this ID, that update changes nothing and
                ' raises no error, so the batch still commits.
                sSQL = sSQL & vbCrLf & sSvcOrderPic
                ' The status change sits inside the same transaction, so the order's status only
                ' moves when all of the replacements are committed with it.
                sSQL = sSQL & vbCrLf & "Update AWCargoWebZT.dbo.SvcOrderBill Set StatusOrderBillType=" & lMyStatusOrderBillType & " Where OrderBillID=" & lMyOrderBillID
                sSQL = sSQL & vbCrLf & "" & ""
                ' The commit is reached only when every statement above has succeeded. Any error
                ' jumps to the Catch block first.
                sSQL = sSQL & vbCrLf & "    Commit Transaction"
                sSQL = sSQL & vbCrLf & "End Try"
                sSQL = sSQL & vbCrLf & "Begin Catch"
                ' The semicolon ends the rollback statement, which T-SQL requires before THROW.
                sSQL = sSQL & vbCrLf & "    Rollback Transaction;"
                ' THROW with no arguments raises the original error again after the rollback.
                sSQL = sSQL & vbCrLf & "    Throw;"
                ' Nothing follows End Catch, so on success the batch ends with the commit.
                sSQL = sSQL & vbCrLf & "End Catch"
                ' The whole batch is sent in one call, and its result becomes the function's
                ' return value.
                MakeEDIUpdateZTOrderBillInfo = G_objService.DB_ExecUpdateSQL(sSQL, False)
            Else

            End If
        Else

        End If
    End Function


End Module
