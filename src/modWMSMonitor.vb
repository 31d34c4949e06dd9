Imports AWSysBase
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO

''' <summary>
''' Holds the query functions behind the warehouse inquiry calls. Each one takes the service object
''' for database access, fills the ByRef EDIResult and returns True only after setting OK to True.
''' The list functions parse a JSON parameter string, require a known OpenID, build one SQL text
''' from optional filters and serialize the result table. The detail functions take the OpenID and
''' bill ID as plain strings and write nested JSON by hand. SubGetWMSOrderPic takes only a bill ID
''' and does no OpenID check.
''' </summary>
Module modWMSMonitor
    ''' <summary>
    ''' Lists inbound order bills matching the optional filters in strEDI. It parses the JSON and
    ''' requires a known OpenID. It then reads each optional filter and appends one WHERE condition
    ''' per non-empty filter. Last, it reads page and pageSize, passes the full query result through
    ''' GetPagedTable and serializes what that returns into oResult.DataContent.
    ''' </summary>
    Public Function SubGetWMSInStock(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            ' DeserializeObject returns Object, and the implicit conversion to JObject succeeds
            ' only for a JSON object. A top-level array or scalar throws here, which ends in the
            ' Catch block with the generic data error message.
            Dim objJsonParam As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            ' Reached when the text deserializes to Nothing, for example the JSON literal null.
            ' MainKey is left as the caller set it.
            If objJsonParam Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            ' One token variable is reused for every key lookup below, so each lookup overwrites
            ' the previous token before it is tested.
            Dim objJToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            ' Each key is passed through SubMakeInKeyWord before the lookup. The property names a
            ' client must send are therefore whatever that function returns for "OpenID",
            ' "CustomerName" and the rest, not necessarily these literals.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            ' This is the OpenID gate: the value must match at least one MP_User row, or the call
            ' fails before any filter is read. The user row itself is not used further; only its
            ' existence matters.
            If objJToken IsNot Nothing Then
                strMyOpenID = objJToken.ToString()
                strSQL = "Select * From MP_User Where Openid='" & SqlEsc(strMyOpenID) & "'"
                tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                ' Zero rows means the OpenID is unknown. MainKey carries the rejected value back
                ' with the error.
                If tb.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                ' The OpenID key is absent, so strMyOpenID still holds its initial value when it
                ' is copied into MainKey. The message is the same one used for an unknown ID.
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            ' Each optional filter follows one pattern. A missing key leaves the variable at its
            ' initial value, which the matching If below treats as no filter. A present key is
            ' read through SB_MyTrim.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerName"))
            Dim strCustomerName As String = ""
            If objJToken IsNot Nothing Then
                strCustomerName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("WareHouse"))
            Dim strWareHouse As String = ""
            If objJToken IsNot Nothing Then
                strWareHouse = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            ' InStockStatus is compared as text in the Select Case below. The values "0", "1" and
            ' "10" select a status condition; any other text, such as "2" or a missing key, leaves
            ' bill status unfiltered.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("InStockStatus"))
            Dim strInStockStatus As String = ""
            If objJToken IsNot Nothing Then
                strInStockStatus = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("PoCode"))
            Dim strPoCode As String = ""
            If objJToken IsNot Nothing Then
                strPoCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerReferCode"))
            Dim strCustomerReferCode As String = ""
            If objJToken IsNot Nothing Then
                strCustomerReferCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CargoItemName"))
            Dim strCargoItemName As String = ""
            If objJToken IsNot Nothing Then
                strCargoItemName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CarCode"))
            Dim strCarCode As String = ""
            If objJToken IsNot Nothing Then
                strCarCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("InStartingDate"))
            Dim strStartDate As String = ""
            If objJToken IsNot Nothing Then
                strStartDate = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("InEndDate"))
            Dim strEndDate As String = ""
            If objJToken IsNot Nothing Then
                strEndDate = G_objService.SB_MyTrim(objJToken.ToString)
            End If

            ' Every table is reached through an inner join. A bill that lacks its customer, stock,
            ' quantity, sub-quantity, truck, warehouse object or customer object row is left out
            ' of the list entirely. Each fragment starts with vbCrLf, which keeps the appended
            ' words apart.
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select  "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OrderBillID,"
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderCustomer.InvoHead,"
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderCustomer.CustomerCode,"
            strSQL = strSQL & vbCrLf & vbTab & "DRCode,"
            strSQL = strSQL & vbCrLf & vbTab & "TruckCode,"
            ' Style 23 formats MakingDate as yyyy-mm-dd text, so the time part never reaches the
            ' JSON.
            strSQL = strSQL & vbCrLf & vbTab & "CONVERT(varchar(100),SvcOrderBill.MakingDate, 23) As MakingDate"
            strSQL = strSQL & vbCrLf & vbTab & ",OjbWH.CheckCode As WareHouseNameC"
            ' Builds one comma-separated list of the bill's pre-item cargo names. FOR XML PATH('')
            ' concatenates ",A,B" for names A and B, and GROUP BY makes each name appear once.
            ' STUFF(...,1,1,'') then removes the leading comma, giving "A,B". A bill with no
            ' pre-items gets NULL.
            strSQL = strSQL & vbCrLf & vbTab & ",STUFF((Select ','+InPreItemCargoName From  WMSInPreItem Where OrderBillID=SvcOrderBill.OrderBillID Group By InPreItemCargoName for xml path('')),1,1,'') As InPreItemCargoName"
            strSQL = strSQL & vbCrLf & vbTab & ",SvcOrderQuantity.QuantityCount"
            ' SvcOrderQuantity is joined a second time under the alias SvcSubQty through
            ' OrderSubQtyID. QuantityCount and SubQty therefore come from two different rows of
            ' the same table.
            strSQL = strSQL & vbCrLf & vbTab & ",SvcSubQty.QuantityCount As SubQty   "
            strSQL = strSQL & vbCrLf & "from   "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID  "
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderStock On  SvcOrderBill.OrderStockID = SvcOrderStock.OrderStockID   "
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderQuantity On  SvcOrderBill.OrderQuantityID = SvcOrderQuantity.OrderQuantityID  "
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderQuantity As SvcSubQty On SvcOrderBill.OrderSubQtyID=SvcSubQty.OrderQuantityID  "
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcTruckBill On SvcTruckBill.TruckBillID=SvcOrderBill.TruckBillID  "
            ' MTObject is joined twice as well. OjbWH supplies the CheckCode returned as
            ' WareHouseNameC, and OjbCustomer supplies the customer name used only by the
            ' CustomerName filter.
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join MTObject As OjbWH On SvcOrderStock.StockCompanyNo= OjbWH.ObjectNo  "
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join MTObject As OjbCustomer On SvcOrderCustomer.CustomerNo= OjbCustomer.ObjectNo  "
            strSQL = strSQL & vbCrLf & "where  "
            ' Inbound bills are selected by OBLInnerType 200; SubGetWMSOutStock builds the
            ' matching list for type 250.
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OBLInnerType=200"
            ' Example: "1" appends MBLCloseFlag=1 And OverFlag=0, and "10" requires both flags to
            ' be 1. No branch selects MBLCloseFlag=0 together with OverFlag=1.
            Select Case strInStockStatus
                Case "0"
                    strSQL = strSQL & vbCrLf & "And SvcOrderBill.MBLCloseFlag=0 And SvcOrderBill.OverFlag=0 "
                Case "1"
                    strSQL = strSQL & vbCrLf & "And SvcOrderBill.MBLCloseFlag=1 And SvcOrderBill.OverFlag=0 "
                Case "10"
                    strSQL = strSQL & vbCrLf & "And SvcOrderBill.MBLCloseFlag=1 And SvcOrderBill.OverFlag=1 "
            End Select
            ' Each text filter is a substring match, so "ABC" becomes LIKE '%ABC%'. SqlEsc only
            ' doubles quotes, so a % or _ in the input still acts as a LIKE wildcard.
            If strCustomerName <> "" Then
                strSQL = strSQL & vbCrLf & "And OjbCustomer.ObjectNameC like '%" & SqlEsc(strCustomerName) & "%'"
            End If
            ' The warehouse filter tests CheckCode, the same column returned as WareHouseNameC,
            ' not a warehouse name.
            If strWareHouse.Length > 0 Then
                strSQL = strSQL & vbCrLf & "And OjbWH.CheckCode like '%" & SqlEsc(strWareHouse) & "%'"
            End If
            ' PoCode is matched against CustomerCode and CustomerReferCode against InvoHead, even
            ' though the JSON keys differ from the column names.
            If strPoCode <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcOrderCustomer.CustomerCode like '%" & SqlEsc(strPoCode) & "%'"
            End If
            If strCustomerReferCode <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcOrderCustomer.InvoHead like '%" & SqlEsc(strCustomerReferCode) & "%'"
            End If
            If strCargoItemName <> "" Then
                ' The cargo list expression is repeated because a WHERE clause cannot refer to the
                ' SELECT alias. The match runs against the joined text, so "A,B" also matches a
                ' term spanning the comma. A bill with a NULL list drops out whenever this filter
                ' is set.
                strSQL = strSQL & vbCrLf & "And STUFF((Select ','+InPreItemCargoName From  WMSInPreItem Where OrderBillID=SvcOrderBill.OrderBillID Group By InPreItemCargoName for xml path('')),1,1,'') like '%" & SqlEsc(strCargoItemName) & "%'"
            End If
            If strCarCode <> "" Then
                strSQL = strSQL & vbCrLf & "And TruckCode like '%" & SqlEsc(strCarCode) & "%'"
            End If
            ' Both date bounds are inclusive and are compared with SvcOrderStock.StockDate, not
            ' with the MakingDate shown in the list. The text is passed as a quoted literal for
            ' SQL Server to convert.
            If strStartDate <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcOrderStock.StockDate >='" & SqlEsc(strStartDate) & "'"
            End If
            If strEndDate <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcOrderStock.StockDate <='" & SqlEsc(strEndDate) & "'"
            End If
            ' page and pageSize are read after the SQL is finished because they never enter the
            ' query. Their text goes through SB_MyVal, and a missing key leaves 0.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("page"))
            Dim page As Integer = 0
            If objJToken IsNot Nothing Then
                page = G_objService.SB_MyVal(objJToken.ToString)
            End If

            objJToken = objJsonParam.Item(SubMakeInKeyWord("pageSize"))
            Dim pageSize As Integer = 0
            If objJToken IsNot Nothing Then
                pageSize = G_objService.SB_MyVal(objJToken.ToString)
            End If
            ' The query has no TOP or ORDER BY, so the whole matching set is fetched and then
            ' handed to GetPagedTable with page and pageSize. Row order is whatever the database
            ' returns.
            tb = GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), page, pageSize)
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            ' Json.NET writes a DataTable as a JSON array with one object per row, keyed by column
            ' name, e.g. [{"OrderBillID":...,"InvoHead":...}].
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(tb)
            ' Every function here except SubGetWMSOrderPic sets MainID to 1 on success; the
            ' failure paths leave it unchanged.
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.WMSinStock数据异常！" & ex.Message
        End Try
        ' Reached only after the Catch block, because every path through the Try returns on its
        ' own.
        Return False
    End Function

    ''' <summary>
    ''' Returns one inbound bill with its inbound item lines as nested JSON. The OpenID and bill ID
    ''' arrive as separate strings, so no JSON is parsed and no filters apply.
    ''' </summary>
    Public Function SubGetWMSInStockItem(ByVal G_objService As SysServer, ByVal strMyOpenID As String, ByVal strOrderBillID As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            ' Applies the same OpenID gate as the list functions. There is no missing-key branch
            ' here; the value is looked up exactly as given.
            strSQL = "Select * From MP_User Where Openid='" & SqlEsc(strMyOpenID) & "'"
            tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If tb.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            ' The header query returns one bill of type 200 with its customer codes, making date,
            ' warehouse name and quantity. A bill ID belonging to another type yields no rows.
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select  "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderCustomer.CustomerCode  "
            strSQL = strSQL & vbCrLf & vbTab & ",SvcOrderCustomer.InvoHead"
            strSQL = strSQL & vbCrLf & vbTab & ",SvcOrderBill.MakingDate "
            strSQL = strSQL & vbCrLf & vbTab & ",MTObject.ObjectNameC"
            strSQL = strSQL & vbCrLf & vbTab & ",SvcOrderQuantity.QuantityCount "
            strSQL = strSQL & vbCrLf & "From "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill "
            strSQL = strSQL & vbCrLf & vbTab & "inner JOIN SvcOrderCustomer on SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID  "
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderQuantity On SvcOrderBill.OrderQuantityID = SvcOrderQuantity.OrderQuantityID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderStock On SvcOrderBill.OrderStockID = SvcOrderStock.OrderStockID"
            strSQL = strSQL & vbCrLf & vbTab & "inner JOIN MTObject on  SvcOrderStock.StockCompanyNo=MTObject.ObjectNo "
            strSQL = strSQL & vbCrLf & "Where"
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OBLInnerType=200"
            ' The bill ID is embedded as a quoted literal after SqlEsc doubles any quote in it.
            strSQL = strSQL & vbCrLf & vbTab & "And SvcOrderBill.OrderBillID='" & SqlEsc(strOrderBillID) & "'"
            tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' If the header query finds nothing, no field of oResult is set. Control drops to the
            ' final Return False, so the caller gets False with OK and ErrorMessage as they were.
            If tb.Rows.Count > 0 Then
                ' A JsonTextWriter over a StringWriter lets the header fields and the item array
                ' be nested in one object. The output has the shape
                ' {"CustomerCode":..,"InvoHead":..,"MakingDate":..,"ObjectNameC":..,"QuantityCount":..,"OrderItem":[{...},...]}.
                Dim sw As StringWriter = New StringWriter()
                Dim jwAdd As JsonTextWriter = New JsonTextWriter(sw)
                jwAdd.WriteStartObject()
                jwAdd.WritePropertyName("CustomerCode")
                ' Only the first header row is read; any further rows the joins return for the
                ' bill are ignored. Each value goes through SB_MyTrim before it is written.
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("CustomerCode")))
                jwAdd.WritePropertyName("InvoHead")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("InvoHead")))
                jwAdd.WritePropertyName("MakingDate")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("MakingDate")))
                jwAdd.WritePropertyName("ObjectNameC")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("ObjectNameC")))
                jwAdd.WritePropertyName("QuantityCount")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("QuantityCount")))
                ' The array is opened before the item query runs, so it is written even when no
                ' items exist, giving "OrderItem":[].
                jwAdd.WritePropertyName("OrderItem")
                jwAdd.WriteStartArray()
                Dim strItemSQL As String = ""
                Dim tbItem As DataTable = Nothing
                strItemSQL = ""
                ' The item query returns the bill's inbound item lines with their receipt's flow
                ' number, date, customer, invoice, quantity, car number and note. The
                ' Fun_WMSInMain* scalar functions are evaluated per row from the receipt's
                ' InMainID.
                strItemSQL = strItemSQL & vbCrLf & "Select "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInMain.InMainFlowNo,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInMain.InMainDate,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "ObjInCustomer.ObjectNameC,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInMain.InvoiceCode,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "dbo.[Fun_WMSInMainStyleNo](WMSInMain.InMainID) As 'StyleNo',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "[dbo].[Fun_WMSInMainMath1No](WMSInMain.InMainID) As 'Math1No',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "[dbo].[Fun_WMSInMainMath5No](WMSInMain.InMainID) As 'Math5No',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInMain.InMainQty,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "[dbo].[Fun_WMSInMainMath3No](WMSInMain.InMainID) As 'Math3No',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInMain.InMainCarNum,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "SvcOrderBill.DRCode,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInItem.InItemNote "
                strItemSQL = strItemSQL & vbCrLf & "From "
                ' The tables are listed with commas and joined in the WHERE clause. Plain equality
                ' acts as an inner join and *= as a left outer join.
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInItem,WMSInMain,MTObject As ObjInCustomer,MTObject As ObjVender,MTObject As ObjBuyAgent,SvcOrderbill "
                strItemSQL = strItemSQL & vbCrLf & "Where  "
                ' Because of the outer join, a receipt without a matching customer object still
                ' appears, with ObjectNameC returned as NULL.
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSInMain.InCustomerNo *= ObjInCustomer.ObjectNo "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "And WMSInMain.VenderNo *= ObjVender.ObjectNo "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "And WMSInMain.BuyAgentNo *= ObjBuyAgent.ObjectNo "
                ' These equality conditions tie each item line to its receipt and each receipt to
                ' the bill. The result holds one row per item line, so a receipt with three lines
                ' gives three array entries that repeat the receipt columns.
                strItemSQL = strItemSQL & vbCrLf & vbTab & "And WMSInItem.InMainID=WMSInMain.InMainID "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "And WMSInMain.OrderBillID=SvcOrderBill.OrderBillID"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "And SvcOrderBill.OrderBillID='" & SqlEsc(strOrderBillID) & "'"
                tbItem = G_objService.DB_ExecSelectSQLTable(strItemSQL, False)
                ' The guard only skips the loop when the table is empty; the array is closed below
                ' in either case.
                If tbItem.Rows.Count > 0 Then
                    ' The array keeps the row order returned by the query, which has no ORDER BY.
                    For i As Integer = 0 To tbItem.Rows.Count - 1
                        jwAdd.WriteStartObject()
                        jwAdd.WritePropertyName("InMainFlowNo")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("InMainFlowNo")))
                        jwAdd.WritePropertyName("InMainDate")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("InMainDate")))
                        jwAdd.WritePropertyName("ObjectNameC")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("ObjectNameC")))
                        jwAdd.WritePropertyName("InvoiceCode")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("InvoiceCode")))
                        jwAdd.WritePropertyName("StyleNo")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("StyleNo")))
                        jwAdd.WritePropertyName("Math1No")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("Math1No")))
                        jwAdd.WritePropertyName("Math5No")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("Math5No")))
                        jwAdd.WritePropertyName("InMainQty")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("InMainQty")))
                        jwAdd.WritePropertyName("Math3No")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("Math3No")))
                        jwAdd.WritePropertyName("InMainCarNum")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("InMainCarNum")))
                        jwAdd.WritePropertyName("DRCode")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("DRCode")))
                        jwAdd.WritePropertyName("InItemNote")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("InItemNote")))
                        jwAdd.WriteEndObject()
                    Next
                End If
                ' Ends the item array and then the bill object, matching the order in which they
                ' were opened.
                jwAdd.WriteEndArray()
                jwAdd.WriteEndObject()
                ' Flush pushes any buffered output into the StringWriter before its text is read
                ' below.
                jwAdd.Flush()
                oResult.OK = True
                oResult.MainKey = strMyOpenID
                ' The finished JSON text is taken from the StringWriter's buffer.
                oResult.DataContent = sw.GetStringBuilder().ToString()
                oResult.MainID = 1
                Return True
            End If
        Catch ex As Exception
            ' An exception during the queries or while writing ends here, and any partly written
            ' JSON is discarded.
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.WMSInStockItem数据异常！" & ex.Message
        End Try
        ' Reached both after the Catch block and when the header query found no bill.
        Return False
    End Function

    ''' <summary>
    ''' Lists outbound order bills, following the flow of SubGetWMSInStock. It selects OBLInnerType
    ''' 250, uses the out-stock keys for status and dates, returns OrderBillCode instead of the
    ''' customer codes, and builds the cargo list from WMSOutPreItem.
    ''' </summary>
    Public Function SubGetWMSOutStock(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            Dim objJsonParam As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            If objJsonParam Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim objJToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            If objJToken IsNot Nothing Then
                strMyOpenID = objJToken.ToString()
                strSQL = "Select * From MP_User Where Openid='" & SqlEsc(strMyOpenID) & "'"
                tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If tb.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                ' Missing-key handling is the same as in the inbound list: MainKey receives the
                ' variable's initial value.
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerName"))
            Dim strCustomerName As String = ""
            If objJToken IsNot Nothing Then
                strCustomerName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("WareHouse"))
            Dim strWareHouse As String = ""
            If objJToken IsNot Nothing Then
                strWareHouse = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            ' OutStockStatus uses the same mapping as the inbound status: "0", "1" and "10" add a
            ' flag condition, and any other value adds none.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OutStockStatus"))
            Dim strOutStockStatus As String = ""
            If objJToken IsNot Nothing Then
                strOutStockStatus = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            ' No PoCode key is read for this list, unlike the inbound one.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CargoItemName"))
            Dim strCargoItemName As String = ""
            If objJToken IsNot Nothing Then
                strCargoItemName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerReferCode"))
            Dim strCustomerReferCode As String = ""
            If objJToken IsNot Nothing Then
                strCustomerReferCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CarCode"))
            Dim strCarCode As String = ""
            If objJToken IsNot Nothing Then
                strCarCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OutStartingDate"))
            Dim strStartDate As String = ""
            If objJToken IsNot Nothing Then
                strStartDate = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OutEndDate"))
            Dim strEndDate As String = ""
            If objJToken IsNot Nothing Then
                strEndDate = G_objService.SB_MyTrim(objJToken.ToString)
            End If

            ' As in the inbound list, every join is an inner join, so a bill missing any linked
            ' row does not appear.
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OrderBillID,"
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OrderBillCode,"
            strSQL = strSQL & vbCrLf & vbTab & "SvcTruckBill.TruckCode,"
            strSQL = strSQL & vbCrLf & vbTab & "CONVERT(varchar(100),SvcOrderBill.MakingDate, 23) As MakingDate,"
            strSQL = strSQL & vbCrLf & vbTab & "OjbWH.CheckCode As WareHouseNameC"
            ' Uses the same STUFF and FOR XML PATH construction over WMSOutPreItem: distinct names
            ' joined by commas, NULL when the bill has no pre-items.
            strSQL = strSQL & vbCrLf & vbTab & ",STUFF((Select ','+OutPreItemCargoName From  WMSOutPreItem Where OrderBillID=SvcOrderBill.OrderBillID Group By OutPreItemCargoName for xml path('')),1,1,'') As OutPreItemCargoName"
            strSQL = strSQL & vbCrLf & vbTab & ",SvcOrderQuantity.QuantityCount"
            strSQL = strSQL & vbCrLf & vbTab & ",SvcSubQty.QuantityCount As SubQty "
            strSQL = strSQL & vbCrLf & " From "
            strSQL = strSQL & vbCrLf & vbTab & " SvcOrderBill Inner Join SvcOrderCustomer On SvcOrderBill.OrderCustomerID = SvcOrderCustomer.OrderCustomerID "
            strSQL = strSQL & vbCrLf & vbTab & " Inner Join SvcOrderStock On  SvcOrderBill.OrderStockID = SvcOrderStock.OrderStockID "
            ' The truck bill is inner-joined, so an outbound bill without a truck bill row is
            ' excluded. TruckCode is selected through this join.
            strSQL = strSQL & vbCrLf & vbTab & " Inner Join SvcTruckBill On SvcOrderBill.TruckBillID=SvcTruckBill.TruckBillID "
            strSQL = strSQL & vbCrLf & vbTab & " Inner Join SvcOrderQuantity On  SvcOrderBill.OrderQuantityID = SvcOrderQuantity.OrderQuantityID "
            strSQL = strSQL & vbCrLf & vbTab & " Inner Join SvcOrderQuantity As SvcSubQty On SvcOrderBill.OrderSubQtyID=SvcSubQty.OrderQuantityID "
            strSQL = strSQL & vbCrLf & vbTab & " Inner Join MTObject As OjbWH On SvcOrderStock.StockCompanyNo= OjbWH.ObjectNo "
            strSQL = strSQL & vbCrLf & vbTab & " Inner Join MTObject As OjbCustomer On SvcOrderCustomer.CustomerNo= OjbCustomer.ObjectNo "
            strSQL = strSQL & vbCrLf & " Where "
            ' Outbound bills are selected by OBLInnerType 250, against 200 in SubGetWMSInStock.
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OBLInnerType=250 "
            Select Case strOutStockStatus
                Case "0"
                    strSQL = strSQL & vbCrLf & "And SvcOrderBill.MBLCloseFlag=0 And SvcOrderBill.OverFlag=0 "
                Case "1"
                    strSQL = strSQL & vbCrLf & "And SvcOrderBill.MBLCloseFlag=1 And SvcOrderBill.OverFlag=0 "
                Case "10"
                    strSQL = strSQL & vbCrLf & "And SvcOrderBill.MBLCloseFlag=1 And SvcOrderBill.OverFlag=1 "
            End Select
            If strCustomerName <> "" Then
                strSQL = strSQL & vbCrLf & "And OjbCustomer.ObjectNameC like '%" & SqlEsc(strCustomerName) & "%'"
            End If
            If strWareHouse.Length > 0 Then
                strSQL = strSQL & vbCrLf & "And OjbWH.CheckCode like '%" & SqlEsc(strWareHouse) & "%'"
            End If
            ' CustomerReferCode is matched against InvoHead, although InvoHead is not among the
            ' columns this list returns.
            If strCustomerReferCode <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcOrderCustomer.InvoHead like '%" & SqlEsc(strCustomerReferCode) & "%'"
            End If
            If strCargoItemName <> "" Then
                ' The cargo list expression is repeated because WHERE cannot use the alias. A bill
                ' with no pre-items drops out when this filter is set.
                strSQL = strSQL & vbCrLf & "And STUFF((Select ','+OutPreItemCargoName From  WMSOutPreItem Where OrderBillID=SvcOrderBill.OrderBillID Group By OutPreItemCargoName for xml path('')),1,1,'') like '%" & SqlEsc(strCargoItemName) & "%'"
            End If
            If strCarCode <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcTruckBill.TruckCode like '%" & SqlEsc(strCarCode) & "%'"
            End If
            ' Both date bounds are inclusive and are compared with SvcOrderStock.StockDate.
            If strStartDate <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcOrderStock.StockDate >='" & SqlEsc(strStartDate) & "'"
            End If
            If strEndDate <> "" Then
                strSQL = strSQL & vbCrLf & "And SvcOrderStock.StockDate <='" & SqlEsc(strEndDate) & "'"
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("page"))
            Dim page As Integer = 0
            If objJToken IsNot Nothing Then
                page = G_objService.SB_MyVal(objJToken.ToString)
            End If

            objJToken = objJsonParam.Item(SubMakeInKeyWord("pageSize"))
            Dim pageSize As Integer = 0
            If objJToken IsNot Nothing Then
                pageSize = G_objService.SB_MyVal(objJToken.ToString)
            End If
            ' The whole result is fetched first and then passed to GetPagedTable, as in the
            ' inbound list.
            tb = GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), page, pageSize)
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(tb)
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.WMSinStock数据异常！" & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns one outbound bill with its outbound pre-mains as nested JSON. It follows the writer
    ''' pattern of SubGetWMSInStockItem, but its items come from WMSOutPreMain and are ordered by
    ''' flow number.
    ''' </summary>
    Public Function SubGetWMSOutStockItem(ByVal G_objService As SysServer, ByVal strMyOpenID As String, ByVal strOrderBillID As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            ' Applies the same OpenID gate as SubGetWMSInStockItem, with the value used as given.
            strSQL = "Select * From MP_User Where Openid='" & SqlEsc(strMyOpenID) & "'"
            tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If tb.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            ' The header query returns the bill code, truck code, making date, warehouse name and
            ' quantity of one type 250 bill. The inner join to SvcTruckBill means a bill without a
            ' truck bill yields no header.
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select  "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OrderBillCode  "
            strSQL = strSQL & vbCrLf & vbTab & ",SvcTruckBill.TruckCode"
            strSQL = strSQL & vbCrLf & vbTab & ",SvcOrderBill.MakingDate "
            strSQL = strSQL & vbCrLf & vbTab & ",MTObject.ObjectNameC"
            strSQL = strSQL & vbCrLf & vbTab & ",SvcOrderQuantity.QuantityCount "
            strSQL = strSQL & vbCrLf & "From "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill "
            strSQL = strSQL & vbCrLf & vbTab & "inner JOIN SvcOrderCustomer on SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID  "
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderQuantity On SvcOrderBill.OrderQuantityID = SvcOrderQuantity.OrderQuantityID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderStock On SvcOrderBill.OrderStockID = SvcOrderStock.OrderStockID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcTruckBill On SvcOrderBill.TruckBillID=SvcTruckBill.TruckBillID "
            strSQL = strSQL & vbCrLf & vbTab & "inner JOIN MTObject on  SvcOrderStock.StockCompanyNo=MTObject.ObjectNo "
            strSQL = strSQL & vbCrLf & "Where"
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OBLInnerType=250"
            strSQL = strSQL & vbCrLf & vbTab & "And SvcOrderBill.OrderBillID='" & SqlEsc(strOrderBillID) & "'"
            tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' If no header row is found, oResult stays untouched and the function ends with Return
            ' False.
            If tb.Rows.Count > 0 Then
                Dim sw As StringWriter = New StringWriter()
                Dim jwAdd As JsonTextWriter = New JsonTextWriter(sw)
                jwAdd.WriteStartObject()
                jwAdd.WritePropertyName("OrderBillCode")
                ' Only row 0 is read, and each value passes through SB_MyTrim.
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("OrderBillCode")))
                jwAdd.WritePropertyName("TruckCode")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("TruckCode")))
                jwAdd.WritePropertyName("MakingDate")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("MakingDate")))
                jwAdd.WritePropertyName("ObjectNameC")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("ObjectNameC")))
                jwAdd.WritePropertyName("QuantityCount")
                jwAdd.WriteValue(G_objService.SB_MyTrim(tb.Rows(0).Item("QuantityCount")))

                ' The array is opened before the item query, so an empty result still gives
                ' "OrderItem":[].
                jwAdd.WritePropertyName("OrderItem")
                jwAdd.WriteStartArray()

                Dim strItemSQL As String = ""
                Dim tbItem As DataTable = Nothing
                strItemSQL = ""
                ' The item query reads the bill's pre-main rows with their customer name,
                ' transport code, the Fun_WMSOutMain* values, quantity, car data, fee pay type,
                ' date, agent name, address and note.
                strItemSQL = strItemSQL & vbCrLf & "Select "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.PreConfirmFlag,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "ObjPreCustomer.ObjectNameC,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.TransportCode,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "[dbo].[Fun_WMSOutMainStyleNo](WMSOutPreMain.OutPreMainID) As 'StyleNo',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "[dbo].[Fun_WMSOutMainMath1No](WMSOutPreMain.OutPreMainID) As 'Math1No',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "[dbo].[Fun_WMSOutMainMath5No](WMSOutPreMain.OutPreMainID) As 'Math5No',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.OutPreMainQuantity,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "[dbo].[Fun_WMSOutMainMath3No](WMSOutPreMain.OutPreMainID) As 'Math3No',"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.OutPreMainCarNum,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.OutFeePayType,"
                ' SysConst supplies the car type text. Language0 is taken from the row whose
                ' ConstValue equals OutPreMainCarType under the fixed ConvertIdx in the WHERE
                ' clause, and is returned as OutPreMainCarType.
                strItemSQL = strItemSQL & vbCrLf & vbTab & "SysConst.Language0 As 'OutPreMainCarType', "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.OutPreMainDate,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.BuyAgentName,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.PreSendAddr,"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.OutPreMainNote "
                strItemSQL = strItemSQL & vbCrLf & "From "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain,MTObject As ObjPreCustomer,MTObject As ObjPreBuyer,MTObject As ObjPreBuyAgent,WMSOutMain,MTObject As ObjPreWH ,SysConst"
                strItemSQL = strItemSQL & vbCrLf & "Where  "
                ' The *= conditions are left outer joins. A pre-main whose customer, buyer, agent,
                ' warehouse or out main is missing still appears, with NULL for the missing side.
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.PreOutCustomerNo *= ObjPreCustomer.ObjectNo And "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.PreBuyerNo *= ObjPreBuyer.ObjectNo And "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.BuyAgentNo *= ObjPreBuyAgent.ObjectNo And "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.WareHouseNo *= ObjPreWH.ObjectNo And "
                strItemSQL = strItemSQL & vbCrLf & vbTab & "WMSOutPreMain.OutMainID*=WMSOutMain.OutMainID "
                ' The SysConst condition is plain equality, so it acts as an inner join. A
                ' pre-main whose car type has no matching constant under that index is left out of
                ' the array.
                strItemSQL = strItemSQL & vbCrLf & vbTab & "And WMSOutPreMain.OutPreMainCarType=SysConst.ConstValue And SysConst.ConvertIdx=900113"
                strItemSQL = strItemSQL & vbCrLf & vbTab & "And WMSOutPreMain.OrderBillID='" & SqlEsc(strOrderBillID) & "'"
                ' The sort on OutPreMainFlowNo sets the order of the OrderItem array.
                strItemSQL = strItemSQL & vbCrLf & "Order By OutPreMainFlowNo"
                tbItem = G_objService.DB_ExecSelectSQLTable(strItemSQL, False)
                ' When the table is empty the loop is skipped, and the array below closes empty.
                If tbItem.Rows.Count > 0 Then
                    For i As Integer = 0 To tbItem.Rows.Count - 1
                        jwAdd.WriteStartObject()
                        jwAdd.WritePropertyName("PreConfirmFlag")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("PreConfirmFlag")))
                        jwAdd.WritePropertyName("ObjectNameC")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("ObjectNameC")))
                        jwAdd.WritePropertyName("TransportCode")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("TransportCode")))
                        jwAdd.WritePropertyName("StyleNo")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("StyleNo")))
                        jwAdd.WritePropertyName("Math1No")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("Math1No")))
                        jwAdd.WritePropertyName("Math5No")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("Math5No")))
                        jwAdd.WritePropertyName("OutPreMainQuantity")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("OutPreMainQuantity")))
                        jwAdd.WritePropertyName("Math3No")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("Math3No")))
                        jwAdd.WritePropertyName("OutPreMainCarNum")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("OutPreMainCarNum")))
                        jwAdd.WritePropertyName("OutFeePayType")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("OutFeePayType")))
                        jwAdd.WritePropertyName("OutPreMainCarType")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("OutPreMainCarType")))
                        jwAdd.WritePropertyName("OutPreMainDate")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("OutPreMainDate")))
                        jwAdd.WritePropertyName("BuyAgentName")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("BuyAgentName")))
                        jwAdd.WritePropertyName("PreSendAddr")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("PreSendAddr")))
                        jwAdd.WritePropertyName("OutPreMainNote")
                        jwAdd.WriteValue(G_objService.SB_MyTrim(tbItem.Rows(i).Item("OutPreMainNote")))
                        jwAdd.WriteEndObject()
                    Next
                End If
                jwAdd.WriteEndArray()
                jwAdd.WriteEndObject()
                ' Flush makes the StringWriter hold the complete text before it is read.
                jwAdd.Flush()
                oResult.OK = True
                oResult.MainKey = strMyOpenID
                oResult.DataContent = sw.GetStringBuilder().ToString()
                oResult.MainID = 1
                Return True
            End If
        Catch ex As Exception
            ' An exception in either query or while writing ends here, and the partial JSON is
            ' dropped.
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.WMSOutStockItem数据异常！" & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lists remaining stock from confirmed inbound pallet details, one row per combination of the
    ''' grouped receipt, item, customer, warehouse and package attributes. It applies optional
    ''' filters for customer, warehouse name, PoCode, invoice and cargo name. The query result is
    ''' then passed through GetPagedTable and serialized like the other lists.
    ''' </summary>
    Public Function SubGetWMSStockOrder(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            Dim objJsonParam As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            If objJsonParam Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim objJToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            If objJToken IsNot Nothing Then
                strMyOpenID = objJToken.ToString()
                strSQL = "Select * From MP_User Where Openid='" & SqlEsc(strMyOpenID) & "'"
                tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If tb.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            ' This list reads no status or date keys; only the five text filters below narrow it.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerName"))
            Dim strCustomerName As String = ""
            If objJToken IsNot Nothing Then
                strCustomerName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("WareHouse"))
            Dim strWareHouse As String = ""
            If objJToken IsNot Nothing Then
                strWareHouse = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("PoCode"))
            Dim strPoCode As String = ""
            If objJToken IsNot Nothing Then
                strPoCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerReferCode"))
            Dim strCustomerReferCode As String = ""
            If objJToken IsNot Nothing Then
                strCustomerReferCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CargoItemName"))
            Dim strCargoItemName As String = ""
            If objJToken IsNot Nothing Then
                strCargoItemName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            ' Each output row sums quantities over all pallet details that fall into its group.
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InMainID,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemMatch4No,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.InvoiceCode,"
            strSQL = strSQL & vbCrLf & vbTab & "ObjInCustomer.ObjectNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "OBJINWH.CheckCode,"
            strSQL = strSQL & vbCrLf & vbTab & "InCgoItem.MaterialNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemMatch1No,"
            strSQL = strSQL & vbCrLf & vbTab & "InItemMatch5No.CountryNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemMatch3No,"
            strSQL = strSQL & vbCrLf & vbTab & "InItemPackageNo.PackageNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InQtyPerPackage,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.InMainDate,"
            ' StockQty takes each unfrozen detail's remaining quantity (PalletInCount minus
            ' OutPcsQty), divides it by InQtyPerPackage, rounds up and sums the results. Frozen
            ' details count 0. Example: 100 remaining at 20 per package gives 5, and a quotient of
            ' 5.25 gives 6.
            strSQL = strSQL & vbCrLf & vbTab & "SUM(CASE WHEN FreezeFlag=0 THEN CEILING((PalletInCount-WMSPalletDtl.OutPcsQty)/WMSInItem.InQtyPerPackage) ELSE 0 END) As 'StockQty',"
            ' Stockweight is the same remaining quantity without division, again counting only
            ' details with FreezeFlag 0.
            strSQL = strSQL & vbCrLf & vbTab & "SUM(CASE WHEN FreezeFlag=0 THEN (PalletInCount-WMSPalletDtl.OutPcsQty) ELSE 0 END) As 'Stockweight',"
            ' Worked example for one detail with PalletInCount 100, AllocateQty 60, OutPcsQty 40
            ' and 20 per package: Stockweight is 60, StockQty 3 and BeOutQty 60-40=20. BeOutQty
            ' and the two fields below also count frozen details.
            strSQL = strSQL & vbCrLf & vbTab & "SUM(AllocateQty-WMSPalletDtl.OutPcsQty) As 'BeOutQty',"
            ' For the same detail, EquippedWeight is 100-60=40 and EquippedQty is
            ' CEILING(40/20)=2.
            strSQL = strSQL & vbCrLf & vbTab & "SUM(PalletInCount-AllocateQty) As 'EquippedWeight',"
            strSQL = strSQL & vbCrLf & vbTab & "SUM(CEILING((PalletInCount-AllocateQty)/WMSInItem.InQtyPerPackage)) As 'EquippedQty',"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemNote,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemColor,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemMatch1Type "
            strSQL = strSQL & vbCrLf & "From "
            ' The FROM list mixes comma joins. In the WHERE clause, plain equality acts as an
            ' inner join and *= as a left outer join.
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem,WMSInMain,MTObject As ObjInCustomer,MTMaterial As InCgoItem,MTObject As ObjInWH,MTLocation As WMSLNo,WMSPalletDtl,WMSPallet,MTMaterial,SvcOrderBill,SVCORDERCUSTOMER,TsMatStock,SvcOrderCustom,MTMatType As MatType,MTCountry As InItemMatch5No,MTPackage As InItemPackageNo,MTSection as SectionNo " & vbTab
            strSQL = strSQL & vbCrLf & "Where  "
            ' The customer and warehouse objects use plain equality, so a receipt whose customer
            ' or warehouse object is missing is excluded.
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.InCustomerNo = ObjInCustomer.ObjectNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemCargoNo *= InCgoItem.MaterialNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.WareHouseNo = ObjInWH.ObjectNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemCargoNo *= InCgoItem.MaterialNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSPallet.LocationNo *= WMSLNo.LocationNo  and  "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemCargoNo*=TsMatStock.MaterialNo and  "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.WareHouseNo*=TsMatStock.WareHouseNo  And "
            strSQL = strSQL & vbCrLf & vbTab & "MTMaterial.FatherNo *= MatType.MatTypeNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemMatch5No *= InItemMatch5No.CountryNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.PackageNo *= InItemPackageNo.PackageNo And "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.SectionNo *= SectionNo.SectionNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InMainID=WMSInMain.InMainID And  "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemID=WMSPalletDtl.InItemID And "
            ' Only confirmed receipts (ConfirmFlag 1) of WMSInnerType 10 are counted.
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.ConfirmFlag=1 and WMSInMain.WMSInnerType = 10 And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSPallet.PalletID=WMSPalletDtl.PalletID And "
            ' Only pallet details with remaining quantity above zero are summed. A fully shipped
            ' detail therefore adds nothing, not even to BeOutQty or EquippedWeight.
            strSQL = strSQL & vbCrLf & vbTab & "(PALLETINCOUNT-WMSPALLETDTL.OUTPCSQTY)>0 and "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID and "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.OrderBillID=SvcOrderBill.OrderBillID and "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemCargoNo = Mtmaterial.MaterialNo and "
            ' The bill must have both its SvcOrderCustomer and SvcOrderCustom rows, or its stock
            ' does not appear.
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderBill.OrderCustomID=SvcOrderCustom.OrderCustomID"
            If strCustomerName <> "" Then
                strSQL = strSQL & vbCrLf & "And ObjInCustomer.ObjectNameC like '%" & SqlEsc(strCustomerName) & "%'"
            End If
            ' The warehouse filter here matches ObjInWH.ObjectNameC while the list returns
            ' CheckCode. SubGetWMSInStock filters on CheckCode instead.
            If strWareHouse.Length > 0 Then
                strSQL = strSQL & vbCrLf & "And ObjInWH.ObjectNameC like '%" & SqlEsc(strWareHouse) & "%'"
            End If
            If strPoCode <> "" Then
                ' PoCode is matched against the receipt's CustomerCode, not against the order
                ' header as in the inbound order list.
                strSQL = strSQL & vbCrLf & "And WMSInMain.CustomerCode like '%" & SqlEsc(strPoCode) & "%'"
            End If
            If strCustomerReferCode <> "" Then
                strSQL = strSQL & vbCrLf & "And WMSInMain.InvoiceCode like '%" & SqlEsc(strCustomerReferCode) & "%'"
            End If
            If strCargoItemName <> "" Then
                ' The cargo filter matches the InItemCargoName stored on the item line, while the
                ' list shows MaterialNameC from MTMaterial.
                strSQL = strSQL & vbCrLf & "And WMSInItem.InItemCargoName like '%" & SqlEsc(strCargoItemName) & "%'"
            End If
            ' Besides the selected plain columns, the grouping includes ObjInWH.ObjectNameC,
            ' WMSInItem.PackageName, SvcOrderBill.SubOrderBillCode and
            ' SvcOrderCustom.DocGetContactor. Sums are split by these columns too, even though
            ' they are not returned.
            strSQL = strSQL & vbCrLf & "Group By "
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InMainID,WMSInItem.InItemMatch4No,WMSInMain.InvoiceCode,ObjInCustomer.ObjectNameC,ObjInWH.ObjectNameC,ObjInWH.CheckCode,InCgoItem.MaterialNameC,WMSInItem.InItemMatch1No,InItemMatch5No.CountryNameC,WMSInItem.InItemMatch3No,InItemPackageNo.PackageNameC,WMSInItem.InQtyPerPackage,WMSInItem.PackageName,WMSInMain.InMainDate,WMSInItem.InItemNote,WMSInItem.InItemColor,SvcOrderBill.SubOrderBillCode,SvcOrderCustom.DocGetContactor,WMSInItem.InItemMatch1Type"
            objJToken = objJsonParam.Item(SubMakeInKeyWord("page"))
            Dim page As Integer = 0
            If objJToken IsNot Nothing Then
                page = G_objService.SB_MyVal(objJToken.ToString)
            End If

            objJToken = objJsonParam.Item(SubMakeInKeyWord("pageSize"))
            Dim pageSize As Integer = 0
            If objJToken IsNot Nothing Then
                pageSize = G_objService.SB_MyVal(objJToken.ToString)
            End If
            ' The full grouped result is fetched, then passed to GetPagedTable with page and
            ' pageSize.
            tb = GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), page, pageSize)
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(tb)
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.WMSStockOrder数据异常！" & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns stock totals grouped by warehouse code, style number, Match3No, customer, material
    ''' name, package name and quantity per package. It reads the same confirmed inbound pallet
    ''' details as SubGetWMSStockOrder, but uses explicit joins and has no BeOutQty or EquippedQty.
    ''' </summary>
    Public Function SubGetWMSStockWarehouse(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            Dim objJsonParam As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            If objJsonParam Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim objJToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            If objJToken IsNot Nothing Then
                strMyOpenID = objJToken.ToString()
                strSQL = "Select * From MP_User Where Openid='" & SqlEsc(strMyOpenID) & "'"
                tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If tb.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerName"))
            Dim strCustomerName As String = ""
            If objJToken IsNot Nothing Then
                strCustomerName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("WareHouse"))
            Dim strWareHouse As String = ""
            If objJToken IsNot Nothing Then
                strWareHouse = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("PoCode"))
            Dim strPoCode As String = ""
            If objJToken IsNot Nothing Then
                strPoCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CustomerReferCode"))
            Dim strCustomerReferCode As String = ""
            If objJToken IsNot Nothing Then
                strCustomerReferCode = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CargoItemName"))
            Dim strCargoItemName As String = ""
            If objJToken IsNot Nothing Then
                strCargoItemName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select  "
            strSQL = strSQL & vbCrLf & vbTab & "ObjInWH.CheckCode,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemStyleNo,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemMatch3No,"
            strSQL = strSQL & vbCrLf & vbTab & "ObjInCustomer.ObjectNameC,"
            ' StockQty and StockWeight follow the same rule as in SubGetWMSStockOrder: remaining
            ' quantity of unfrozen details, with the per-package count rounded up. EquippedWeight
            ' sums PalletInCount minus AllocateQty over all details in the group.
            strSQL = strSQL & vbCrLf & vbTab & "SUM(CASE WHEN FreezeFlag=0 THEN CEILING((PalletInCount-WMSPalletDtl.OutPcsQty)/WMSInItem.InQtyPerPackage) ELSE 0 END) As 'StockQty',"
            strSQL = strSQL & vbCrLf & vbTab & "SUM(CASE WHEN FreezeFlag=0 THEN (PalletInCount-WMSPalletDtl.OutPcsQty) ELSE 0 END) As 'StockWeight',"
            strSQL = strSQL & vbCrLf & vbTab & "SUM(PalletInCount-AllocateQty)  As 'EquippedWeight',"
            strSQL = strSQL & vbCrLf & vbTab & "InCgoItem.MaterialNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "InItemPackageNo.PackageNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InQtyPerPackage "
            strSQL = strSQL & vbCrLf & "From "
            ' The inner joins require the detail's item, pallet, receipt, material, bill, bill
            ' customer and bill custom rows; if any one is missing, the detail is dropped.
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join WMSPalletDtl ON WMSInItem.InItemID=WMSPalletDtl.InItemID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join WMSInMain ON WMSInItem.InMainID=WMSInMain.InMainID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join MTMaterial ON WMSInItem.InItemCargoNo=MTMaterial.MaterialNo"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join WMSPALLET ON WMSPALLET.PALLETID=WMSPalletDtl.PalletID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderBill ON WMSInMain.OrderBillID=SvcOrderBill.OrderBillID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderCustomer ON SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID"
            strSQL = strSQL & vbCrLf & vbTab & "Inner Join SvcOrderCustom ON SvcOrderBill.OrderCustomID=SvcOrderCustom.OrderCustomID"
            ' The left joins keep a detail whose warehouse, customer, package or material lookup
            ' is missing. The name column then comes back NULL, and such details group together
            ' under NULL.
            strSQL = strSQL & vbCrLf & vbTab & "Left Join MTObject AS ObjInWH ON WMSInMain.WareHouseNo=ObjInWH.ObjectNo"
            strSQL = strSQL & vbCrLf & vbTab & "Left Join MTObject AS ObjInCustomer ON WMSInMain.InCustomerNo=ObjInCustomer.ObjectNo"
            strSQL = strSQL & vbCrLf & vbTab & "Left Join MTPackage AS InItemPackageNo ON WMSInItem.PackageNo=InItemPackageNo.PackageNo"
            strSQL = strSQL & vbCrLf & vbTab & "Left Join MTMaterial AS InCgoItem ON WMSInItem.InItemCargoNo=InCgoItem.MaterialNo "
            strSQL = strSQL & vbCrLf & "Where  "
            ' The same restrictions as SubGetWMSStockOrder apply: inner type 10, confirmed
            ' receipts and details with quantity still remaining.
            strSQL = strSQL & vbCrLf & vbTab & "WMSInMain.WMSInnerType=10 "
            strSQL = strSQL & vbCrLf & vbTab & "AND WMSInMain.ConfirmFlag=1 "
            strSQL = strSQL & vbCrLf & vbTab & "AND (PalletInCount-WMSPalletDtl.OutPcsQty)>0 "
            If strCustomerName <> "" Then
                strSQL = strSQL & vbCrLf & "And ObjInCustomer.ObjectNameC like '%" & SqlEsc(strCustomerName) & "%'"
            End If
            ' Because the join is a left join, a detail without a warehouse object has a NULL name
            ' and drops out once this filter is set. The customer filter above behaves the same
            ' way.
            If strWareHouse.Length > 0 Then
                strSQL = strSQL & vbCrLf & "And ObjInWH.ObjectNameC  like '%" & SqlEsc(strWareHouse) & "%'"
            End If
            If strPoCode <> "" Then
                strSQL = strSQL & vbCrLf & "And WMSInMain.CustomerCode like '%" & SqlEsc(strPoCode) & "%'"
            End If
            If strCustomerReferCode <> "" Then
                strSQL = strSQL & vbCrLf & "And WMSInMain.InvoiceCode like '%" & SqlEsc(strCustomerReferCode) & "%'"
            End If
            If strCargoItemName <> "" Then
                strSQL = strSQL & vbCrLf & "And WMSInItem.InItemCargoName like '%" & SqlEsc(strCargoItemName) & "%'"
            End If
            ' The grouping columns match the non-aggregated select list exactly, so each output
            ' row is one distinct combination of them.
            strSQL = strSQL & vbCrLf & "Group By ObjInWH.CheckCode,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemStyleNo,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InItemMatch3No,"
            strSQL = strSQL & vbCrLf & vbTab & "ObjInCustomer.ObjectNameC, "
            strSQL = strSQL & vbCrLf & vbTab & "InCgoItem.MaterialNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "InItemPackageNo.PackageNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSInItem.InQtyPerPackage "

            ' page and pageSize are read only after the SQL is complete; they do not change the
            ' query.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("page"))
            Dim page As Integer = 0
            If objJToken IsNot Nothing Then
                page = G_objService.SB_MyVal(objJToken.ToString)
            End If

            objJToken = objJsonParam.Item(SubMakeInKeyWord("pageSize"))
            Dim pageSize As Integer = 0
            If objJToken IsNot Nothing Then
                pageSize = G_objService.SB_MyVal(objJToken.ToString)
            End If
            tb = GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), page, pageSize)
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(tb)
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.WMSStockOrder数据异常！" & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lists WMSOPOutSale records with their source and target customers, source warehouse, date
    ''' and check flag. It returns one row per outbound pre-item of the linked pre-main. Optional
    ''' JSON keys filter by shipper name, new owner name, warehouse, cargo name and a date range.
    ''' </summary>
    Public Function SubGetWMSGoodsTransfer(ByVal G_objService As SysServer, ByVal strEDI As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            Dim objJsonParam As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strEDI)
            If objJsonParam Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim objJToken As Newtonsoft.Json.Linq.JToken = Nothing
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OpenID"))
            Dim strMyOpenID As String = ""
            If objJToken IsNot Nothing Then
                strMyOpenID = objJToken.ToString()
                strSQL = "Select * From MP_User Where Openid='" & SqlEsc(strMyOpenID) & "'"
                tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If tb.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            ' OriginalShipper filters the from-customer name and NewOwner filters the to-customer
            ' name.
            objJToken = objJsonParam.Item(SubMakeInKeyWord("OriginalShipper"))
            Dim strOriginalShipper As String = ""
            If objJToken IsNot Nothing Then
                strOriginalShipper = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("NewOwner"))
            Dim strNewOwner As String = ""
            If objJToken IsNot Nothing Then
                strNewOwner = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("WareHouse"))
            Dim strWareHouse As String = ""
            If objJToken IsNot Nothing Then
                strWareHouse = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("CargoItemName"))
            Dim strCargoItemName As String = ""
            If objJToken IsNot Nothing Then
                strCargoItemName = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("StartTransferDate"))
            Dim strStartTransferDate As String = ""
            If objJToken IsNot Nothing Then
                strStartTransferDate = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("EndTransferDate"))
            Dim strEndTransferDate As String = ""
            If objJToken IsNot Nothing Then
                strEndTransferDate = G_objService.SB_MyTrim(objJToken.ToString)
            End If
            ' The selected columns combine record-level fields (code, date, customers, warehouse)
            ' with per-pre-item fields (match numbers, material, country, quantities, note).
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select "
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.OutSaleID,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.CheckFlag,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreItemMatch4No,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.OutSaleCode,"
            strSQL = strSQL & vbCrLf & vbTab & "CustomerFromNo.ObjectNameC As 'CustomerFromName',"
            strSQL = strSQL & vbCrLf & vbTab & "CustomerToNo.ObjectNameC As 'CustomerToName',"
            strSQL = strSQL & vbCrLf & vbTab & "OutSaleWH.ObjectNameC As 'OutSaleWH',"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.OutSaleDate,"
            strSQL = strSQL & vbCrLf & vbTab & "MatOutPre.MaterialNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreItemMatch1No,"
            strSQL = strSQL & vbCrLf & vbTab & "OutPreItemMatch5No.CountryNameC,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPrePackageQty,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreItemQty,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreItemNote,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.CustomerFromCode,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.CustomerToCode,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreItemMatch3No "
            strSQL = strSQL & vbCrLf & "From "
            ' The tables are joined through WHERE conditions, using plain equality for inner joins
            ' and *= for left outer joins.
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale,"
            strSQL = strSQL & vbCrLf & vbTab & "MTObject As CustomerFromNo,"
            strSQL = strSQL & vbCrLf & vbTab & "MTObject As CustomerToNo,"
            strSQL = strSQL & vbCrLf & vbTab & "MTObject As OutSaleWH,"
            strSQL = strSQL & vbCrLf & vbTab & "MTEmployee As CheckPersonNo,"
            strSQL = strSQL & vbCrLf & vbTab & "MTMaterial As MatOutPre,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem,"
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreMain,"
            strSQL = strSQL & vbCrLf & vbTab & "MTCountry As OutPreItemMatch5No "
            strSQL = strSQL & vbCrLf & "Where  "
            ' From-customer, to-customer and warehouse use plain equality, so a record missing any
            ' of these objects is not listed.
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.CustomerFromNo = CustomerFromNo.ObjectNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.CustomerToNo = CustomerToNo.ObjectNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.WareHouseFromNo = OutSaleWH.ObjectNo And "
            ' The check person, material and country lookups are outer joins. A missing lookup
            ' leaves the column NULL and keeps the row.
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.CheckPersonNo *= CheckPersonNo.EmployeeNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreItemCargoNo *= MatOutPre.MaterialNo And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreItemMatch5No *= OutPreItemMatch5No.CountryNo And "
            ' These two links run from record to pre-main to pre-item, giving one row per
            ' pre-item. A record whose pre-main has three pre-items yields three rows that repeat
            ' the record columns.
            strSQL = strSQL & vbCrLf & vbTab & "WMSOPOutSale.OutPreMainID=WMSOutPreMain.OutPreMainID And "
            strSQL = strSQL & vbCrLf & vbTab & "WMSOutPreItem.OutPreMainID=WMSOutPreMain.OutPreMainID"
            If strOriginalShipper <> "" Then
                strSQL = strSQL & vbCrLf & "And CustomerFromNo.ObjectNameC like '%" & SqlEsc(strOriginalShipper) & "%'"
            End If
            If strNewOwner <> "" Then
                strSQL = strSQL & vbCrLf & "And CustomerToNo.ObjectNameC like '%" & SqlEsc(strNewOwner) & "%'"
            End If
            If strWareHouse.Length > 0 Then
                strSQL = strSQL & vbCrLf & "And OutSaleWH.ObjectNameC like '%" & SqlEsc(strWareHouse) & "%'"
            End If
            ' The cargo filter matches OutPreItemCargoName on the pre-item, while the list shows
            ' MaterialNameC.
            If strCargoItemName <> "" Then
                strSQL = strSQL & vbCrLf & "And WMSOutPreItem.OutPreItemCargoName like '%" & SqlEsc(strCargoItemName) & "%'"
            End If
            ' Both bounds are inclusive and apply to WMSOPOutSale.OutSaleDate.
            If strStartTransferDate <> "" Then
                strSQL = strSQL & vbCrLf & "And WMSOPOutSale.OutSaleDate >='" & SqlEsc(strStartTransferDate) & "'"
            End If
            If strEndTransferDate <> "" Then
                strSQL = strSQL & vbCrLf & "And WMSOPOutSale.OutSaleDate <='" & SqlEsc(strEndTransferDate) & "'"
            End If
            objJToken = objJsonParam.Item(SubMakeInKeyWord("page"))
            Dim page As Integer = 0
            If objJToken IsNot Nothing Then
                page = G_objService.SB_MyVal(objJToken.ToString)
            End If

            objJToken = objJsonParam.Item(SubMakeInKeyWord("pageSize"))
            Dim pageSize As Integer = 0
            If objJToken IsNot Nothing Then
                pageSize = G_objService.SB_MyVal(objJToken.ToString)
            End If
            ' The full result is fetched and then handed to GetPagedTable before serialization.
            tb = GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), page, pageSize)
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(tb)
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.WMSGoodsTransfer数据异常！" & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Lists the image attachments of one order bill. It parses no JSON, checks no OpenID and
    ''' applies no paging; the bill ID arrives as a plain string.
    ''' </summary>
    Public Function SubGetWMSOrderPic(ByVal G_objService As SysServer, ByVal strMyOrderBillID As String, ByRef oResult As Fennoza.SysInterface.EDIResult) As Boolean
        Try
            Dim strSQL As String = ""
            Dim tb As DataTable = Nothing
            strSQL = ""
            strSQL = strSQL & vbCrLf & "Select "
            strSQL = strSQL & vbCrLf & vbTab & "OrderPicID,PicFileName "
            ' PicPath is returned with the system value read by DB_GetSystemValue in front of the
            ' stored path, and backslashes turned into forward slashes. Example: prefix P and
            ' stored "dir\a.jpg" give P + "dir/a.jpg". The prefix is read on every call and
            ' embedded as a literal in the SELECT.
            strSQL = strSQL & vbCrLf & vbTab & ",'" & G_objService.DB_GetSystemValue(10209) & "' + replace(PicPath,'\','/')  As PicPath"
            strSQL = strSQL & vbCrLf & "From "
            strSQL = strSQL & vbCrLf & vbTab & "SvcOrderPic"
            strSQL = strSQL & vbCrLf & "Where"
            ' Only names ending in one of the six listed extensions are returned; others, such as
            ' pdf, are skipped. Whether the match ignores letter case depends on the column's
            ' collation.
            strSQL = strSQL & vbCrLf & vbTab & "(PicFileName like '%.gif' or PicFileName like '%.bmp' or PicFileName like '%.jpeg' or PicFileName like '%.psd'or PicFileName like '%.jpg' or PicFileName like '%.png') "
            ' The bill ID passes through SqlEsc and is compared as a quoted literal.
            strSQL = strSQL & vbCrLf & vbTab & "And  OrderBillID ='" & SqlEsc(strMyOrderBillID) & "'"
            tb = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' The call succeeds even when no picture matches, leaving an empty JSON array in
            ' DataContent. MainKey and MainID are not touched here.
            oResult.OK = True
            oResult.DataContent = Newtonsoft.Json.JsonConvert.SerializeObject(tb)
            Return True
        Catch ex As Exception
            ' Unlike the other functions, the Catch block leaves MainKey as it was.
            oResult.OK = False
            oResult.ErrorMessage = "接口API.WMSOrderPic数据异常！" & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value placed between quotes in the SQL text stays one
    ''' literal: it's becomes it''s. Every client-supplied value concatenated into SQL in this
    ''' module passes through it. LIKE wildcards and all other characters are left as they are.
    ''' </summary>
    Private Function SqlEsc(ByVal strValue As String) As String
        Return Replace(strValue, "'", "''")
    End Function

End Module
