' Routes an incoming EDI request to the handler registered for its method name and records the
' outcome. A caller first passes a connected SysServer to SetService, which stores it in
' G_objService. EDIExecMethod then resolves the driver's carrier code, loads the SysEDIOpMTType
' row for the method, and dispatches in one Select Case to push, receive or API handlers in other
' modules. Validation failures, unconfigured methods, exceptions and every receive-style branch
' write a log entry through SysEDIOpMain.MakeEDIResult. EDIExecHis rebuilds a request from a
' stored history row and feeds it back through EDIExecMethod, and oMyResult keeps the last result
' object so ErrorMessage can report it.
Imports AWSysBase
Imports Fennoza.AWSysPrevlige

''' <summary>
''' EDI接口类
''' </summary>
''' <remarks></remarks>
Public Class EDIInterface
    Inherits SysBaseCargo
    ''' <summary>
    ''' Result object of the most recent call. EDIExecMethod points it at the caller's EDIResult and
    ''' EDIExecHis creates a new one. It stays Nothing until one of them runs, so ErrorMessage
    ''' depends on that order.
    ''' </summary>
    Dim oMyResult As EDIResult

    Public Sub New()

    End Sub


    ''' <summary>
    ''' 初始化实例(必需调用该函数初始化好其他参数后才可执行其他功能)
    ''' </summary>
    ''' <returns>返回是否初始化成功</returns>
    ''' <remarks></remarks>
    Public Function SetService(ByVal objSvc As SysServer) As Boolean
        ' Only a connected server is accepted. On False, G_objService keeps whatever it held
        ' before, so a later EDIExecMethod still uses that earlier service.
        If objSvc.DB_IsConnect() Then
            G_objService = objSvc

            InitPath()

            Return (True)
        Else
            Return (False)
        End If

    End Function

    ''' <summary>
    ''' 内部错误消息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ErrorMessage As String
        Get
            ' Reads from oMyResult, so it reflects the last EDIExecMethod or EDIExecHis call.
            ' Before either runs there is no object to read.
            Return (oMyResult.ErrorMessage)
        End Get
    End Property

    Private Sub InitPath()

    End Sub

    ''' <summary>
    ''' 执行EDI导入操作方法
    ''' </summary>
    ''' <param name="oReceive">传入要执行的EDI类对象</param>
    ''' <param name="oResult">返回执行结果的EDI结果类对象</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EDIExecMethod(ByVal oReceive As EDIReceive, ByVal oResult As EDIResult) As Boolean
        ' Keeps a reference so the ErrorMessage property reports on this call's result; the
        ' handlers below fill this same oResult object.
        oMyResult = oResult

        Dim sResult As String = ""
        Dim sqlMTSQL As String = ""
        Dim rsMT As ADODB.Recordset
        ' Stays empty when ClientNo is blank or matches no employee; every push branch below then
        ' receives an empty carrier code.
        Dim sMTCustomerNo As String = ""
        '由司机帐号获取承运商编码
        If oReceive.ClientNo.Length > 0 Then
            ' Single quotes are doubled so the value stays inside the SQL literal: a ClientNo of
            ' AB'C yields EmployeeNo='AB''C'.
            sqlMTSQL = "Select MTCustomerNo From MTEmployee Where EmployeeNo='" & Replace(oReceive.ClientNo, "'", "''") & "'"
            rsMT = G_objService.DB_ExecSelectSQL(sqlMTSQL, False)
            ' Only the first returned row is read, so if several rows share the number the first
            ' one decides the carrier. With no row, ClientCustomerNo on the request keeps its
            ' incoming value.
            If Not rsMT.EOF Then
                sMTCustomerNo = G_objService.SB_MyTrim(rsMT("MTCustomerNo").Value)
                oReceive.ClientCustomerNo = sMTCustomerNo
            End If
        End If

        ' objEDI is only used here to write log entries through MakeEDIResult. objMTType carries
        ' the method's configuration, such as the send URL and EDIOpTypeIdx, into the handlers.
        ' Both get the service before any other call on them.
        Dim objMTType As SysEDIOpMTType
        Dim objEDI As SysEDIOpMain
        objEDI = New SysEDIOpMain
        objEDI.SetService(G_objService)
        objMTType = New SysEDIOpMTType
        objMTType.SetService(G_objService)

        '1、获取承接交接模式，需对应至少发送地址和接受回馈地址
        If oReceive.Method.Length > 0 Then
            ' The lookup uses Method as received, while the dispatch below trims it with
            ' SB_MyTrim. A method must have a row in SysEDIOpMTType to reach any branch of the
            ' Select Case, even one that is handled there.
            sqlMTSQL = "Select EDIOpMTTypeID,MTSendURL From SysEDIOpMTType Where EDIOpMethod='" & Replace(oReceive.Method, "'", "''") & "'"
            rsMT = G_objService.DB_ExecSelectSQL(sqlMTSQL, False)
            If Not rsMT.EOF Then
                ' Only the ID is taken from this query; LoadFromDB then loads the type row itself,
                ' including the MTSendURL that the login branch posts to.
                objMTType.LoadFromDB(CInt(rsMT("EDIOpMTTypeID").Value))
            Else
                '未找到默认的对象设置
                oResult.OK = False
                oResult.ErrorCode = "001"
                oResult.ErrorMessage = "未找到对应的接口参数，请检查!"
                ' Logged as conEDITypeError with -1 for both IDs, since no configured type exists
                ' to attach the entry to.
                objEDI.MakeEDIResult(conEDITypeError, True, 0, "Method=" & oReceive.Method & "未找到,请检查表SysEDIOpMTType设置!", -1, -1, "", oReceive.DataContent, "", oReceive.Note, 0)
                Return (False)
            End If

        Else
            '未找到默认的对象设置
            oResult.OK = False
            ' Same error code 001 as the unconfigured-method case; only the message tells the two
            ' apart.
            oResult.ErrorCode = "001"
            oResult.ErrorMessage = "Method参数不能为空!"
            objEDI.MakeEDIResult(conEDITypeError, True, 0, "Method参数不能为空!", -1, -1, "", oReceive.DataContent, "", oReceive.Note, 0)
            Return (False)
        End If

        ' Holds the handler outcome for the receive-style branches, which log it before returning.
        Dim bOK As Boolean = True

        ' Any exception from a handler or from a result builder lands in the Catch below. There it
        ' becomes a False return plus an error log entry.
        Try
            Select Case G_objService.SB_MyTrim(oReceive.Method)
                ' Push branches like this one take the record ID from KeyID (via SB_MyVal and
                ' CInt), the carrier code and the type object, then return oResult.OK. Nothing is
                ' logged in this method for push branches.
                Case "TMS.OrderBill"
                    '一、TMS执行V.8.0订单推送  同步成功，异步继续
                    Call ModTMSOrderBill.SubEDI_TMSToHSOrderBillPush(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType)
                    Return (oResult.OK)
                Case "TMS.OrderBillReceive"
                    ' Receive branches parse the incoming DataContent, then MakeResult(0) builds
                    ' the reply text from oResult. MakeEDIResult then records the request and
                    ' reply, MainID and MainKey, with status 1 for success or 0 for failure. The
                    ' same three steps repeat in every receive-style branch below.
                    bOK = ModTMSOrderBill.SubEDI_TMSToHSOrderBillReceive(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "TMS.CarBill"  '二、TMS推送车次数据
                    Call ModTMSCarBill.SubEDI_TMSToZTCarBillPush(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType)
                    Return (oResult.OK)
                Case "TMS.CarBillReceive"
                    bOK = ModTMSCarBill.SubEDI_TMSToZTCarBillReceive(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "TMS.CarBillDep"
                    ' Unlike TMS.CarBill, the handler's own return value is passed back rather
                    ' than oResult.OK.
                    Return (ModTMSCarBill.SubEDI_TMSToZTCarBillDepPush(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "TMS.CarBillDepReceive"
                    bOK = ModTMSCarBill.SubEDI_TMSToZTCarBillDepReceive(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "TMS.CarBillArrive"
                    Return (ModTMSCarBill.SubEDI_TMSToZTCarBillArrivePush(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "TMS.CarBillArriveReceive"
                    bOK = ModTMSCarBill.SubEDI_TMSToZTCarBillArriveReceive(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "TMS.CarBillSign"
                    Return (ModTMSCarBill.SubEDI_TMSToZTCarBillSignPush(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "TMS.OrderFee"
                    Return (ModTMSOrderFee.SubEDI_TMSToZTOrderFee(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "TMS.OrderPic"
                    ' KeyID is passed as the raw string here, not converted to a number as in the
                    ' other push branches.
                    Return (modTMSAnnexPic.SubEDI_TMSToZTPic(oReceive.Method, G_objService, sMTCustomerNo, oReceive.KeyID, oResult, objMTType))
                Case "TMS.SetDeliverybill"
                    Return (modTMSCBL.SubEDI_TMSSetCBL(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "TMS.DleDeliverybill"
                    Return (modTMSCBL.SubEDI_TMSSetCBLDtl(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "TMS.SignDeliverybill"
                    ' This handler gets the whole request object rather than a single KeyID.
                    Return (modTMSCBL.SubEDI_TMSSetCBLSign(oReceive, G_objService, sMTCustomerNo, oResult, objMTType))
                Case "baiwang.output.invoice.issue"
                    ' These invoice handlers take no carrier code or method name; the converted
                    ' KeyID comes last, after the type object.
                    Return (modBaiWang.SubEDI_baiwang_output_invoice_issue(G_objService, oResult, objMTType, CInt(G_objService.SB_MyVal(oReceive.KeyID))))
                Case "baiwang.output.format.create"
                    Return (modBaiWang.SubEDI_baiwang_output_format_create(G_objService, oResult, objMTType, CInt(G_objService.SB_MyVal(oReceive.KeyID))))
                Case "baiwang.output.redinvoice.add" 'ERP通过红冲单ID推送百望申请并下载红冲单明细
                    Return (modBaiWang.SubEDI_baiwang_output_redinvoice_add(G_objService, oResult, objMTType, CInt(G_objService.SB_MyVal(oReceive.KeyID))))
                Case "baiwang.input.invoice.queryinvoicepool"
                    ' Two values are read from the request by index 1 and 2 and trimmed before
                    ' they reach the handler.
                    Return (modBaiWang.SubEDI_baiwang_input_invoice_queryinvoicepool(G_objService, oResult, objMTType, G_objService.SB_MyTrim(oReceive(1)), G_objService.SB_MyTrim(oReceive(2))))
                Case "ZT.PushInvoice"
                    Return (EDI_ZT_Finance.PushInvoice(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                ' The login request body is form-style text of appid, secret and js_code, with
                ' js_code taken from MainKey. It is posted to the type's MTSendURL.
                Case "API.CodeLogin"
                    'appId	  true	string	小程序唯一标识 
                    'appSecret	true	string	小程序密钥 
                    'wx.login	 	string	用户获取服务器中的用户临时登录凭证 
                    Dim sData As String = "appid=" & "YOUR_APP_ID"
                    sData += "&secret=" & "YOUR_APP_SECRET"
                    sData += "&js_code=" & oReceive.MainKey
                    ' A failed HTTP call returns False at once. Otherwise MakeResult_CodeLogin
                    ' turns the response in oResult.DataContent into the result, and its value is
                    ' converted with CBool.
                    If Not modHTTP.TMSSubHTTPData(G_objService, objMTType.MTSendURL, sData, "", oReceive.DataContent, oResult, "POST", "application/json") Then
                        Return (False)
                    Else
                        Return (CBool(oResult.MakeResult_CodeLogin(G_objService, oResult.DataContent)))
                    End If
                Case "API.GetPhoneNumber"
                    ' Most API branches follow one pattern. A query or update handler fills
                    ' oResult.DataContent, a MakeResult_ builder shapes it, and the builder's
                    ' value becomes the return. A handler failure returns False with no log entry
                    ' written here.
                    If modMP_User.SubGetPhoneNumber_New(G_objService, oReceive.MainKey, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_GetPhoneNumber(G_objService, oResult.DataContent)))
                    Else
                        Return (False)
                    End If
                Case "API.AddUser"
                    Return (modMP_User.SubAddUser(G_objService, oReceive.MainKey, oReceive.DataContent, oResult))
                Case "API.GetUser"
                    If modMP_User.SubGetUser(G_objService, oReceive.MainKey, oReceive.DataContent, oResult) Then
                        ' MakeResult_Josn is called with 1 here and in API.OMSItem, API.FMSItem
                        ' and API.TMSCarBillItem; every other call to it passes 0.
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 1)))
                    Else
                        Return (False)
                    End If
                Case "API.UpUser"
                    ' Update-style API branches return the handler's result directly, with no
                    ' builder step.
                    Return (modMP_User.MakeUpUser(G_objService, oReceive.DataContent, oResult))
                Case "API.DriverAdd"
                    Return (modMP_User.MakeDriverAdd(G_objService, oReceive.DataContent, oResult))
                Case "API.DriverInfo"
                    If modMP_User.MakeDriverInfo(G_objService, oReceive.MainKey, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.DriverDelete"
                    ' FlowNo travels alongside MainKey for the delete and for most of the Item
                    ' lookups.
                    Return (modMP_User.MakeDriverDelete(G_objService, oReceive.MainKey, oReceive.FlowNo, oResult))
                Case "API.UpImage"
                    ' Only this branch reads oReceive.Img.
                    If modMP_User.MakeUpImage(G_objService, oReceive.MainKey, oReceive.Img, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.DeleteImg"
                    Return (modMP_User.MakeDeleteImage(G_objService, oReceive.DataContent, oResult))
                Case "API.GetMonitor"
                    If modMonitor.SubGetMonitor(G_objService, oReceive.MainKey, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.GetMonitorObject"
                    If modMonitor.SubGetMonitorObject(G_objService, oReceive.MainKey, oReceive.FlowNo, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.OMS"
                    If modOMSManage.SubGetOMS(G_objService, oReceive.MainKey, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.OMSItem"
                    If modOMSManage.SubGetOMSItem(G_objService, oReceive.MainKey, oReceive.FlowNo, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 1)))
                    Else
                        Return (False)
                    End If
                Case "API.FMS"
                    If modFMSMonitor.SubGetFMS(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.FMSItem"
                    If modFMSMonitor.SubGetFMSItem(G_objService, oReceive.MainKey, oReceive.FlowNo, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 1)))
                    Else
                        Return (False)
                    End If
                Case "API.TMSOrder"
                    If modTMSManage.SubGetTMSOrder(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.TMSOrderItem"
                    If modTMSManage.SubGetTMSOrderItem(G_objService, oReceive.MainKey, oReceive.FlowNo, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.TMSOrderPick"
                    If modTMSManage.SubGetTMSOrderPickUp(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSInStock"
                    If modWMSMonitor.SubGetWMSInStock(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSInStockItem"
                    If modWMSMonitor.SubGetWMSInStockItem(G_objService, oReceive.MainKey, oReceive.FlowNo, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSOutStock"
                    If modWMSMonitor.SubGetWMSOutStock(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSOutStockItem"
                    If modWMSMonitor.SubGetWMSOutStockItem(G_objService, oReceive.MainKey, oReceive.FlowNo, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSOrderPic"
                    If modWMSMonitor.SubGetWMSOrderPic(G_objService, oReceive.FlowNo, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSStockOrder"
                    If modWMSMonitor.SubGetWMSStockOrder(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSStockWarehouse"
                    If modWMSMonitor.SubGetWMSStockWarehouse(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.WMSGoodsTransfer"
                    If modWMSMonitor.SubGetWMSGoodsTransfer(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.TMSCarBill"
                    If modTrkCarBill.SubGetTMSCarBill(G_objService, oReceive.DataContent, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 0)))
                    Else
                        Return (False)
                    End If
                Case "API.TMSCarBillItem"
                    If modTrkCarBill.SubGetTMSCarBillItem(G_objService, oReceive.MainKey, oReceive.FlowNo, oResult) Then
                        Return (CBool(oResult.MakeResult_Josn(G_objService, oResult.DataContent, 1)))
                    Else
                        Return (False)
                    End If
                Case "API.TMSCarBillStatus"
                    ' The status and transfer-add calls also return their handler result without a
                    ' builder step.
                    Return (modTrkCarBill.SubGetTMSCarBillStatus(G_objService, oReceive.DataContent, oResult))
                Case "API.TMSTransAdd"
                    Return (modTrkCarBill.SubGetTMSTransAdd(G_objService, oReceive.DataContent, oResult))

                Case "WMS.ExpStockList"
                    ' This export passes an empty string where the other push branches pass the
                    ' numeric KeyID.
                    Return (modWMSStock.SubEDI_WMSExpStockList(oReceive.Method, G_objService, sMTCustomerNo, "", oResult, objMTType))
                Case "WMS.ImpMateril"
                    bOK = modWMSStock.SubEDI_WMSImpMateril(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "B2C.ImpExpress"
                    bOK = modB2C.SubEDI_B2CImpExpress(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "Inner.WMSImpOBLIn"
                    ' The Inner standard imports get the whole request and the type object, yet
                    ' log the same way as the other receive branches.
                    bOK = modEDIInnerStd.SubInnerStd_WMSImpOBLIn(G_objService, oReceive, oResult, objMTType)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "Inner.TMSImpOBL"
                    bOK = modEDIInnerStd.SubInnerStd_TMSImpOBL(G_objService, oReceive, oResult, objMTType)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "Inner.TMS2WMSIn"
                    ' The Inner transfer branches return the handler result, and nothing is logged
                    ' in this method for them.
                    Return (modEDIInnerTrs.SubInner_TMS2WMSIn(G_objService, oReceive, oResult, objMTType))
                Case "Inner.WMS2TMS"
                    Return (modEDIInnerTrs.SubInner_WMS2TMS(G_objService, oReceive, oResult, objMTType))
                Case "WMS.ImpOBLIn"
                    bOK = modWMSIn.SubEDI_WMSImpOBLIn(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "WMS.ExpReceived"
                    Return (modWMSIn.SubEDI_WMSExpReceived(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "WMS.OrderImpPic"
                    ' This import handler is given EDIOpTypeIdx and Note directly, and this method
                    ' writes no log entry for it, in contrast to WMS.ImpOBLIn.
                    Return (modWMSIn.SubEDI_OrderImpPic(G_objService, oReceive.DataContent, oResult, objMTType.EDIOpTypeIdx, oReceive.Note))
                Case "WMS.ImpOBLOut"
                    bOK = modWMSOut.SubEDI_WMSImpOBLOut(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "WMS.ExpReleased"
                    Return (modWMSOut.SubEDI_WMSExpReleased(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "WMS.ImpOBLInOut"
                    bOK = modWMSOut.SubEDI_WMSImpOBLInOut(G_objService, oReceive.DataContent, oResult)
                    sResult = oResult.MakeResult(0)
                    Call objEDI.MakeEDIResult(objMTType.EDIOpTypeIdx, True, CInt(IIf(bOK, 1, 0)), oResult.ErrorMessage, oResult.MainID, -1, oResult.MainKey, oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (bOK)
                Case "WMS.OSImpReceived"
                    Return (modWMSOutSource.SubEDI_WMSOSImpReceived(G_objService, oReceive.DataContent, oResult, objMTType.EDIOpTypeIdx, oReceive.Note))
                Case "WMS.OSExpOBLIn"
                    Return (modWMSOutSource.SubEDI_WMSOSExpOBLIn(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))
                Case "WMS.OSImpReleased"
                    Return (modWMSOutSource.SubEDI_WMSOSImpReleased(G_objService, oReceive.DataContent, oResult, objMTType.EDIOpTypeIdx, oReceive.Note))
                Case "WMS.OSExpOBLOut"
                    Return (modWMSOutSource.SubEDI_WMSOSExpOBLOut(oReceive.Method, G_objService, sMTCustomerNo, CInt(G_objService.SB_MyVal(oReceive.KeyID)), oResult, objMTType))

                ' Reached only for methods that passed the SysEDIOpMTType lookup but have no
                ' branch here. ErrorCode keeps whatever the caller's object held.
                Case Else
                    oResult.OK = False
                    oResult.ErrorMessage = "方法类型错误"
                    sResult = oResult.MakeResult(0)
                    ' Unlike the handler branches, this entry uses conEDITypeError rather than the
                    ' loaded EDIOpTypeIdx.
                    Call objEDI.MakeEDIResult(conEDITypeError, True, 0, "Method=" & oReceive.Method & "未找到!", -1, -1, "", oReceive.DataContent, sResult, oReceive.Note, 0)
                    Return (False)
            End Select

        Catch ex As Exception
            ' The exception is written both to the debug log and as an error EDI entry, and the
            ' returned ErrorMessage carries the same text.
            G_objService.Sys_WriteDebug("EDIImportData", "EDI操作导入数据错误!" & ex.Message)
            Call objEDI.MakeEDIResult(conEDITypeError, True, 0, "EDI操作导入数据错误! Exception=" & ex.Message, -1, -1, "", oReceive.DataContent, "", oReceive.Note, 0)
            oResult.OK = False
            oResult.ErrorMessage = "EDI操作导入数据错误!" & ex.Message
            ' MainID is set to -1, the same value the error log entries use for their IDs.
            oResult.MainID = -1
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' EDI历史数据重新执行一次
    ''' </summary>
    ''' <returns>返回是否执行成功</returns>
    ''' <remarks></remarks>
    Public Function EDIExecHis(ByVal lMyEDIOpHisID As Integer, Optional ByVal strNewEDI As String = "") As Boolean
        ' The reply lands in a fresh EDIResult kept in oMyResult, so callers read the outcome
        ' through ErrorMessage.
        Dim myReceive As EDIReceive = New EDIReceive
        oMyResult = New EDIResult

        Dim mySql As String = "Select HisData,HisKey1,EDIOpMethod From SysEDIOpHis,SysEDIOpMain,SysEDIOpMTType"
        mySql &= " where SysEDIOpHis.EDIOpMainID=SysEDIOpMain.EDIOpMainID"
        ' The join goes from the history row to its main entry and then to the type via EDIType =
        ' EDIOpTypeIdx. It yields the stored payload, the stored key and the method name. The ID
        ' is numeric, so it is concatenated without quotes.
        mySql &= " And SysEDIOpMain.EDIType=SysEDIOpMTType.EDIOpTypeIdx And SysEDIOpHis.EDIOpHisID=" & lMyEDIOpHisID
        Dim oRS As ADODB.Recordset = G_objService.DB_ExecSelectSQL(mySql, False)

        ' A missing history row, or one whose main entry or type does not join, fails here without
        ' writing a log entry.
        If oRS.EOF() Then
            oMyResult.OK = False
            oMyResult.ErrorMessage = "对应Method数据未找到!"
            Return (False)
        End If

        Dim bChanged As Boolean = False
        ' An empty strNewEDI replays the stored payload as it is. A supplied payload counts as
        ' changed when it differs from the trimmed stored one. With ABC stored, passing ABC plus a
        ' trailing space sets bChanged, because only the stored side is trimmed.
        If strNewEDI.Length = 0 Then
            strNewEDI = G_objService.SB_MyTrim(oRS("HisData").Value)
        Else
            If strNewEDI <> G_objService.SB_MyTrim(oRS("HisData").Value) Then
                bChanged = True
            End If
        End If

        myReceive.Method = G_objService.SB_MyTrim(oRS("EDIOpMethod").Value)
        myReceive.KeyID = G_objService.SB_MyTrim(oRS("HisKey1").Value)
        ' The client number comes from a system setting rather than from the original sender. The
        ' carrier code looked up in EDIExecMethod is therefore the one for that configured
        ' account.
        myReceive.ClientNo = G_objService.DB_GetSystemValue(10217)
        myReceive.DataContent = strNewEDI

        ' The note marks the run as a replay and adds 更改报文内容 only when the payload was edited. It
        ' is passed with the log entries EDIExecMethod writes.
        myReceive.Note = "IP：(重新执行) " & IIf(bChanged, "更改报文内容", "")

        ' Goes through the full EDIExecMethod path again, so the method lookup, dispatch and
        ' logging calls run as they do for a live request.
        Return EDIExecMethod(myReceive, oMyResult)
    End Function

End Class
