Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports AWSysBase

''' <summary>
''' Serves two order lookups for a caller identified by an OpenID, and both return query results as
''' JSON inside the ByRef EDIResult. Each first confirms that the OpenID has a row in MP_User, then
''' builds and runs a SQL Select over OMSLSOrder through the passed SysServer. SubGetOMS reads
''' optional search filters and page settings from a JSON request and pages the full result with
''' GetPagedTable; SubGetOMSItem returns one order's detail row by its ID. Each reports its outcome
''' both as the Boolean return value and as oResult.OK, and turns any exception into a failed result
''' with ErrorMessage set.
''' </summary>
Module modOMSManage
    Function SubGetOMS(ByVal G_objService As SysServer, strMyOpenID As String, strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try

            ' If the text parses to nothing, the request is rejected here; text that parses to
            ' something other than a JSON object fails the cast and is handled by the Catch.
            Dim objJs As JObject = JsonConvert.DeserializeObject(strEDI)  '字符串转化为json对象
            If objJs Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim oJSONToken As JToken
            oJSONToken = Nothing


            '获取确认  
            Dim strSQL As String = ""
            Dim dt As DataTable = Nothing
            ' An OpenID inside the JSON overrides the parameter; strMyOpenID is ByVal, so the
            ' caller's variable is unchanged, and the parameter value is used only when the key is
            ' absent.
            oJSONToken = objJs.Item(SubMakeInKeyWord("OpenID"))
            If oJSONToken IsNot Nothing Then
                strMyOpenID = oJSONToken.ToString()
            End If
            ' Guarantees a string for the query below and for MainKey in every result path.
            If strMyOpenID Is Nothing Then strMyOpenID = ""
            ' Single quotes are doubled to keep the value inside the SQL literal, e.g. O'Neil
            ' becomes O''Neil; every value concatenated into SQL in this module gets the same
            ' treatment.
            strSQL = "Select * From MP_User Where Openid='" & Replace(strMyOpenID, "'", "''") & "'"
            dt = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' A missing table and a zero-row table are both treated as an unknown user, and
            ' MainKey echoes the OpenID that was tried.
            If dt Is Nothing OrElse dt.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If
            '验证


            oJSONToken = objJs.Item(SubMakeInKeyWord("LSOrderCode"))
            Dim strLSOrderCode As String = ""
            ' Every filter is read the same way: an absent key leaves "", and an empty value makes
            ' the query builder below skip that filter.
            If oJSONToken IsNot Nothing Then strLSOrderCode = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("EntrustedCode"))
            Dim strEntrustedCode As String = ""
            If oJSONToken IsNot Nothing Then strEntrustedCode = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("CustomerCode"))
            Dim strCustomerCode As String = ""
            If oJSONToken IsNot Nothing Then strCustomerCode = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("CustomerName"))
            Dim strCustomerName As String = ""
            If oJSONToken IsNot Nothing Then strCustomerName = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("ConsigneeName"))
            Dim strConsigneeName As String = ""
            If oJSONToken IsNot Nothing Then strConsigneeName = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("SendSite"))
            Dim strSendSite As String = ""
            If oJSONToken IsNot Nothing Then strSendSite = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("ArriveSite"))
            Dim strArriveSite As String = ""
            If oJSONToken IsNot Nothing Then strArriveSite = G_objService.SB_MyTrim(oJSONToken.ToString())

            oJSONToken = objJs.Item(SubMakeInKeyWord("OverFlag"))
            Dim strOverFlag As String = ""
            ' OverFlag additionally skips trimming when the raw text is empty; the result is ""
            ' either way.
            If oJSONToken IsNot Nothing AndAlso oJSONToken.ToString() <> "" Then strOverFlag = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("StartMakingDate"))
            Dim strStartMakingDate As String = ""
            If oJSONToken IsNot Nothing Then strStartMakingDate = G_objService.SB_MyTrim(oJSONToken.ToString())
            oJSONToken = objJs.Item(SubMakeInKeyWord("EndMakingDate"))
            Dim strEndMakingDate As String = ""
            If oJSONToken IsNot Nothing Then strEndMakingDate = G_objService.SB_MyTrim(oJSONToken.ToString())


            ' Left joins keep orders whose site or customer codes have no match, and ISNULL turns
            ' the missing names into '' so the JSON never carries null for them.
            strSQL = ""
            strSQL += vbCrLf & "Select "
            strSQL += vbCrLf & "	OMSLSOrder.OMSLSOrderID,"
            strSQL += vbCrLf & "	OMSLSOrder.LSOrderCode,"
            strSQL += vbCrLf & "	OMSLSOrder.MakingDate,"
            strSQL += vbCrLf & "	ISNULL(DepPortNo.SiteNameC,'') As DepPortName,"
            strSQL += vbCrLf & "	ISNULL(ToStanding.SiteNameC,'') As ToStandingName,"
            strSQL += vbCrLf & "	OMSLSOrder.Model,"
            strSQL += vbCrLf & "	ISNULL(CustomerNo.ObjectNameC,'') As CustomerName,"
            strSQL += vbCrLf & "	ISNULL(ConsigneeNo.ObjectNameC,'') As ConsigneeName	"
            strSQL += vbCrLf & "From "
            strSQL += vbCrLf & "	OMSLSOrder  "
            strSQL += vbCrLf & "	Left Join MTSite As DepPortNo On OMSLSOrder.DepPortNo = DepPortNo.SiteNo"
            strSQL += vbCrLf & "	Left Join MTSite As ToStanding On OMSLSOrder.ToStanding = ToStanding.SiteNo"
            strSQL += vbCrLf & "	Left Join MTObject As CustomerNo On OMSLSOrder.CustomerNo = CustomerNo.ObjectNo"
            strSQL += vbCrLf & "	Left Join MTObject As ConsigneeNo On OMSLSOrder.ConsigneeNo = ConsigneeNo.ObjectNo"
            ' The always-true condition lets every optional filter start with "And", whichever
            ' filters are present.
            strSQL += vbCrLf & "Where 1 =1 "

            ' Text filters are substring matches, e.g. "A12" matches "XA123"; EntrustedCode
            ' filters ShipperContractCode and CustomerCode filters ConsigneeContractCode.
            If strLSOrderCode <> "" Then
                strSQL += vbCrLf & "	And OMSLSOrder.LSOrderCode like '%" & Replace(strLSOrderCode, "'", "''") & "%'"
            End If
            If strEntrustedCode <> "" Then
                strSQL += vbCrLf & "	And OMSLSOrder.ShipperContractCode like '%" & Replace(strEntrustedCode, "'", "''") & "%'"
            End If
            If strCustomerCode <> "" Then
                strSQL += vbCrLf & "	And OMSLSOrder.ConsigneeContractCode like '%" & Replace(strCustomerCode, "'", "''") & "%'"
            End If
            If strCustomerName <> "" Then
                ' Name and site filters test the joined lookup columns, so an order with no
                ' matching lookup row is excluded whenever that filter is given.
                strSQL += vbCrLf & "	And CustomerNo.ObjectNameC like '%" & Replace(strCustomerName, "'", "''") & "%'"
            End If
            If strConsigneeName <> "" Then
                strSQL += vbCrLf & "	And ConsigneeNo.ObjectNameC like '%" & Replace(strConsigneeName, "'", "''") & "%'"
            End If
            If strSendSite <> "" Then
                strSQL += vbCrLf & "	And DepPortNo.SiteNameC like '%" & Replace(strSendSite, "'", "''") & "%'"
            End If
            If strArriveSite <> "" Then
                strSQL += vbCrLf & "	And ToStanding.SiteNameC like '%" & Replace(strArriveSite, "'", "''") & "%'"
            End If
            ' Unlike the text filters, OverFlag must equal the database function's result exactly.
            If strOverFlag <> "" Then
                strSQL += vbCrLf & "	And dbo.Fun_OMSFinFlag(OMSLSOrder.OMSLSOrderID) = '" & Replace(strOverFlag, "'", "''") & "'"
            End If
            ' Dates go to the database as text and both bounds are inclusive; supplying only one
            ' bound leaves the range open on the other side.
            If strStartMakingDate <> "" Then
                strSQL += vbCrLf & "	And OMSLSOrder.MakingDate>= '" & Replace(strStartMakingDate, "'", "''") & "'"
            End If
            If strEndMakingDate <> "" Then
                strSQL += vbCrLf & "	And OMSLSOrder.MakingDate<= '" & Replace(strEndMakingDate, "'", "''") & "'"
            End If

            oJSONToken = objJs.Item(SubMakeInKeyWord("page"))
            Dim intpage As Integer = 0
            ' Page values pass through SB_MyVal and CInt, and an absent key leaves 0.
            If oJSONToken IsNot Nothing Then intpage = CInt(G_objService.SB_MyVal(oJSONToken.ToString()))
            oJSONToken = objJs.Item(SubMakeInKeyWord("pageSize"))
            Dim intpageSize As Integer = 0
            If oJSONToken IsNot Nothing Then intpageSize = CInt(G_objService.SB_MyVal(oJSONToken.ToString()))
            ' The whole filtered result is fetched first and only then handed to GetPagedTable;
            ' the SQL has no Order By, so row order is whatever the database returns.
            dt = GetPagedTable(G_objService.DB_ExecSelectSQLTable(strSQL, False), intpage, intpageSize)


            oResult.OK = True
            oResult.MainKey = strMyOpenID
            ' Newtonsoft serializes a DataTable as an array of objects keyed by column name.
            oResult.DataContent = JsonConvert.SerializeObject(dt)
            ' MainID is set to 1 on every success path in this module.
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            ' Parse, cast and database errors all end here, with the exception text appended to
            ' the fixed message.
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口API.OMS数据异常！" & ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Takes the OpenID directly rather than from JSON; the order ID is compared to OMSLSOrderID as
    ''' a quoted string.
    ''' </summary>
    Function SubGetOMSItem(ByVal G_objService As SysServer, strMyOpenID As String, strOMSLSOrderID As String, ByRef oResult As EDIResult) As Boolean
        Try

            Dim strSQL As String = ""
            Dim dt As DataTable = Nothing

            strSQL = "Select * From MP_User Where Openid='" & Replace(strMyOpenID, "'", "''") & "'"
            dt = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' No Nothing check here: a missing table would throw, and the Catch would report it as
            ' a failure.
            If dt.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If

            strSQL = ""
            strSQL += vbCrLf & "Select "
            ' OverFlag comes from the same function that SubGetOMS filters on, so the list filter
            ' and this field agree.
            strSQL += vbCrLf & "	dbo.Fun_OMSFinFlag(OMSLSOrder.OMSLSOrderID) As OverFlag, "
            strSQL += vbCrLf & "	OMSLSOrder.LSOrderCode, "
            strSQL += vbCrLf & "	OMSLSOrder.ShipperContractCode, "
            strSQL += vbCrLf & "	OMSLSOrder.ConsigneeContractCode, "
            strSQL += vbCrLf & "	ISNULL(CustomerNo.ObjectNameC,'') As CustomerName, "
            strSQL += vbCrLf & "	ISNULL(ConsigneeNo.ObjectNameC,'') As ConsigneeName,"
            strSQL += vbCrLf & "	ISNULL(DepPortNo.SiteNameC,'') As DepPortName, "
            strSQL += vbCrLf & "	ISNULL(ToStanding.SiteNameC,'') As ToStandingName, "
            strSQL += vbCrLf & "	OMSLSOrder.Model,"
            strSQL += vbCrLf & "	OMSLSOrder.Note,"
            strSQL += vbCrLf & "	OMSLSOrder.Note2,"
            strSQL += vbCrLf & "	OMSLSOrder.RcvQtyCount,"
            strSQL += vbCrLf & "	OMSLSOrder.AirSeaType,"
            strSQL += vbCrLf & "	OMSLSOrder.SignedQuantity,"
            ' Nulls count as 0, e.g. SignedQuantity 10 and RcvQtyCount 4 give 6, while a null
            ' SignedQuantity with RcvQtyCount 3 gives -3.
            strSQL += vbCrLf & "	(isnull(OMSLSOrder.SignedQuantity,0)-isnull(OMSLSOrder.RcvQtyCount,0)) Qty,"
            strSQL += vbCrLf & "	OMSLSOrder.MakingDate,"
            strSQL += vbCrLf & "	dbo.Fun_FMSSUMTonageCount(OMSLSOrder.OMSLSOrderID) As weight"
            strSQL += vbCrLf & "From "
            strSQL += vbCrLf & "	OMSLSOrder  "
            strSQL += vbCrLf & "	Left Join MTSite As DepPortNo On OMSLSOrder.DepPortNo = DepPortNo.SiteNo"
            strSQL += vbCrLf & "	Left Join MTSite As ToStanding On OMSLSOrder.ToStanding = ToStanding.SiteNo"
            strSQL += vbCrLf & "	Left Join MTObject As CustomerNo On OMSLSOrder.CustomerNo = CustomerNo.ObjectNo"
            strSQL += vbCrLf & "	Left Join MTObject As ConsigneeNo On OMSLSOrder.ConsigneeNo = ConsigneeNo.ObjectNo"
            strSQL += vbCrLf & "Where OMSLSOrder.OMSLSOrderID='" & Replace(strOMSLSOrderID, "'", "''") & "'"
            dt = G_objService.DB_ExecSelectSQLTable(strSQL, False)


            ' An ID with no matching order still succeeds, with an empty JSON array as
            ' DataContent.
            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = JsonConvert.SerializeObject(dt)
            oResult.MainID = 1
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口API.OMS数据异常！" & ex.Message
            Return False
        End Try


    End Function

End Module
