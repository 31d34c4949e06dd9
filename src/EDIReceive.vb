' Holds the request and reply objects of the EDI exchange. EDIReceive carries one incoming call's
' type, method, client numbers, keys, note, a ten-slot parameter array and an image, and is bound
' to a connected SysServer through SetService. EDIResult gathers an outcome (status, message,
' codes, keys, up to ten extra key/value pairs) and writes it as a JSON reply with Newtonsoft's
' JsonTextWriter. Its Make* methods also read or wrap JSON that came back from elsewhere and store
' the wrapped text in DataContent. MakeResult and MakeResult_Api then emit that text raw when they
' are called with a non-zero op type.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports AWSysBase

''' <summary>
''' Plain holder of one received call; apart from SetService, every member only stores or returns a
''' value.
''' </summary>
Public Class EDIReceive
    Inherits SysBaseCargo

    Private lEDIType As Integer = 0
    Private strMethod As String = ""
    Private strClientNo As String = ""
    Private strClientCustomerNo As String = ""
    Private strDataContent As String = ""
    Private strKeyID As String = ""
    Private strMainKey As String = ""
    Private strNote As String = ""
    Private strFlowNo As String = ""
    ''' <summary>
    ''' Ten slots, indexes 0 to 9, reached only through the default EDIPara property.
    ''' </summary>
    Private ArrPara(9) As String
    Private MyImg As System.Drawing.Image
    ''' <summary>
    ''' The service is stored into G_objService only when its database is connected. False leaves
    ''' any service set earlier in place, so callers should check the result before using the
    ''' object.
    ''' </summary>
    Public Function SetService(ByVal objSvc As SysServer) As Boolean
        If objSvc.DB_IsConnect Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function

    '接收的类型
    Public Property EDIType As Integer
        Get
            Return lEDIType
        End Get
        Set(ByVal value As Integer)
            lEDIType = value
        End Set
    End Property

    Public Property Method As String
        Get
            Return strMethod
        End Get
        Set(ByVal value As String)
            strMethod = value
        End Set
    End Property

    Public Property ClientNo As String
        Get
            Return strClientNo
        End Get
        Set(ByVal value As String)
            strClientNo = value
        End Set
    End Property

    Public Property ClientCustomerNo As String
        Get
            Return strClientCustomerNo
        End Get
        Set(ByVal value As String)
            strClientCustomerNo = value
        End Set
    End Property

    Public Property DataContent As String
        Get
            Return strDataContent
        End Get
        Set(ByVal value As String)
            strDataContent = value
        End Set
    End Property


    Public Property KeyID As String
        Get
            Return strKeyID
        End Get
        Set(ByVal value As String)
            strKeyID = value
        End Set
    End Property

    Public Property MainKey As String
        Get
            Return strMainKey
        End Get
        Set(ByVal value As String)
            strMainKey = value
        End Set
    End Property

    Public Property FlowNo As String
        Get
            Return strFlowNo
        End Get
        Set(ByVal value As String)
            strFlowNo = value
        End Set
    End Property

    Public Property Note As String
        Get
            Return strNote
        End Get
        Set(ByVal value As String)
            strNote = value
        End Set
    End Property
    ''' <summary> 参数型
    ''' </summary>
    ''' <param name="lIndex"></param>     
    Default Public Property EDIPara(ByVal lIndex As Object) As String
        Get
            EDIPara = ArrPara(lIndex)
        End Get
        Set(ByVal Value As String)
            ArrPara(lIndex) = Value
        End Set
    End Property

    Public Property Img As System.Drawing.Image
        Get
            Return MyImg
        End Get
        Set(ByVal value As System.Drawing.Image)
            MyImg = value
        End Set
    End Property

End Class


''' <summary>
''' Result of one EDI operation. The fields are filled by the setters, by AddRetPara or by one of
''' the Make* parsers, and are read back as text by MakeResult or MakeResult_Api.
''' </summary>
Public Class EDIResult
    Private bResult As Boolean = False
    Private strErrorMsg As String = ""

    Private strErrCode As String = ""
    ''' <summary>
    ''' -1 means no record id has been set. MakeLoadResult overwrites it only when the reply has
    ''' RetID.
    ''' </summary>
    Private lMainID As Integer = -1
    Private strMainKey As String = ""
    Private strFlowNo As String = ""
    Private lFlag As Integer = 0
    ''' <summary>
    ''' Count of filled rows in ArrPara. It is the next free row and only grows.
    ''' </summary>
    Private lParaCount As Integer = 0
    ''' <summary>
    ''' Ten key/value rows: column 0 holds the key and column 1 holds the value.
    ''' </summary>
    Private ArrPara(9, 1) As String
    Private strDataContent As String = ""

    Public Property ErrorMessage As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal value As String)
            strErrorMsg = value
        End Set
    End Property

    Public Property OK() As Boolean
        Get
            Return bResult
        End Get
        Set(ByVal value As Boolean)
            bResult = value
        End Set
    End Property

    Public Property MainID As Integer
        Get
            Return lMainID
        End Get
        Set(ByVal value As Integer)
            lMainID = value
        End Set
    End Property

    Public Property MainKey As String
        Get
            Return strMainKey
        End Get
        Set(ByVal value As String)
            strMainKey = value
        End Set
    End Property

    Public Property FlowNo As String
        Get
            Return strFlowNo
        End Get
        Set(ByVal value As String)
            strFlowNo = value
        End Set
    End Property

    Public Property ErrorCode As String
        Get
            Return strErrCode
        End Get
        Set(ByVal value As String)
            strErrCode = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as a String but stored as an Integer. A set converts the text, so "3" is kept as 3
    ''' and reads back as "3".
    ''' </summary>
    Public Property Flag As String
        Get
            Return lFlag
        End Get
        Set(ByVal value As String)
            lFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Appends one pair at row lParaCount. With 10 rows, the eleventh call raises an index
    ''' exception, and the same key added twice is written twice into the reply.
    ''' </summary>
    Public Sub AddRetPara(ByVal strKey As String, ByVal strValue As String)
        ArrPara(lParaCount, 0) = strKey
        ArrPara(lParaCount, 1) = strValue
        lParaCount += 1
    End Sub

    Public Property DataContent As String
        Get
            Return strDataContent
        End Get
        Set(ByVal value As String)
            strDataContent = value
        End Set
    End Property

    ''' <summary>
    ''' With lOpType 0 it builds the standard reply object, RetStatus "1" or "0" followed by the
    ''' message, code, id, order code and flow number. Any other value writes DataContent unchanged,
    ''' which may be empty or text that is not JSON.
    ''' </summary>
    Public Function MakeResult(ByVal lOpType As Integer) As String
        Dim oStringWriter As New System.IO.StringWriter()
        Dim jtW As New Newtonsoft.Json.JsonTextWriter(oStringWriter)

        If lOpType = 0 Then
            jtW.WriteStartObject()
            jtW.WritePropertyName("RetStatus")
            If bResult = True Then
                jtW.WriteValue("1")
            Else
                jtW.WriteValue("0")
            End If
            jtW.WritePropertyName("RetMsg")
            jtW.WriteValue(strErrorMsg)
            jtW.WritePropertyName("RetMsgCode")
            jtW.WriteValue(strErrCode)
            jtW.WritePropertyName("RetID")
            jtW.WriteValue(lMainID)
            jtW.WritePropertyName("RetOrderCode")
            jtW.WriteValue(strMainKey)
            jtW.WritePropertyName("RetFlowNo")
            jtW.WriteValue(strFlowNo)
            For lI = 0 To lParaCount - 1
                ' Keys go out lower-cased, so AddRetPara("BillNo","A1") appears as "billno":"A1".
                jtW.WritePropertyName(ArrPara(lI, 0).ToLower)
                jtW.WriteValue(ArrPara(lI, 1))
            Next
            jtW.WriteEndObject()
        Else
            jtW.WriteRaw(strDataContent)
        End If
        jtW.Flush()
        ' Flush pushes the writer's buffered text into the StringWriter before it is read.
        Return oStringWriter.GetStringBuilder().ToString()
    End Function

    '企业API 返回
    Public Function MakeResult_Api(ByVal lOpType As Integer) As String
        Dim oStringWriter As New System.IO.StringWriter()
        Dim jtW As New Newtonsoft.Json.JsonTextWriter(oStringWriter)

        If lOpType = 0 Then
            jtW.WriteStartObject()
            jtW.WritePropertyName("RetStatus")
            If bResult = True Then
                jtW.WriteValue("1")
            Else
                jtW.WriteValue("0")
            End If
            jtW.WritePropertyName("RetMsg")
            jtW.WriteValue(strErrorMsg)
            jtW.WritePropertyName("RetMsgCode")
            jtW.WriteValue(strErrCode)
            jtW.WriteEndObject()
        Else
            ' With a non-zero op type and nothing in DataContent, it falls back to the status
            ' object, so the reply is never empty. For example, OK=False with empty DataContent
            ' gives {"RetStatus":"0","RetMsg":"","RetMsgCode":""}.
            If strDataContent = "" Then
                jtW.WriteStartObject()
                jtW.WritePropertyName("RetStatus")
                If bResult = True Then
                    jtW.WriteValue("1")
                Else
                    jtW.WriteValue("0")
                End If
                jtW.WritePropertyName("RetMsg")
                jtW.WriteValue(strErrorMsg)
                jtW.WritePropertyName("RetMsgCode")
                jtW.WriteValue(strErrCode)
                jtW.WriteEndObject()
            Else
                jtW.WriteRaw(strDataContent)
            End If
        End If
        jtW.Flush()
        Return oStringWriter.GetStringBuilder().ToString()
    End Function

    ''' <summary>
    ''' Loads a reply in the standard shape back into this object. Only keys that are present
    ''' overwrite fields; absent keys leave earlier values, including the defaults, as they were. It
    ''' returns True once the text parses, even if no key matched.
    ''' </summary>
    Public Function MakeLoadResult(ByVal G_objService As SysServer, ByVal strJson As String, ByVal strAttKeys As String) As Boolean
        Try
            ' The result of DeserializeObject is cast to JObject, so a top-level JSON array or
            ' invalid text ends in the catch and returns False.
            Dim objJson As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strJson)
            Dim jToken As Newtonsoft.Json.Linq.JToken
            jToken = objJson.Item("RetStatus")
            If Not jToken Is Nothing Then
                ' A RetStatus whose SB_MyVal value is above zero counts as success; "1" gives
                ' True, while "0" or any other text with no positive value gives False.
                If G_objService.SB_MyVal(jToken.ToString) > 0 Then
                    bResult = True
                Else
                    bResult = False
                End If
            End If

            jToken = objJson.Item("RetMsg")
            If Not jToken Is Nothing Then
                strErrorMsg = jToken.ToString
            End If

            jToken = objJson.Item("RetMsgCode")
            If Not jToken Is Nothing Then
                strErrCode = jToken.ToString
            End If

            jToken = objJson.Item("RetOrderCode")
            If Not jToken Is Nothing Then
                strMainKey = jToken.ToString
            End If

            jToken = objJson.Item("RetFlowNo")
            If Not jToken Is Nothing Then
                strFlowNo = jToken.ToString
            End If

            jToken = objJson.Item("RetID")
            If Not jToken Is Nothing Then
                lMainID = G_objService.SB_MyVal(jToken.ToString)
            End If

            Return True
        Catch ex As Exception
            ' The debug entry carries the whole input JSON so a failed reply can be seen in the
            ' log.
            G_objService.Sys_WriteDebug("EDIResult-MakeLoadResult", ex.Message & " Json=" & strJson)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a login reply with errcode/errmsg on failure or session_key/openid on success. On
    ''' success it builds a RetStatus/RetMsg/RetData reply in DataContent. The Boolean result is
    ''' returned through a String return type, so callers get "True" or "False".
    ''' </summary>
    Public Function MakeResult_CodeLogin(ByVal G_objService As SysServer, ByVal strJson As String) As String
        Try
            Dim objJson As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strJson)
            Dim jToken As Newtonsoft.Json.Linq.JToken
            jToken = objJson.Item("errcode")
            If Not jToken Is Nothing Then
                ' Only a positive errcode clears bResult; errcode 0 leaves bResult at whatever it
                ' held before, which is False for a new object.
                If G_objService.SB_MyVal(jToken.ToString) > 0 Then
                    bResult = False
                End If
                jToken = objJson.Item("errmsg")
                If Not jToken Is Nothing Then
                    strErrorMsg = jToken.ToString
                End If
            Else
                Dim oStringWriter As New System.IO.StringWriter()
                bResult = True
                Dim jtW As New Newtonsoft.Json.JsonTextWriter(oStringWriter)
                jtW.WriteStartObject()
                jtW.WritePropertyName("RetStatus")
                jtW.WriteValue("1")
                jtW.WritePropertyName("RetMsg")
                jtW.WriteValue("")
                jtW.WritePropertyName("RetData") : jtW.WriteStartObject()

                jtW.WritePropertyName("session_key")
                ' If session_key or openid is missing, Item returns Nothing and ToString throws,
                ' so the catch returns False and DataContent stays unchanged.
                jtW.WriteValue(objJson.Item("session_key").ToString)
                jtW.WritePropertyName("openid")
                jtW.WriteValue(objJson.Item("openid").ToString)

                jtW.WritePropertyName("FlagStatus")
                Dim strSQL As String = ""
                Dim dt As DataTable = Nothing
                ' Single quotes in the openid are doubled before it is placed in the SQL string
                ' literal.
                strSQL = "Select * From MP_User Where Openid='" & objJson.Item("openid").ToString.Replace("'", "''") & "'"
                dt = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                ' FlagStatus is "1" when at least one MP_User row has this openid and "0"
                ' otherwise.
                If dt.Rows.Count > 0 Then
                    jtW.WriteValue("1")
                Else
                    jtW.WriteValue("0")
                End If


                ' The first call closes RetData and the second closes the outer object.
                jtW.WriteEndObject()
                jtW.WriteEndObject()
                jtW.Flush()
                strDataContent = oStringWriter.GetStringBuilder().ToString
            End If
            Return bResult
        Catch ex As Exception
            ' This method, like the next two, logs under the same "EDIResult-MakeLoadResult"
            ' label.
            G_objService.Sys_WriteDebug("EDIResult-MakeLoadResult", ex.Message & " Json=" & strJson)
            Return False
        End Try
    End Function

    '获取手机号
    Public Function MakeResult_GetPhoneNumber(ByVal G_objService As SysServer, ByVal strJson As String) As String
        Try
            Dim objJson As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(strJson)
            Dim jToken As Newtonsoft.Json.Linq.JToken
            jToken = objJson.Item("errcode")
            If Not jToken Is Nothing Then
                If G_objService.SB_MyVal(jToken.ToString) > 0 Then
                    bResult = False
                End If
                jToken = objJson.Item("errmsg")
                If Not jToken Is Nothing Then
                    strErrorMsg = jToken.ToString
                End If
            Else
                Dim oStringWriter As New System.IO.StringWriter()
                bResult = True
                Dim jtW As New Newtonsoft.Json.JsonTextWriter(oStringWriter)
                jtW.WriteStartObject()
                jtW.WritePropertyName("RetStatus")
                jtW.WriteValue("1")
                jtW.WritePropertyName("RetMsg")
                jtW.WriteValue("")
                jtW.WritePropertyName("RetData") : jtW.WriteStartObject()

                jtW.WritePropertyName("phoneNumber")
                jtW.WriteValue(objJson.Item("phoneNumber").ToString)
                jtW.WritePropertyName("purePhoneNumber")
                jtW.WriteValue(objJson.Item("purePhoneNumber").ToString)
                jtW.WritePropertyName("countryCode")
                jtW.WriteValue(objJson.Item("countryCode").ToString)

                jtW.WriteEndObject()
                jtW.WriteEndObject()
                jtW.Flush()
                strDataContent = oStringWriter.GetStringBuilder().ToString
            End If
            Return bResult
        Catch ex As Exception
            G_objService.Sys_WriteDebug("EDIResult-MakeLoadResult", ex.Message & " Json=" & strJson)
            Return False
        End Try
    End Function
    '处理json数据
    Public Function MakeResult_Josn(ByVal G_objService As SysServer, ByVal strJson As String, ByVal lJObject As Integer) As String
        Try
            If lJObject = 1 Then
                ' A table of one row is sent as that row: [{"a":1}] becomes {"a":1}. Other
                ' JSON is sent as it is.
                Dim oArray As Newtonsoft.Json.Linq.JArray = TryCast(Newtonsoft.Json.Linq.JToken.Parse(strJson), Newtonsoft.Json.Linq.JArray)
                ' The text is trimmed and its first and last characters, the brackets, are cut
                ' off. When lJObject is 1, text that does not parse throws and returns False.
                If oArray IsNot Nothing AndAlso oArray.Count = 1 Then strJson = strJson.Trim().Substring(1, strJson.Trim().Length - 2)
            End If

            Dim oStringWriter As New System.IO.StringWriter()
            bResult = True
            Dim jtW As New Newtonsoft.Json.JsonTextWriter(oStringWriter)
            jtW.WriteStartObject()
            jtW.WritePropertyName("RetStatus")
            jtW.WriteValue("1")
            jtW.WritePropertyName("RetMsg")
            jtW.WriteValue("")
            ' A placeholder string is written because JsonTextWriter would quote and escape the
            ' JSON if it were written as a value.
            jtW.WritePropertyName("RetData") : jtW.WriteValue("替换CaogoWeb")

            jtW.WriteEndObject()
            jtW.Flush()
            strDataContent = oStringWriter.GetStringBuilder().ToString
            ' The quoted placeholder is swapped for the raw text. For example, strJson {"a":1}
            ' gives {"RetStatus":"1","RetMsg":"","RetData":{"a":1}}.
            strDataContent = strDataContent.Replace("""替换CaogoWeb""", strJson)
            Return bResult
        Catch ex As Exception
            ' The logged JSON is the text after a one-row table is unwrapped.
            G_objService.Sys_WriteDebug("EDIResult-MakeLoadResult", ex.Message & " Json=" & strJson)
            Return False
        End Try
    End Function
End Class
