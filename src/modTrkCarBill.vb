Imports AWSysBase
Imports AWSysPrevlige
Imports AWFinMain
Imports Fennoza.AWTruckMain
Imports AWWMSMain
Imports AWFMSMain
Module modTrkCarBill
    ''' <summary>
    ''' Lists the car bills whose driver mobile matches the mobile of the mini-program user found by
    ''' OpenID, optionally filtered by a status bucket and paged. On success the serialized table
    ''' goes into oResult.DataContent. Every early exit leaves an error in oResult and returns the
    ''' Function's default of False.
    ''' </summary>
    Public Function SubGetTMSCarBill(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try
            ' A JSON text of null yields Nothing and is handled just below. A top-level array or
            ' scalar does not convert to JObject, so it raises an exception that the Catch reports
            ' instead.
            Dim objEDI As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            If objEDI Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                ' Exit Function inside a Boolean Function returns False, so callers see the same
                ' False as from the Catch branch.
                Exit Function
            End If

            Dim objToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim objTable As DataTable = Nothing
            objToken = objEDI.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            If Not objToken Is Nothing AndAlso objToken.ToString <> "" Then
                strMyOpenID = objToken.ToString
                ' Single quotes in the OpenID are doubled so the value stays inside the SQL string
                ' literal. The first matching MP_User row is read again further down for its
                ' Mobile column.
                strSQL = "Select * From MP_User Where Openid='" & Replace(strMyOpenID, "'", "''") & "'"
                objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                ' Zero rows means an unknown OpenID, so nothing else is queried. When several rows
                ' match, only Rows(0) is used later.
                If objTable.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Exit Function
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "OpenID 字段，不可为空！"
                Exit Function
            End If

            Dim iCarBillStatus As Integer = 0
            ' CarBillStatus is a bucket index picked by the caller, not a stored status value. The
            ' Select Case below translates it into a condition on TrkCarBill.CarBillStatus.
            objToken = objEDI.Item(SubMakeInKeyWord("CarBillStatus"))
            If Not objToken Is Nothing AndAlso objToken.ToString <> "" Then
                iCarBillStatus = G_objService.SB_MyVal(objToken.ToString)
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "CarBillStatus 字段，不可为空！"
                Exit Function
            End If

            ' The user row must be read here, while objTable still holds the MP_User result,
            ' because objTable is reused for the bill list below.
            Dim strMobile As String = G_objService.SB_MyTrim(objTable.Rows(0)("Mobile"))
            strSQL = ""
            strSQL &= vbCrLf & "Select    "
            strSQL &= vbCrLf & vbTab & "TrkCarBill.TrkCarBillID, "
            strSQL &= vbCrLf & vbTab & "SysConst.Language0 As 'CarBillStatus', "
            strSQL &= vbCrLf & vbTab & "TrkCarBill.CarBillFlowNo,"
            strSQL &= vbCrLf & vbTab & "LocLoadNo.SiteNameC As 'LocLoadName',"
            strSQL &= vbCrLf & vbTab & "LocDestNo.SiteNameC As 'LocDestName'"

            strSQL &= vbCrLf & "From  "
            strSQL &= vbCrLf & vbTab & "TrkCarBill   "
            strSQL &= vbCrLf & vbTab & "Left Join MTSite As LocLoadNo On TrkCarBill.LocLoadNo = LocLoadNo.SiteNo "
            strSQL &= vbCrLf & vbTab & "Left Join MTSite As LocDestNo On TrkCarBill.LocDestNo = LocDestNo.SiteNo "
            ' The status text returned to the caller comes from SysConst.Language0, matched on the
            ' raw CarBillStatus value and restricted to one ConvertIdx group and valid rows. The
            ' LEFT JOIN keeps a bill even when no label matches, and its label is then NULL.
            strSQL &= vbCrLf & vbTab & "left Join SysConst On TrkCarBill.CarBillStatus = SysConst.ConstValue "
            strSQL &= vbCrLf & vbTab & "And ConvertIdx=8000000 And SysConst.ValidFlag=1"

            strSQL &= vbCrLf & "Where"
            ' The driver is matched by mobile number only. A bill belongs to the user when its
            ' DriverMobile equals the trimmed Mobile of the MP_User row.
            strSQL &= vbCrLf & vbTab & "TrkCarBill.DriverMobile='" & Replace(strMobile, "'", "''") & "'"
            ' Buckets 0 to 3 each pick one exact stored status, and bucket 4 picks every status of
            ' 200 or more. Any other number, such as 7, adds no status condition, so all of the
            ' driver's bills are returned.
            Select Case iCarBillStatus
                Case 0 '正在执行
                    strSQL &= vbCrLf & "    And TrkCarBill.CarBillStatus = 5"
                Case 1 '已安排
                    strSQL &= vbCrLf & "    And TrkCarBill.CarBillStatus = 30"
                Case 2 '干线中 
                    strSQL &= vbCrLf & "    And TrkCarBill.CarBillStatus = 50"
                Case 3 '已到站 
                    strSQL &= vbCrLf & "    And TrkCarBill.CarBillStatus = 80"
                Case 4 '已完成
                    strSQL &= vbCrLf & "    And TrkCarBill.CarBillStatus >=200"
            End Select
            objToken = objEDI.Item(SubMakeInKeyWord("page"))
            Dim iPage As Integer = 0
            ' page and pageSize are optional. When a key is missing, the value stays 0 and is
            ' passed to GetPagedTable unchanged.
            If Not objToken Is Nothing Then iPage = G_objService.SB_MyVal(objToken.ToString)

            objToken = objEDI.Item(SubMakeInKeyWord("pageSize"))
            Dim iPageSize As Integer = 0
            If Not objToken Is Nothing Then iPageSize = G_objService.SB_MyVal(objToken.ToString)

            ' The whole unpaged result is fetched first and handed to GetPagedTable with the page
            ' values. Only the table it returns is serialized.
            objTable = Fennoza.SysInterface.GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), iPage, iPageSize)
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(objTable)
            ' MainID is set to 1 on every successful call, whether or not any rows were found.
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            ' MainKey is not set on this path, so a caller sees only the error text with the
            ' exception message appended.
            oResult.OK = False
            oResult.ErrorMessage = "接口API.TMSCarBill数据异常！" & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the detail row or rows of one car bill, with its node flags and dates. The OpenID
    ''' and bill id arrive as plain arguments instead of JSON. The bill is returned only when its
    ''' DriverMobile matches the mobile of the user found by OpenID.
    ''' </summary>
    Public Function SubGetTMSCarBillItem(ByVal G_objService As SysServer, strMyOpenID As String, lMyTrkCarBillID As String, ByRef oResult As EDIResult) As Boolean
        Try
            Dim strSQL As String = ""
            Dim objTable As DataTable = Nothing

            strSQL = "Select * From MP_User Where Openid='" & Replace(strMyOpenID, "'", "''") & "'"
            objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' An unknown OpenID stops here with the Function's default return of False.
            If objTable.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Exit Function
            End If

            strSQL = ""
            strSQL &= vbCrLf & "Select"
            strSQL &= vbCrLf & vbTab & "TrkCarBill.CarBillFlowNo,"
            strSQL &= vbCrLf & vbTab & "TrkCarBill.CarPreArrDate,"
            strSQL &= vbCrLf & vbTab & "SysConst.Language0 As 'CarBillStatus',"
            strSQL &= vbCrLf & vbTab & "LocLoadNo.SiteNameC As 'LocLoadName',"
            strSQL &= vbCrLf & vbTab & "LocDestNo.SiteNameC As 'LocDestName',"
            strSQL &= vbCrLf & vbTab & "TrkCarBill.CarTotalQty,"
            strSQL &= vbCrLf & vbTab & "TrkCarBill.CarTotalWT,"
            strSQL &= vbCrLf & vbTab & "TrkCarBill.CarTotalVol,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode1Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode1Date,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode2Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode2Date,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode3Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode3Date,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode4Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode4Date,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode5Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode5Date,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode6Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode6Date,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode9Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode9Date,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode10Flag,"
            strSQL &= vbCrLf & vbTab & "SvcOrderNode.OrderNode10Date"

            strSQL &= vbCrLf & "From"
            strSQL &= vbCrLf & vbTab & "TrkCarBill "
            ' The INNER JOIN drops a bill that has no SvcOrderNode row. Such a bill still gives an
            ' empty table with OK set to True. Several node rows for one bill would each produce a
            ' result row.
            strSQL &= vbCrLf & vbTab & "Inner Join SvcOrderNode On TrkCarBill.TrkCarBillID = SvcOrderNode.TrkCarBillID"
            strSQL &= vbCrLf & vbTab & "Left Join MTSite As LocLoadNo On TrkCarBill.LocLoadNo = LocLoadNo.SiteNo  "
            strSQL &= vbCrLf & vbTab & "Left Join MTSite As LocDestNo On TrkCarBill.LocDestNo = LocDestNo.SiteNo  "
            strSQL &= vbCrLf & vbTab & "left Join SysConst On TrkCarBill.CarBillStatus = SysConst.ConstValue  "
            strSQL &= vbCrLf & vbTab & "And ConvertIdx=8000000 And SysConst.ValidFlag=1 "


            strSQL &= vbCrLf & "Where"
            ' Val reads the leading number and CLng rounds it. For example, "12.7" becomes 13,
            ' "12abc" becomes 12, and "abc" becomes 0, which matches no bill.
            strSQL &= vbCrLf & vbTab & "TrkCarBill.TrkCarBillID=" & CLng(Val(lMyTrkCarBillID))
            strSQL &= vbCrLf & vbTab & "And TrkCarBill.DriverMobile=@p0"
            ' The argument list is evaluated before the assignment, so Rows(0) still reads the
            ' MP_User row. Its trimmed Mobile is the extra argument supplied for @p0.
            objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False, G_objService.SB_MyTrim(objTable.Rows(0)("Mobile")))
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            ' The serialized DataTable can be an empty array when the id or mobile does not match.
            ' That case is still reported as success.
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(objTable)
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = "接口API.TMSCarBillItem数据异常！" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves one car bill forward by a status transition requested from the mini-program and
    ''' records node saves and trace entries for the bill and each of its transport orders. Only
    ''' three transitions are acted on, and each one requires a specific current status on the
    ''' loaded bill.
    ''' </summary>
    Public Function SubGetTMSCarBillStatus(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        ' The business objects are created and bound to the service before the Try. An exception
        ' in their construction or in SetService therefore escapes this Function instead of
        ' landing in the Catch.
        Dim objTrkCarBill As New TrkCarBill
        objTrkCarBill.SetService(G_objService)
        Dim objSvcOrderNode As New SvcOrderNode
        objSvcOrderNode.SetService(G_objService)
        Dim objTrkCarBill_Status As New TrkCarBill_Status
        objTrkCarBill_Status.SetService(G_objService)
        Dim objTrkStock As New TrkStock
        objTrkStock.SetService(G_objService)
        Dim objTrkTrace As New TrkTrace
        objTrkTrace.SetService(G_objService)
        Try
            Dim objEDI As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            If objEDI Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Exit Function
            End If

            Dim objToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim objTable As DataTable = Nothing
            objToken = objEDI.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            If Not objToken Is Nothing AndAlso objToken.ToString <> "" Then
                strMyOpenID = objToken.ToString
                strSQL = "Select * From MP_User Where Openid='" & Replace(strMyOpenID, "'", "''") & "'"
                objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If objTable.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Exit Function
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "OpenID 字段，不可为空！"
                Exit Function
            End If
            '运单ID
            Dim lMyTrkCarBillID As Integer = 0
            objToken = objEDI.Item(SubMakeInKeyWord("TrkCarBillID"))
            ' An id that converts to 0 or less is treated as missing.
            If Not objToken Is Nothing AndAlso G_objService.SB_MyVal(objToken.ToString) > 0 Then
                lMyTrkCarBillID = G_objService.SB_MyVal(objToken.ToString)
                ' Ownership check: the bill must load and its trimmed DriverMobile must equal the
                ' user's Mobile. OrElse skips the comparison when loading fails.
                If Not objTrkCarBill.LoadFromDB(lMyTrkCarBillID) OrElse G_objService.SB_MyTrim(objTrkCarBill.DriverMobile) <> G_objService.SB_MyTrim(objTable.Rows(0)("Mobile")) Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "运单数据加载失败！请重新获取数据"
                    Exit Function
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "TrkCarBillID 字段，不可为空！"
                Exit Function
            End If

            Dim iStatus As Integer = 0
            objToken = objEDI.Item(SubMakeInKeyWord("Status"))
            ' Status must convert to a positive number. Values other than 30, 50 and 80 pass this
            ' check but match no Case below, so nothing is changed and the call still reports
            ' success.
            If Not objToken Is Nothing AndAlso G_objService.SB_MyVal(objToken.ToString) > 0 Then
                iStatus = G_objService.SB_MyVal(objToken.ToString)
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "Status 字段，不可为空！"
                Exit Function
            End If
            objToken = objEDI.Item(SubMakeInKeyWord("Address"))
            Dim strAddress As String = ""
            If Not objToken Is Nothing Then
                strAddress = G_objService.SB_MyTrim(objToken.ToString)
            End If
            ' Coordinates are optional. A missing or blank key leaves 0, and that 0 is written
            ' into every trace record of this call.
            objToken = objEDI.Item(SubMakeInKeyWord("Longitude"))
            Dim decLongitude As Decimal = 0
            If Not objToken Is Nothing AndAlso G_objService.SB_MyTrim(objToken.ToString) <> "" Then
                decLongitude = G_objService.SB_MyVal(objToken.ToString)
            End If
            objToken = objEDI.Item(SubMakeInKeyWord("Latitude"))
            Dim decLatitude As Decimal = 0
            If Not objToken Is Nothing AndAlso G_objService.SB_MyTrim(objToken.ToString) <> "" Then
                decLatitude = G_objService.SB_MyVal(objToken.ToString)
            End If
            Select Case iStatus
                Case 30 '已安排计划
                    ' Each case first checks the loaded CarBillStatus so that transitions happen
                    ' only in the order 5, then 30, then 50, then 80. For example, a bill at 30
                    ' asked for 80 is refused by the check in Case 80.
                    If objTrkCarBill.CarBillStatus <> 5 Then
                        oResult.OK = False
                        oResult.MainKey = strMyOpenID
                        oResult.ErrorMessage = "状态不为调度受理无法保存"
                        Exit Function
                    End If
                    ' The bill-level node is saved first, and its result gates the status update.
                    ' Arguments follow the pattern order id, then car bill id, with -1 marking the
                    ' unused one. Node 3 is used for this transition.
                    Dim bResult As Boolean = objSvcOrderNode.MakeEachSave(-1, lMyTrkCarBillID, 3, Now, "System") '收货
                    If bResult Then
                        ' The status moves to 30 only after the bill-level node save succeeded.
                        Dim blnResult As Boolean = G_objService.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillStatus=30 Where TrkCarBillID =" & lMyTrkCarBillID, False)
                        If blnResult Then
                            strSQL = ""
                            strSQL &= vbCrLf & "Select "
                            strSQL &= vbCrLf & vbTab & "TrkTransBill.OrderBillID"
                            strSQL &= vbCrLf & "From "
                            strSQL &= vbCrLf & vbTab & "TrkTransBill"
                            strSQL &= vbCrLf & "Where "
                            strSQL &= vbCrLf & vbTab & "TrkTransBill.TrkCarBillID=" & lMyTrkCarBillID
                            objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                            If objTable.Rows.Count > 0 Then
                                For n As Integer = 0 To objTable.Rows.Count - 1
                                    ' Each transport order gets the same node 3, and its
                                    ' SvcOrderBill status is set to 25 when OBLInnerType is 182.
                                    ' The results of these calls are not checked, so the loop
                                    ' always continues.
                                    objSvcOrderNode.MakeEachSave(G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID")), -1, 3, Now, "System") '收货
                                    G_objService.DB_ExecUpdateSQL("Update SvcOrderBill Set StatusOrderBillType = 25 Where OBLInnerType= 182 And OrderBillID = " & G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID")), False)
                                    ' For order traces, the event type goes in the fourth argument
                                    ' with -1 in the fifth. The bill-level trace below swaps these
                                    ' two positions.
                                    objTrkTrace.MakeTrace(G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID")), -1, "微信小程序", FMSTraceEventType.已收货, -1, 1, strAddress, "", decLongitude, decLatitude, Now(), 1, 1)
                                Next
                            End If
                            objTrkTrace.MakeTrace(-1, lMyTrkCarBillID, "微信小程序", -1, FMSTraceEventType.已收货, 1, strAddress, "", decLongitude, decLatitude, Now(), 1, 1)
                        Else
                            oResult.OK = False
                            oResult.MainKey = strMyOpenID
                            oResult.ErrorMessage = "运单状态保存失败！" & G_objService.ErrorMessage
                            Exit Function
                        End If
                    Else
                        oResult.OK = False
                        oResult.MainKey = strMyOpenID
                        oResult.ErrorMessage = "运单节点保存失败！" & objSvcOrderNode.ErrorMessage
                        Exit Function
                    End If
                Case 50 '在途
                    ' Only a bill already at 30 can move to 50.
                    If objTrkCarBill.CarBillStatus <> 30 Then
                        oResult.OK = False
                        oResult.MainKey = strMyOpenID
                        oResult.ErrorMessage = "状态不为装车，无法保存"
                        Exit Function
                    End If
                    ' The order statuses are updated and nodes 4 and 5 are saved before the bill
                    ' row changes. None of these results is checked, so only the UPDATE below
                    ' decides between success and failure.
                    objTrkCarBill_Status.UpDateOrderStatus(lMyTrkCarBillID, 50)
                    objSvcOrderNode.MakeEachSave(-1, lMyTrkCarBillID, 4, Now, "System") '打卡装车
                    objSvcOrderNode.MakeEachSave(-1, lMyTrkCarBillID, 5, Now, "System") '发车
                    ' StowageDate is filled from the application clock through VB's default
                    ' date-to-string conversion. CarActDepartDate is filled from the database
                    ' server's GETDATE(), so the two times can differ.
                    Dim blnResult As Boolean = G_objService.DB_ExecUpdateSQL("Update TrkCarBill Set CarBillStatus=50,StowageFlag=1,StowageDate='" & Now & "',StowagePersonNo='System',CarActDepartDate=GETDATE() Where TrkCarBillID =" & objTrkCarBill.TrkCarBillID, False)
                    If blnResult Then
                        strSQL = ""
                        strSQL &= vbCrLf & "Select"
                        strSQL &= vbCrLf & vbTab & "TrkTransBill.OrderBillID"
                        strSQL &= vbCrLf & "From"
                        strSQL &= vbCrLf & vbTab & "TrkTransBill"
                        strSQL &= vbCrLf & "Where"
                        strSQL &= vbCrLf & vbTab & "TrkTransBill.TrkCarBillID=" & objTrkCarBill.TrkCarBillID
                        objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                        If objTable.Rows.Count > 0 Then
                            For n As Integer = 0 To objTable.Rows.Count - 1
                                ' Each transport order receives nodes 4 and 5 in that order,
                                ' followed by one trace entry. Return values are ignored here as
                                ' well.
                                objSvcOrderNode.MakeEachSave(G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID")), -1, 4, Now, "System") '装车
                                objSvcOrderNode.MakeEachSave(G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID")), -1, 5, Now, "System") '干线
                                objTrkTrace.MakeTrace(G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID")), -1, "微信小程序", FMSTraceEventType.已上站, -1, 1, strAddress, "", decLongitude, decLatitude, Now(), 1, 1)
                            Next
                        End If
                        objTrkTrace.MakeTrace(-1, lMyTrkCarBillID, "微信小程序", -1, FMSTraceEventType.已上站, 1, strAddress, "", decLongitude, decLatitude, Now(), 1, 1)
                    Else
                        oResult.OK = False
                        oResult.MainKey = strMyOpenID
                        oResult.ErrorMessage = "运单状态保存失败！" & G_objService.ErrorMessage
                        Exit Function
                    End If
                Case 80 '已到达
                    ' Arrival processing requires the bill to be at 50.
                    If objTrkCarBill.CarBillStatus <> 50 Then
                        oResult.OK = False
                        oResult.MainKey = strMyOpenID
                        oResult.ErrorMessage = "状态不为在途，无法进行到站处理!"
                        Exit Function
                    End If
                    Dim strUpdateSQL As String = ""
                    ' Here the bill status is written before the bill-level node 6, which is the
                    ' reverse of the order used in Case 30.
                    strUpdateSQL = "Update TrkCarBill Set CarBillStatus=80 Where TrkCarBillID=" & lMyTrkCarBillID
                    Dim blnResult As Boolean = G_objService.DB_ExecUpdateSQL(strUpdateSQL, False)
                    If blnResult Then
                        objSvcOrderNode.MakeEachSave(-1, lMyTrkCarBillID, 6, Now, "System") '到货
                        strUpdateSQL = ""
                        strUpdateSQL = "Select OrderBillID,TrkTransBillID From TrkTransBill where TrkCarBillID=" & lMyTrkCarBillID
                        objTable = G_objService.DB_ExecSelectSQLTable(strUpdateSQL, False)
                        If objTable.Rows.Count > 0 Then
                            For n As Integer = 0 To objTable.Rows.Count - 1
                                ' Per transport bill, a stock-in is made from its TrkTransBillID,
                                ' then the order status is set to 80, then node 6 is saved and a
                                ' trace is written. The raw DataRow values are passed without
                                ' SB_MyVal.
                                objTrkStock.MakeStkInTransBill("0002", TransTaskTypeDefine.目的仓收货, objTable.Rows(n)("TrkTransBillID"))
                                objTrkCarBill_Status.SubMakeOrderBillStatus(objTable.Rows(n)("OrderBillID"), 80)
                                objSvcOrderNode.MakeEachSave(objTable.Rows(n)("OrderBillID"), -1, 6, Now, "System") '到货
                                objTrkTrace.MakeTrace(G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID")), -1, "微信小程序", FMSTraceEventType.已到达, -1, 1, strAddress, "", decLongitude, decLatitude, Now(), 1, 1)
                            Next
                        End If
                        objTrkTrace.MakeTrace(-1, lMyTrkCarBillID, "微信小程序", -1, FMSTraceEventType.已到达, -1, strAddress, "", decLongitude, decLatitude, Now(), 1, 1)
                    Else
                        oResult.OK = False
                        oResult.MainKey = strMyOpenID
                        oResult.ErrorMessage = "运单状态保存失败！" & G_objService.ErrorMessage
                        Exit Function
                    End If
            End Select

            ' Reached after a successful transition and also after an unmatched Status, so OK=True
            ' does not by itself mean the bill changed.
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = ""
            Return True
        Catch ex As Exception
            ' Failures inside the called business objects that raise exceptions land here. Steps
            ' that already completed before the exception are not undone by this method.
            oResult.OK = False
            oResult.ErrorMessage = "接口：API.TMSCarBillStatus异常，" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds a free-text trace entry, with optional address, coordinates and display time, to every
    ''' transport order of a car bill and then to the bill itself. The same OpenID lookup and
    ''' DriverMobile ownership check as the status update are applied first.
    ''' </summary>
    Public Function SubGetTMSTransAdd(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Dim objTrkTrace As New TrkTrace
        objTrkTrace.SetService(G_objService)
        Dim objTrkCarBill As New TrkCarBill
        objTrkCarBill.SetService(G_objService)
        Try
            Dim objEDI As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            If objEDI Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Exit Function
            End If

            Dim objToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim objTable As DataTable = Nothing
            objToken = objEDI.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            If Not objToken Is Nothing AndAlso objToken.ToString <> "" Then
                strMyOpenID = objToken.ToString
                strSQL = "Select * From MP_User Where Openid='" & Replace(strMyOpenID, "'", "''") & "'"
                objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If objTable.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Exit Function
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "OpenID 字段，不可为空！"
                Exit Function
            End If

            Dim lMyTrkCarBillID As Integer = 0
            objToken = objEDI.Item(SubMakeInKeyWord("TrkCarBillID"))
            If Not objToken Is Nothing AndAlso G_objService.SB_MyVal(objToken.ToString) > 0 Then
                lMyTrkCarBillID = G_objService.SB_MyVal(objToken.ToString)
                ' The bill must load and belong to the requesting driver. Otherwise no trace is
                ' written.
                If Not objTrkCarBill.LoadFromDB(lMyTrkCarBillID) OrElse G_objService.SB_MyTrim(objTrkCarBill.DriverMobile) <> G_objService.SB_MyTrim(objTable.Rows(0)("Mobile")) Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "运单数据加载失败！请重新获取数据"
                    Exit Function
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "TrkCarBillID 字段，不可为空！"
                Exit Function
            End If
            objToken = objEDI.Item(SubMakeInKeyWord("Address"))
            Dim strAddress As String = ""
            If Not objToken Is Nothing Then
                strAddress = G_objService.SB_MyTrim(objToken.ToString)
            End If
            objToken = objEDI.Item(SubMakeInKeyWord("Longitude"))
            Dim decLongitude As Decimal = 0
            If Not objToken Is Nothing AndAlso G_objService.SB_MyTrim(objToken.ToString) <> "" Then
                decLongitude = G_objService.SB_MyVal(objToken.ToString)
            End If
            objToken = objEDI.Item(SubMakeInKeyWord("Latitude"))
            Dim decLatitude As Decimal = 0
            If Not objToken Is Nothing AndAlso G_objService.SB_MyTrim(objToken.ToString) <> "" Then
                decLatitude = G_objService.SB_MyVal(objToken.ToString)
            End If
            ' TraceNote is optional and trimmed. An empty note is still written.
            objToken = objEDI.Item(SubMakeInKeyWord("TraceNote"))
            Dim strTraceNote As String = ""
            If Not objToken Is Nothing Then
                strTraceNote = G_objService.SB_MyTrim(objToken.ToString)
            End If
            objToken = objEDI.Item(SubMakeInKeyWord("ShowDate"))
            ' The current time is the default display time and is kept whenever ShowDate is
            ' missing or does not pass the check below.
            Dim strShowDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' The supplied text replaces the default only when DB_MyDate of it compares greater
            ' than "1900-01-01". The trimmed text itself is stored and converted again with
            ' DB_MyDate at each MakeTrace call.
            If Not objToken Is Nothing AndAlso G_objService.DB_MyDate(objToken.ToString) > "1900-01-01" Then
                strShowDate = G_objService.SB_MyTrim(objToken.ToString)
            End If
            ' The trace fans out through TrkTransBill. A bill without transport rows is refused
            ' below, and even the bill-level entry is not written.
            strSQL = "Select OrderBillID From TrkTransBill Where TrkCarBillID = " & lMyTrkCarBillID
            objTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If objTable.Rows.Count > 0 Then
                For n As Integer = 0 To objTable.Rows.Count - 1
                    Dim lOrderBillID As Integer = G_objService.SB_MyVal(objTable.Rows(n)("OrderBillID"))
                    ' Each order gets one entry with the event in the fourth argument and -1 in
                    ' the fifth. Return values are not checked.
                    objTrkTrace.MakeTrace(lOrderBillID, -1, "微信小程序", FMSTraceEventType.已回复, -1, 1, strAddress, strTraceNote, decLongitude, decLatitude, G_objService.DB_MyDate(strShowDate), 1, 1)
                Next
                ' The bill-level entry is written once, after all order entries, using the same
                ' note, place and time.
                objTrkTrace.MakeTrace(-1, lMyTrkCarBillID, "微信小程序", -1, FMSTraceEventType.已回复, 1, strAddress, strTraceNote, decLongitude, decLatitude, G_objService.DB_MyDate(strShowDate), 1, 1)
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "登记失败，未查询到运输订单数据！"
                Exit Function
            End If

            oResult.OK = True
            oResult.MainKey = strMyOpenID
            ' On success ErrorMessage carries a confirmation text rather than being cleared,
            ' unlike the status update method.
            oResult.ErrorMessage = "登记成功"
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = "接口：TMSTransAdd 异常。" & ex.Message
            Return False
        End Try
    End Function

End Module
