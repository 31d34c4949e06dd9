Imports AWSysBase.SysServer
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO

''' <summary>
''' Answers three queries about transport orders and reports each outcome through the EDIResult
''' passed by reference, plus a Boolean that matches oResult.OK. The two functions that take a JSON
''' request parse it with Json.NET, look up each key through SubMakeInKeyWord, and require an OpenID
''' that matches a row in MP_User before any order query runs. They then build SQL from the trimmed
''' request values, pass the full result table to modSysLog.GetPagedTable, and serialize the
''' returned page into DataContent. The detail function takes the OpenID and the order ID as plain
''' arguments. It writes a nested JSON object by hand from three queries: the order header, its
''' image list and its cargo lines. Exceptions raised inside each Try block are caught and reported
''' as OK = False with a message and the exception text.
''' </summary>
Module modTMSManage

    '获取TMS订单信息
    '  Key:
    '    OpenID:        Apikey = Sign
    '    CustomerName：  客户名称
    '    OrderBillCode： 委托单编号
    '    CustomerCode:   客户订单编号
    '    CarCode:        车牌号
    '    EntrustedCode： 分托单编号 
    '    ArriveSite：    目的地
    '    StartMakingDate：开始日期
    '    EndMakingDate：  结束日期
    '    page：            当前页面
    '    pageSize：        每页的行数
    '    ReferenceNo:      客户订单编号（售达方）
    '    CreateUser:	   录入者
    '    GoodsStatus:      货物状态
    '    ClosingDateStartDate: 截单日期开始
    '    ClosingDateEndDate: 截单日期结束
    Public Function SubGetTMSOrder(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        ' Searches order bills for a verified OpenID. Every filter key in the request is optional,
        ' and only the filters that are present and non-empty add a condition. Paging values come
        ' from the request too.
        Dim strSQL As String
        Dim pRS As DataTable

        Dim cContent As JObject
        Dim objToken As JToken
        Dim strOpenID As String

        Dim strCustomerName_ As String
        Dim strOrderBillCode_ As String
        Dim strCustomerCode_ As String
        Dim strCarCode_ As String
        Dim strEntrustedCode_ As String
        Dim strArriveSite_ As String
        Dim strStartMakingDate_ As String
        Dim strEndMakingDate_ As String


        Try
            ' DeserializeObject without a type returns Object, and the result is assigned to a
            ' JObject. A JSON array or scalar therefore fails the cast and is reported by the
            ' Catch block. A literal null body yields Nothing and is handled just below.
            cContent = JsonConvert.DeserializeObject(strEDI)
            If cContent Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If

            objToken = Nothing
            strSQL = ""
            pRS = Nothing

            ' OpenID is taken as written and not passed through SB_MyTrim, unlike the filter
            ' values. When it is missing or empty, no query runs and pRS stays Nothing.
            objToken = cContent.Item(SubMakeInKeyWord("OpenID"))
            strOpenID = ""
            If objToken IsNot Nothing Then
                strOpenID = objToken.ToString()
            End If

            If strOpenID <> "" Then
                ' Single quotes are doubled so the value stays inside the SQL literal, e.g. ab'c
                ' is sent as 'ab''c'.
                strSQL = "Select * From MP_User Where Openid='" & Replace(strOpenID, "'", "''") & "'"
                pRS = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            End If
            ' One test covers two cases: the lookup was skipped, leaving pRS as Nothing, or it ran
            ' and found no matching user.
            If pRS Is Nothing OrElse pRS.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '    CustomerName：  客户名称
            '    OrderBillCode： 委托单编号
            '    CustomerCode:   客户订单编号
            '    CarCode:        车牌号
            '    EntrustedCode： 分托单编号 
            '    ArriveSite：    目的地
            '    StartMakingDate：开始日期
            '    EndMakingDate：  结束日期
            '    page：            当前页面
            '    pageSize：        每页的行数

            objToken = cContent.Item(SubMakeInKeyWord("CustomerName"))
            ' Each filter starts as an empty string and receives the SB_MyTrim result only when
            ' its key exists. An empty value later means no condition is appended for that filter.
            strCustomerName_ = ""
            If objToken IsNot Nothing Then
                strCustomerName_ = G_objService.SB_MyTrim(objToken.ToString)
            End If

            objToken = cContent.Item(SubMakeInKeyWord("OrderBillCode"))
            strOrderBillCode_ = ""
            If objToken IsNot Nothing Then
                strOrderBillCode_ = G_objService.SB_MyTrim(objToken.ToString())
            End If

            objToken = cContent.Item(SubMakeInKeyWord("CustomerCode"))
            strCustomerCode_ = ""
            If objToken IsNot Nothing Then
                strCustomerCode_ = G_objService.SB_MyTrim(objToken.ToString())
            End If

            objToken = cContent.Item(SubMakeInKeyWord("CarCode"))
            strCarCode_ = ""
            If objToken IsNot Nothing Then
                strCarCode_ = G_objService.SB_MyTrim(objToken.ToString())
            End If

            objToken = cContent.Item(SubMakeInKeyWord("EntrustedCode"))
            strEntrustedCode_ = ""
            If objToken IsNot Nothing Then
                strEntrustedCode_ = G_objService.SB_MyTrim(objToken.ToString())
            End If

            objToken = cContent.Item(SubMakeInKeyWord("ArriveSite"))
            strArriveSite_ = ""
            If objToken IsNot Nothing Then
                strArriveSite_ = G_objService.SB_MyTrim(objToken.ToString())
            End If

            objToken = cContent.Item(SubMakeInKeyWord("StartMakingDate"))
            strStartMakingDate_ = ""
            If objToken IsNot Nothing Then
                strStartMakingDate_ = G_objService.SB_MyTrim(objToken.ToString())
            End If

            objToken = cContent.Item(SubMakeInKeyWord("EndMakingDate"))
            strEndMakingDate_ = ""
            If objToken IsNot Nothing Then
                strEndMakingDate_ = G_objService.SB_MyTrim(objToken.ToString())
            End If

            ' 2022年12月29日14:37:53
            strSQL = "Select " &
                      vbCrLf & "    SvcOrderBill.OrderBillCode" &
                      vbCrLf & "    ,SvcOrderBill.OrderBillID" &
                      vbCrLf & "    ,SubOrderBillCode" &
                      vbCrLf & "	,SvcOrderCustomer.CustomerCode" &
                      vbCrLf & "	,(select Language0 from SysConst where ListIdx=8000001 and ConstValue=StatusOrderBillType) as 'status'" &
                      vbCrLf & "	,MTObject.ObjectNameC" &
                      vbCrLf & "	,SvcOrderCustomer.FixShippingDate" &
                      vbCrLf & "	,SvcOrderCustomer.FixArriveDate" &
                      vbCrLf & "	,SUM(TrkCargoItem.CargoItemQty) as 'sumqty'" &
                      vbCrLf & "	,SUM(TrkCargoItem.CargoItemWT) as 'sumwt'" &
                      vbCrLf & "	,SUM(TrkCargoItem.CargoItemVol) as 'sumvol'" &
                      vbCrLf & "    ,Isnull((" &
                      vbCrLf & "    	Select " &
                      vbCrLf & "    		top 1 ISNULL(CarCode,'') " &
                      vbCrLf & "    	From " &
                      vbCrLf & "    		TrkTransBill " &
                      vbCrLf & "    		Inner Join TrkCarBill On TrkTransBill.TrkCarBillID = TrkCarBill.TrkCarBillID" &
                      vbCrLf & "    	Where TrkTransBill.OrderBillID = SvcOrderBill.OrderBillID" &
                      vbCrLf & "    	Order By TrkCarBill.MakingDate Desc" &
                      vbCrLf & "    ),'') As 'CarCode'" &
                      vbCrLf & "    " &
                      vbCrLf & "From" &
                      vbCrLf & "    SvcOrderBill" &
                      vbCrLf & "    INNER JOIN SvcOrderCustomer on SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID" &
                      vbCrLf & "    INNER JOIN SvcOrderPort on SvcOrderBill.OrderPortID=SvcOrderPort.OrderPortID" &
                      vbCrLf & "    left join TrkCargoItem on SvcOrderBill.OrderBillID=TrkCargoItem.OrderBillID" &
                      vbCrLf & "    inner JOIN MTCity on MTCity.CityNo=SvcOrderPort.DestCityNo" &
                      vbCrLf & "    inner JOIN MTObject on MTObject.ObjectNo=SvcOrderCustomer.CustomerNo" &
                      vbCrLf & "Where" &
                      vbCrLf & "	 SvcOrderBill.OBLInnerType = 182"

            ' The base query returns one row per order bill. Cargo totals are summed over a LEFT
            ' JOIN, so an order with no TrkCargoItem rows still appears, with NULL sums. Status is
            ' looked up in SysConst, and CarCode is the plate of the most recent car bill by
            ' MakingDate, or '' when there is none. Every condition appended below begins with
            ' "and", which relies on this fixed WHERE clause already being present.
            strSQL += vbCrLf
            ' Text filters use LIKE '%value%', so they match substrings. A % or _ typed by the
            ' caller acts as a wildcard.
            If strCustomerName_ <> "" Then
                strSQL &= vbCrLf & "and MTObject.ObjectNameC like '%" & Replace(strCustomerName_, "'", "''") & "%'"
            End If

            If strOrderBillCode_ <> "" Then
                strSQL &= vbCrLf & "	 and SvcOrderBill.OrderBillCode like '%" & Replace(strOrderBillCode_, "'", "''") & "%'"
            End If

            If strCustomerCode_ <> "" Then
                strSQL &= vbCrLf & "	 and SvcOrderCustomer.CustomerCode like '%" & Replace(strCustomerCode_, "'", "''") & "%'"
            End If

            If strEntrustedCode_ <> "" Then
                strSQL &= vbCrLf & "	 and SvcOrderBill.SubOrderBillCode like '%" & Replace(strEntrustedCode_, "'", "''") & "%'"
            End If

            If strArriveSite_ <> "" Then
                strSQL &= vbCrLf & "	 and MTCity.CityNameC like '%" & Replace(strArriveSite_, "'", "''") & "%'"
            End If

            ' The start and end bounds are inclusive and independent, so either one may be given
            ' alone. The date strings go to the database unchanged and are compared there.
            If strStartMakingDate_ <> "" Then
                strSQL &= vbCrLf & "	 and SvcOrderBill.MakingDate>='" & Replace(strStartMakingDate_, "'", "''") & "'"
            End If

            If strEndMakingDate_ <> "" Then
                strSQL &= vbCrLf & "	 and SvcOrderBill.MakingDate<='" & Replace(strEndMakingDate_, "'", "''") & "'"
            End If

            ' This filter matches an order when any of its car bills has a matching plate. The
            ' displayed CarCode shows only the latest plate, so a row can match on an older car
            ' and still show a different plate.
            If strCarCode_ <> "" Then
                strSQL &= vbCrLf & "	 And SvcOrderBill.OrderBillID In (Select TrkTransBill.OrderBillID From TrkTransBill Inner Join TrkCarBill On TrkTransBill.TrkCarBillID = TrkCarBill.TrkCarBillID Where TrkCarBill.CarCode like '%" & Replace(strCarCode_, "'", "''") & "%')"
            End If

            ' One row per order comes from grouping on SvcOrderBill.OrderBillID.
            ' StatusOrderBillType and OrderBillID appear in the grouping because the status and
            ' CarCode subqueries reference them. No ORDER BY is added, so row order is whatever
            ' the database returns.
            strSQL &= vbCrLf & "Group By"
            strSQL &= vbCrLf & "OrderBillCode,SubOrderBillCode ,CustomerCode ,StatusOrderBillType ,ObjectNameC ,FixShippingDate ,FixArriveDate  ,MTCity.CityNameC,SvcOrderBill.OrderBillid "

            ' 翻页,每页大小
            objToken = cContent.Item(SubMakeInKeyWord("page"))
            ' Both values default to 0 when their keys are absent and are handed unchanged to
            ' GetPagedTable.
            Dim lPage As Integer, lPageSize As Integer
            lPage = 0
            lPageSize = 0

            If objToken IsNot Nothing Then
                lPage = G_objService.SB_MyVal(objToken.ToString())
            End If
            objToken = cContent.Item(SubMakeInKeyWord("pageSize"))
            If objToken IsNot Nothing Then
                lPageSize = G_objService.SB_MyVal(objToken.ToString())
            End If

            ' The whole filtered result is loaded first. GetPagedTable then receives that complete
            ' DataTable to cut out the requested page.
            pRS = modSysLog.GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), lPage, lPageSize)

            oResult.OK = True
            oResult.MainKey = strOpenID
            ' Json.NET writes a DataTable as an array of objects, one per row, keyed by column
            ' name.
            oResult.DataContent = JsonConvert.SerializeObject(pRS)

            Return True

        Catch err As Exception
            oResult.OK = False
            ' On an exception MainKey is cleared. The validation failures above echo the OpenID
            ' instead.
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.TMSOrder数据异常！" & err.Message

            Return False
        End Try

    End Function

    '获取TMS订单信息(传入列表主键ID)
    '-->传入的参数
    '	1、列表ID：OrderBillID  
    '-->返回值：
    '	1、列表ID：OrderBillID
    '	2、委托单号码
    '	3、分托单编号
    '	4、客户订单编号
    '	5、状态
    '	6、车牌号
    '	7、目的地
    '	8、收货日期
    '	9、到货日期
    '	10、件数合计（平台给了改max字段）
    '	11、毛重合计（平台给了改max字段）
    '	12、体积合计（平台给了改max字段）
    '	13、货物照片（返回是relative路径，我们在apicloud这边需要deploy path）
    '	14、货物名称
    '	15、货物型号
    '	16、分托单
    '	17、计头代码
    '	18、合计字段
    '	19、货物件数/重量/体积 （件数/重量/体积的数据）
    '    20.发货客户：ItemShipper
    '    21.收货客户：Consignee
    Public Function SubGetTMSOrderItem(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByVal lMyOrderBillID As String, ByRef oResult As EDIResult) As Boolean
        ' Returns the detail of one order bill for a verified OpenID. It runs the user check, then
        ' the header query, then the image query and the cargo query, streaming everything into
        ' one JSON object.
        Dim strSQL As String
        Dim pRS, pRSTemp As DataTable

        Try
            strSQL = ""
            pRS = Nothing

            strSQL = "Select * From MP_User Where Openid='" & Replace(strMyOpenID, "'", "''") & "'"
            pRS = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' This function has no Nothing check, unlike the other two. A Nothing table would
            ' throw here, and the Catch block would report it.
            If pRS.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If

            ' 所有的信息(OmsNextCode是分单号)
            strSQL = ""
            strSQL &= vbCrLf & "Select  "
            strSQL &= vbCrLf & "	SvcOrderBill.OrderBillCode  "
            strSQL &= vbCrLf & "	,SubOrderBillCode "

            strSQL &= vbCrLf & "	,SvcOrderCustomer.CustomerCode "
            strSQL &= vbCrLf & "	,(select Language0 from SysConst where ListIdx=8000001 and ConstValue=StatusOrderBillType) as 'status'"

            strSQL &= vbCrLf & "	,MTObject.ObjectNameC "
            strSQL &= vbCrLf & "	,SvcOrderCustomer.FixShippingDate "
            strSQL &= vbCrLf & "	,SvcOrderCustomer.FixArriveDate "
            strSQL &= vbCrLf & "	,SvcOrderQuantity.QuantityCount" '件数
            strSQL &= vbCrLf & "	,SvcOrderQuantity.WeightCount" '重量
            strSQL &= vbCrLf & "	,SvcOrderQuantity.VolumnCount  " '体积
            strSQL &= vbCrLf & "From "
            strSQL &= vbCrLf & "	SvcOrderBill "
            strSQL &= vbCrLf & "	inner JOIN SvcOrderCustomer on SvcOrderBill.OrderCustomerID=SvcOrderCustomer.OrderCustomerID "
            strSQL &= vbCrLf & "	inner JOIN SvcOrderPort on SvcOrderBill.OrderPortID=SvcOrderPort.OrderPortID  "
            ' SvcOrderQuantity is an inner join, so an order with no quantity row returns no
            ' header and falls into the "no data" branch.
            strSQL &= vbCrLf & "	Inner Join SvcOrderQuantity On SvcOrderBill.OrderQuantityID = SvcOrderQuantity.OrderQuantityID"
            strSQL &= vbCrLf & "	inner JOIN MTObject on MTObject.ObjectNo=SvcOrderCustomer.CustomerNo  "
            strSQL &= vbCrLf & "Where "
            strSQL &= vbCrLf & "	SvcOrderBill.OBLInnerType = 182 "
            ' CLng(Val(...)) turns the ID text into a number. For example "123abc" becomes 123,
            ' and text with no leading digits becomes 0.
            strSQL &= vbCrLf & "	And SvcOrderBill.OrderBillID=" & CLng(Val(lMyOrderBillID))

            pRS = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' Only the first header row is used, even if the joins return more than one.
            If pRS.Rows.Count > 0 Then

                ' The JSON is written by hand so that the header fields, the OrderPic array and
                ' the OrderCargoItem array can sit in one object. The writer's calls must stay
                ' balanced, since each Start needs its matching End.
                Dim strWriter As StringWriter = New StringWriter()
                Dim jsonWriter As JsonTextWriter = New JsonTextWriter(strWriter)

                jsonWriter.WriteStartObject()

                jsonWriter.WritePropertyName("OrderBillCode")
                ' Every header value is read from row 0 and passed through SB_MyTrim before it is
                ' written.
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("OrderBillCode")))

                jsonWriter.WritePropertyName("SubOrderBillCode")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("SubOrderBillCode")))

                jsonWriter.WritePropertyName("CustomerCode")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("CustomerCode")))

                jsonWriter.WritePropertyName("status")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("status")))

                jsonWriter.WritePropertyName("ObjectNameC")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("ObjectNameC")))

                jsonWriter.WritePropertyName("FixShippingDate")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("FixShippingDate")))

                jsonWriter.WritePropertyName("FixArriveDate")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("FixArriveDate")))

                jsonWriter.WritePropertyName("QuantityCount")
                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("QuantityCount")))
                jsonWriter.WritePropertyName("WeightCount")

                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("WeightCount")))
                jsonWriter.WritePropertyName("VolumnCount")

                jsonWriter.WriteValue(G_objService.SB_MyTrim(pRS.Rows(0)("VolumnCount")))

                jsonWriter.WritePropertyName("OrderPic")
                ' The OrderPic array is always present and stays empty when no image rows match.
                jsonWriter.WriteStartArray()

                'PicPath 是个相对地址，这个路径需要我们去服务器查一下。就是上传文件的目录
                Dim strSQL2 As String
                strSQL2 = ""
                strSQL2 &= vbCrLf & "Select "
                strSQL2 &= vbCrLf & "	OrderPicID,PicFileName "
                ' The SQL builds PicPath by choosing one of two base addresses from PicFromType (3
                ' or any other value) and replacing backslashes with forward slashes. For example,
                ' a stored \a\b.jpg becomes that base address followed by /a/b.jpg.
                strSQL2 &= vbCrLf & "	,(Case When SvcOrderPic.PicFromType= 3 then 'http://uploads.example/UploadFiels/FMSB' Else 'http://uploads.example/UploadFiels/FMSA' End )+ replace(PicPath,'\','/') As 'PicPath' "
                strSQL2 &= vbCrLf & "From "
                strSQL2 &= vbCrLf & "	SvcOrderPic "
                strSQL2 &= vbCrLf & "Where "
                ' Only files whose names end in one of the six listed extensions are returned. A
                ' .pdf attachment, for example, is left out of OrderPic.
                strSQL2 &= vbCrLf & "	(PicFileName like '%.gif' or PicFileName like '%.bmp' or PicFileName like '%.jpeg' or PicFileName like '%.psd'or PicFileName like '%.jpg' or PicFileName like '%.png') "
                strSQL2 &= vbCrLf & "	And  OrderBillID =" & CLng(Val(lMyOrderBillID))

                pRSTemp = G_objService.DB_ExecSelectSQLTable(strSQL2, False)

                If pRSTemp.Rows.Count > 0 Then
                    For nRow As Integer = 0 To pRSTemp.Rows.Count - 1
                        jsonWriter.WriteStartObject()
                        jsonWriter.WritePropertyName("OrderPicID")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("OrderPicID")))

                        jsonWriter.WritePropertyName("PicFileName")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("PicFileName")))

                        jsonWriter.WritePropertyName("PicPath")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("PicPath")))

                        jsonWriter.WriteEndObject()
                    Next
                End If

                jsonWriter.WriteEndArray()

                jsonWriter.WritePropertyName("OrderCargoItem")
                ' OrderCargoItem is always present and stays empty when the cargo query returns no
                ' rows.
                jsonWriter.WriteStartArray()

                ' 所有的信息(OmsNextCode是分单号)
                Dim strSQL1 As String
                strSQL1 = ""
                strSQL1 &= vbCrLf & "Select "
                strSQL1 &= vbCrLf & "	 MaterialNameC,CargoItemStyleNo,"

                ' 需要考虑ITem的分批发运问题，前面是子查询，取货物的分批的分批情况
                strSQL1 &= vbCrLf & "     STUFF(CONVERT(VARCHAR(500),( Select '/'+TrkCarBill.CarCode From TrkTransItem  "
                strSQL1 &= vbCrLf & "     inner join TrkTransBill on TrkTransItem.TrkTransBillID=TrkTransBill.TrkTransBillID "
                strSQL1 &= vbCrLf & "     inner join TrkCarBill on TrkCarBill.TrkCarBillID=TrkTransBill.TrkCarBillID  "
                strSQL1 &= vbCrLf & "     Where TrkTransItem.TrkCargoItemID=TrkCargoItem.TrkCargoItemID  FOR XML PATH(''))), 1, 1, '') as CarCode,"

                strSQL1 &= vbCrLf & "      CargoItemCodeNo,"

                strSQL1 &= vbCrLf & "     (select  "
                ' transnum formats the summed shipped quantity, weight and volume as "q/w/v".
                ' Converting to FLOAT drops trailing zeros, so 10.500 is shown as 10.5. With no
                ' shipments the sums are NULL, and the whole concatenation is NULL.
                strSQL1 &= vbCrLf & "     convert(varchar(50),CONVERT(FLOAT, SUM(TrkTransItem.TransItemQty)))+'/'+convert(varchar(50),CONVERT(FLOAT, SUM(TrkTransItem.TransItemWT)))+'/'+convert(varchar(50),CONVERT(FLOAT, SUM(TrkTransItem.TransItemVol))) from TrkTransItem   "
                strSQL1 &= vbCrLf & "     inner join TrkTransBill on TrkTransItem.TrkTransBillID=TrkTransBill.TrkTransBillID  "
                strSQL1 &= vbCrLf & "     inner join TrkCarBill on TrkCarBill.TrkCarBillID=TrkTransBill.TrkCarBillID  "
                strSQL1 &= vbCrLf & "     WHERE TrkTransItem.TrkCargoItemID=TrkCargoItem.TrkCargoItemID) as 'transnum',      "

                ' ItemSum shows the cargo line's own quantity, weight and volume in the same
                ' "q/w/v" form, without the FLOAT conversion. It sits beside transnum in each
                ' cargo object.
                strSQL1 &= vbCrLf & "     convert(varchar(50), CargoItemQty)+'/'+ convert(varchar(50),CargoItemWT)+'/'+ convert(varchar(50),CargoItemVol) As 'ItemSum', "

                ' Shipper and consignee fall back to the order-level SvcOrderShipper values only
                ' when the item value equals ''. A NULL item value fails that test, so the ELSE
                ' branch returns NULL.
                strSQL1 &= vbCrLf & "     (case when TrkCargoItem.ItemShipper='' then SvcOrderShipper.Shipper else ItemShipper end) as 'ItemShipper', "
                strSQL1 &= vbCrLf & "     (case when TrkCargoItem.Consignee='' then SvcOrderShipper.Consignee else TrkCargoItem.Consignee end) as 'Consignee'"
                strSQL1 &= vbCrLf & " From "
                strSQL1 &= vbCrLf & "     SvcOrderBill "
                strSQL1 &= vbCrLf & "     inner join SvcOrderShipper on SvcOrderShipper.OrderShipperID=SvcOrderBill.OrderShipperID "
                ' All three joins are inner joins. Cargo lines without a matching MTMaterial row
                ' are omitted, and so is every line when the order has no SvcOrderShipper row.
                strSQL1 &= vbCrLf & "     inner join TrkCargoItem on SvcOrderBill.OrderBillID=TrkCargoItem.OrderBillID "
                strSQL1 &= vbCrLf & "     inner join MTMaterial on TrkCargoItem.TrkCargoNo=MTMaterial.MaterialNo "
                strSQL1 &= vbCrLf & " Where "
                strSQL1 &= vbCrLf & " 	 SvcOrderBill.OrderBillID= " & CLng(Val(lMyOrderBillID))

                pRSTemp = G_objService.DB_ExecSelectSQLTable(strSQL1, False)

                If pRSTemp.Rows.Count > 0 Then
                    For nRow As Integer = 0 To pRSTemp.Rows.Count - 1
                        jsonWriter.WriteStartObject()

                        jsonWriter.WritePropertyName("MaterialNameC")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("MaterialNameC")))

                        jsonWriter.WritePropertyName("CargoItemStyleNo")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("CargoItemStyleNo")))

                        jsonWriter.WritePropertyName("CarCode")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("CarCode")))

                        jsonWriter.WritePropertyName("CargoItemCodeNo")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("CargoItemCodeNo")))

                        jsonWriter.WritePropertyName("transnum")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("transnum")))

                        jsonWriter.WritePropertyName("ItemSum")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("ItemSum")))

                        jsonWriter.WritePropertyName("ItemShipper")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("ItemShipper")))

                        jsonWriter.WritePropertyName("Consignee")
                        jsonWriter.WriteValue(G_objService.SB_MyTrim(pRSTemp.Rows(nRow)("Consignee")))

                        jsonWriter.WriteEndObject()
                    Next
                End If

                jsonWriter.WriteEndArray()
                jsonWriter.WriteEndObject()

                ' Flush pushes any buffered output into the StringWriter before its text is read
                ' into DataContent.
                jsonWriter.Flush()
                oResult.OK = True
                oResult.MainKey = strMyOpenID
                oResult.DataContent = strWriter.GetStringBuilder().ToString()
                oResult.MainID = 1 ' 是个标志，界面上可以根据MainID来判定做啥
                Return True
            Else
                ' This branch means the header query returned no row, either because the ID does
                ' not exist or because an inner join found no match.
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "未查询到数据！"
                oResult.MainID = 1 ' 是个标志，界面上可以根据MainID来判定做啥
                Return False
            End If

        Catch err As Exception
            oResult.OK = False
            ' The Catch block here keeps the OpenID in MainKey, unlike the other two functions.
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口API.OMS数据异常！" & err.Message

            Return False
        End Try
    End Function

    ' 车辆提货界面
    '(传入列表主键车牌号CarCode)
    '	1、车牌号 OutPreMainCarNum
    '	2、仓库地址 Address
    '	3、仓库联系人 ContactNameC
    '	4、仓库电话 Tel1
    Public Function SubGetTMSOrderPickUp(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        ' Returns warehouse pickup details for one plate number. The caller must send a verified
        ' OpenID and a non-empty CarCode. The result is paged the same way as SubGetTMSOrder.
        Dim strSQL As String
        Dim pRS As DataTable

        Dim cContent As JObject
        Dim objToken As JToken
        Dim strOpenID As String

        Dim strCarCode As String


        Try
            cContent = JsonConvert.DeserializeObject(strEDI)
            If cContent Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If

            objToken = Nothing
            strSQL = ""
            pRS = Nothing

            objToken = cContent.Item(SubMakeInKeyWord("OpenID"))
            strOpenID = ""
            If objToken IsNot Nothing Then
                strOpenID = objToken.ToString()
            End If

            If strOpenID <> "" Then
                strSQL = "Select * From MP_User Where Openid='" & Replace(strOpenID, "'", "''") & "'"
                pRS = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            End If
            If pRS Is Nothing OrElse pRS.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If

            objToken = cContent.Item(SubMakeInKeyWord("CarCode"))
            strCarCode = ""
            ' CarCode is required here, unlike the optional filter in SubGetTMSOrder. A missing
            ' key, or a value that SB_MyTrim reduces to empty, is rejected before any query runs.
            If objToken IsNot Nothing AndAlso G_objService.SB_MyTrim(objToken.ToString) <> "" Then
                strCarCode = G_objService.SB_MyTrim(objToken.ToString())
            Else
                oResult.OK = False
                oResult.MainKey = strOpenID
                oResult.ErrorMessage = "CarCode 字段不可为空"
                Return False
            End If

            strSQL = ""
            ' The query uses comma-joined tables. The *= operator makes MTContact the outer side
            ' of its join to the warehouse object, and the plate is matched exactly rather than
            ' with LIKE.
            strSQL &= vbCrLf & "Select "
            strSQL &= vbCrLf & "	OutPreMainCarNum,ObjWH.Address,ContactNameC,Tel1 "
            strSQL &= vbCrLf & "From   "
            strSQL &= vbCrLf & "	WMSOutPreMain,MTObject As ObjWH,MTContact "
            strSQL &= vbCrLf & "Where "
            strSQL &= vbCrLf & "	WMSOutPreMain.WareHouseNo = ObjWH.ObjectNo "
            strSQL &= vbCrLf & "	And ObjWH.ObjectNo *= MTContact.ObjectNo "
            strSQL &= vbCrLf & "	And MTContact.ValidFlag=1 And ContactType=1 "
            strSQL &= vbCrLf & "	And WMSOutPreMain.OutMainID<0 "
            strSQL &= vbCrLf & "	And OutPreMainCarNum = '" & Replace(strCarCode, "'", "''") & "' "
            ' Grouping on all four selected columns collapses repeated WMSOutPreMain rows for the
            ' same plate and warehouse contact into one row each.
            strSQL &= vbCrLf & "Group By "
            strSQL &= vbCrLf & "	OutPreMainCarNum,ObjWH.Address,ContactNameC,Tel1 "

            ' 翻页,每页大小
            objToken = cContent.Item(SubMakeInKeyWord("page"))
            Dim lPage As Integer, lPageSize As Integer
            lPage = 0
            lPageSize = 0

            If objToken IsNot Nothing Then
                lPage = G_objService.SB_MyVal(objToken.ToString())
            End If
            objToken = cContent.Item(SubMakeInKeyWord("pageSize"))
            If objToken IsNot Nothing Then
                lPageSize = G_objService.SB_MyVal(objToken.ToString())
            End If

            ' The page is taken with the same GetPagedTable call as in SubGetTMSOrder. page and
            ' pageSize default to 0 when absent.
            pRS = modSysLog.GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), lPage, lPageSize)

            oResult.OK = True
            oResult.MainKey = strOpenID
            oResult.DataContent = JsonConvert.SerializeObject(pRS)

            Return True

        Catch err As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.TMSOrderPick数据异常！" & err.Message
            Return False
        End Try

    End Function


End Module
