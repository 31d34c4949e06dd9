Imports System.IO
Imports AWSysBase
Imports Newtonsoft.Json
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Newtonsoft.Json.Linq
Imports Fennoza.SysInterface.modEDICommon
Imports Fennoza.AWTruckMain
Module modMP_User

    Public Function SubAddUser(ByVal G_objService As SysServer, strMyOpenID As String, strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try
            ' Registers a user from a JSON payload and skips the insert when the OpenID already
            ' exists. An existing user and a newly inserted user both return True with OK set, so
            ' only ErrorMessage tells the two outcomes apart. strMyOpenID is passed by value, so
            ' the value read from the JSON changes only the local copy used for MainKey.
            strEDI = strEDI.Trim().TrimStart("["c)
            ' Together with TrimStart this removes every leading "[" and trailing "]". A
            ' one-element array such as [{"OpenID":"a"}] becomes the single object {"OpenID":"a"}.
            strEDI = strEDI.TrimEnd("]"c)
            ' An empty or literal null payload yields Nothing and is handled just below. Anything
            ' that parses to a non-object, such as a remaining array, fails the conversion to
            ' JObject and ends in the Catch block.
            Dim result1 As JObject = JsonConvert.DeserializeObject(strEDI)
            If result1 Is Nothing Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            ' Every key is passed through SubMakeInKeyWord before lookup. A missing key makes the
            ' JObject indexer return Nothing rather than throw.
            Dim vValue As JToken = result1(SubMakeInKeyWord("OpenID"))
            If Not vValue Is Nothing Then
                'openID
                strMyOpenID = G_objService.SB_MyTrim(vValue.ToString)

                Dim strSql As String = ""
                Dim oTmpDt As DataTable = Nothing

                ' The existence check runs before any other field is read. A duplicate OpenID
                ' therefore returns early even when Mobile is missing from the payload.
                strSql = "Select Id From MP_User Where Openid='" & SubSqlText(strMyOpenID) & "'"
                oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)

                If oTmpDt.Rows.Count > 0 Then
                    oResult.OK = True
                    oResult.MainKey = strMyOpenID
                    oResult.ErrorMessage = "已存在用户"
                    Return True
                End If


            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "Josn OpenID 数据为空"
                Return False
            End If
            '昵称(nickName)
            vValue = result1(SubMakeInKeyWord("NickName"))
            Dim strMyNickName As String = ""
            If Not vValue Is Nothing Then
                strMyNickName = G_objService.SB_MyTrim(vValue.ToString)
            End If
            '头像(avatarUrl)
            vValue = result1(SubMakeInKeyWord("Avatar"))
            Dim strMyAvatar As String = ""
            If Not vValue Is Nothing Then
                strMyAvatar = G_objService.SB_MyTrim(vValue.ToString)
            End If
            '性别(gender)
            vValue = result1(SubMakeInKeyWord("Gender"))
            ' Gender defaults to 0 when the key is absent. Otherwise the token text goes through
            ' SB_MyVal.
            Dim iMyGender As Integer = 0
            If Not vValue Is Nothing Then
                iMyGender = G_objService.SB_MyVal(vValue.ToString)
            End If
            '手机号(Mobile)
            vValue = result1(SubMakeInKeyWord("Mobile"))
            ' Besides OpenID, Mobile is the only field whose absence rejects the request;
            ' NickName, Avatar and Gender fall back to empty or 0. Only a missing key is refused,
            ' so an empty Mobile string is accepted.
            Dim strMyMobile As String = ""
            If Not vValue Is Nothing Then
                strMyMobile = G_objService.SB_MyTrim(vValue.ToString)
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "Josn Mobile 数据为空"
                Return False
            End If

            Dim strSql1 As String = ""
            strSql1 = ""
            ' The INSERT is built line by line with vbCrLf separators. Every text value goes
            ' through SubSqlText, so a nickname O'Neil is written into the statement as 'O''Neil'.
            strSql1 = strSql1 + vbCrLf + "INSERT INTO [MP_User]"
            strSql1 = strSql1 + vbCrLf + "	([OpenId]"
            strSql1 = strSql1 + vbCrLf + "	,[NickName]"
            strSql1 = strSql1 + vbCrLf + "	,[Avatar]"
            strSql1 = strSql1 + vbCrLf + "	,[Gender]"
            strSql1 = strSql1 + vbCrLf + "	,[Mobile]"
            strSql1 = strSql1 + vbCrLf + "	,[IsDeleted]"
            strSql1 = strSql1 + vbCrLf + "	,[CreationTime]"
            strSql1 = strSql1 + vbCrLf + "	,[CreatorUserId])"
            strSql1 = strSql1 + vbCrLf + "VALUES"
            strSql1 = strSql1 + vbCrLf + "	('" & SubSqlText(strMyOpenID) & "',"
            strSql1 = strSql1 + vbCrLf + "	'" & SubSqlText(strMyNickName) & "',"
            strSql1 = strSql1 + vbCrLf + "	'" & SubSqlText(strMyAvatar) & "',"
            ' Gender is inserted as a quoted number such as '1'. IsDeleted is written as the
            ' literal 'False' and CreatorUserId as '0'.
            strSql1 = strSql1 + vbCrLf + "	'" & iMyGender & "',"
            strSql1 = strSql1 + vbCrLf + "	'" & SubSqlText(strMyMobile) & "',"
            strSql1 = strSql1 + vbCrLf + "	'False',"
            ' Now() is concatenated as text, so the stored timestamp uses the formatting of the
            ' server's current culture.
            strSql1 = strSql1 + vbCrLf + "	'" & Now() & "',"
            strSql1 = strSql1 + vbCrLf + "	'0')"

            ' A result of 0 from DB_ExecUpdateSQL is taken to mean that no row was inserted.
            If G_objService.DB_ExecUpdateSQL(strSql1, False) = 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "新增用户失败"
                Return False
            Else
                oResult.OK = True
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "新增成功"
                Return True
            End If
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "API.GetUser接口异常！" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one user by the OpenID argument and returns the matching MP_User rows as JSON in
    ''' DataContent. strEDI is not read.
    ''' </summary>
    Public Function SubGetUser(ByVal G_objService As SysServer, strMyOpenID As String, strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try

            ' An empty OpenID is rejected before any query runs. A Nothing OpenID throws on Length
            ' and is reported through the Catch block.
            If strMyOpenID.Length <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "OpenID参数错误！"
                Return False
            End If

            Dim strSql As String = ""
            Dim oTmpDt As DataTable = Nothing
            strSql = "Select * From MP_User Where Openid='" & SubSqlText(strMyOpenID) & "'"
            oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)

            If oTmpDt.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If

            oResult.OK = True
            oResult.MainKey = strMyOpenID
            ' Newtonsoft serializes a DataTable as a JSON array with one object per row and column
            ' names as keys, so the caller receives [{...}] even for a single match.
            oResult.DataContent = JsonConvert.SerializeObject(oTmpDt)

            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = "API.GetUser接口异常！" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks a phone-number authorization result sent as JSON. On success it hands the session
    ''' key, encrypted data and iv to modWxOpen.MakeWxOpen and returns that function's output as
    ''' DataContent.
    ''' </summary>
    Public Function SubGetPhoneNumber_New(ByVal G_objService As SysServer, strMySessionKey As String, strMyJson As String, ByRef oResult As EDIResult) As Boolean
        Try


            Dim result1 As JObject = JsonConvert.DeserializeObject(strMyJson)
            If result1 Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If

            'errMSG
            Dim vValue As JToken = result1(SubMakeInKeyWord("errMsg"))
            If Not vValue Is Nothing Then
                ' The token must equal the exact text getPhoneNumber:ok. Any other errMsg value is
                ' echoed back in the failure message.
                If vValue = "getPhoneNumber:ok" Then

                    '获取sessionKey
                    vValue = result1(SubMakeInKeyWord("SessionKey"))
                    If Not vValue Is Nothing Then
                        If vValue.ToString <> "" Then
                            strMySessionKey = G_objService.SB_MyTrim(vValue.ToString)
                        Else
                            oResult.OK = False
                            oResult.ErrorMessage = "SessionKey 不可为空"
                            Return False
                        End If
                    Else
                        oResult.OK = False
                        oResult.ErrorMessage = "不存在SessionKey字段"
                        Return False
                    End If

                    '获取加密数据
                    vValue = result1(SubMakeInKeyWord("encryptedData"))
                    Dim encryptedData As String = ""
                    ' encryptedData and iv are not required. Missing keys leave empty strings, and
                    ' those are still passed to MakeWxOpen.
                    If Not vValue Is Nothing Then
                        encryptedData = G_objService.SB_MyTrim(vValue.ToString)
                    End If

                    '获取偏移数据
                    vValue = result1(SubMakeInKeyWord("iv"))
                    Dim ivData As String = ""
                    If Not vValue Is Nothing Then
                        ivData = G_objService.SB_MyTrim(vValue.ToString)
                    End If

                    '获取cloudID
                    vValue = result1(SubMakeInKeyWord("cloudID"))
                    Dim cloudID As String = ""
                    If Not vValue Is Nothing Then
                        cloudID = G_objService.SB_MyTrim(vValue.ToString)
                    End If

                    oResult.OK = True
                    oResult.DataContent = modWxOpen.MakeWxOpen(strMySessionKey, encryptedData, ivData)
                    oResult.ErrorMessage = ""

                    Return True
                Else
                    oResult.OK = False
                    oResult.ErrorMessage = "json数据失败。" & vValue.ToString
                    Return False
                End If
            End If
            ' Reached only when errMsg is absent. The raw JSON is appended to the message.
            oResult.OK = False
            oResult.ErrorMessage = "json数据解析错误" & strMyJson
            Return False

        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = "API.GetPhoneNumber接口异常！" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates selected columns of an existing MP_User row found by OpenID. Only fields whose JSON
    ''' values are present and non-empty are written, so a client can send a partial update.
    ''' </summary>
    Public Function MakeUpUser(ByVal G_objService As SysServer, strEDI As String, ByRef oResult As EDIResult) As Boolean
        Dim strMyFileFullName As String = modWxOpen.WXMakePicFileName(".jpg")
        Dim strFilePath As String = G_objService.DB_GetSystemValue(10216) & strMyFileFullName

        Try
            Dim strSql As String = ""
            Dim oTmpDt As DataTable = Nothing
            Dim result1 As JObject = JsonConvert.DeserializeObject(strEDI)
            If result1 Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            '检测数据完整性
            Dim vValue As JToken = result1(SubMakeInKeyWord("OpenID"))
            Dim strOpenID As String = ""
            If Not vValue Is Nothing Then
                strOpenID = vValue.ToString
                strSql = "Select * From MP_User Where Openid='" & SubSqlText(strOpenID) & "'"
                oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)

                ' The user row is loaded only to prove that it exists; none of its values are
                ' reused here.
                If oTmpDt.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = ""
                oResult.ErrorMessage = "OpenID 不可为空！！"
                Return False
            End If

            '2.开始修改
            Dim strSqlContent As String = ""

            '昵称(nickName)
            vValue = result1(SubMakeInKeyWord("NickName"))

            ' An empty string is treated like an absent key, so this method cannot clear a column
            ' to empty.
            If Not vValue Is Nothing AndAlso vValue.ToString <> "" Then
                If strSqlContent = "" Then
                    strSqlContent = "NickName='" & SubSqlText(vValue.ToString) & "'"
                Else
                    strSqlContent = strSqlContent & ",NickName='" & SubSqlText(vValue.ToString) & "'"
                End If
            End If
            '头像(avatarUrl)
            vValue = result1(SubMakeInKeyWord("Avatar"))

            If Not vValue Is Nothing AndAlso vValue.ToString <> "" Then
                If strSqlContent = "" Then
                    strSqlContent = "Avatar='" & SubSqlText(vValue.ToString) & "'"
                Else
                    strSqlContent = strSqlContent & ",Avatar='" & SubSqlText(vValue.ToString) & "'"
                End If
            End If
            '手机号(Mobile)
            vValue = result1(SubMakeInKeyWord("Mobile"))
            If Not vValue Is Nothing AndAlso vValue.ToString <> "" Then
                If strSqlContent = "" Then
                    strSqlContent = "Mobile='" & SubSqlText(vValue.ToString) & "'"
                Else
                    strSqlContent = strSqlContent & ",Mobile='" & SubSqlText(vValue.ToString) & "'"
                End If
            End If
            '真实姓名
            vValue = result1(SubMakeInKeyWord("RealName"))
            If Not vValue Is Nothing AndAlso vValue.ToString <> "" Then
                If strSqlContent = "" Then
                    strSqlContent = "RealName='" & SubSqlText(vValue.ToString) & "'"
                Else
                    strSqlContent = strSqlContent & ",RealName='" & SubSqlText(vValue.ToString) & "'"
                End If
            End If
            '身份证号
            vValue = result1(SubMakeInKeyWord("IDCard"))
            If Not vValue Is Nothing AndAlso vValue.ToString <> "" Then
                If strSqlContent = "" Then
                    strSqlContent = "IDCard='" & SubSqlText(vValue.ToString) & "'"
                Else
                    strSqlContent = strSqlContent & ",IDCard='" & SubSqlText(vValue.ToString) & "'"
                End If
            End If
            '身份证照片
            vValue = result1(SubMakeInKeyWord("IDPhoto"))
            ' IDPhoto replaces the stored value outright. MakeDeleteImage reads this column as a
            ' comma-separated list of stored image paths.
            If Not vValue Is Nothing AndAlso vValue.ToString <> "" Then
                If strSqlContent = "" Then
                    strSqlContent = "IDPhoto='" & SubSqlText(vValue.ToString) & "'"
                Else
                    strSqlContent = strSqlContent & ",IDPhoto='" & SubSqlText(vValue.ToString) & "'"
                End If
            End If


            ' When no field had a value, nothing is executed and the call fails with the same
            ' message as a failed update.
            If strSqlContent <> "" Then
                ' DB_ExecUpdateSQL's result, compared with 0 in SubAddUser, is converted to
                ' Boolean here, so any nonzero value counts as success.
                If G_objService.DB_ExecUpdateSQL("Update MP_User Set " & strSqlContent & " Where OpenId='" & SubSqlText(strOpenID) & "'", False) Then
                    oResult.OK = True
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "修改用户信息成功！"
                    Return True
                Else
                    oResult.OK = False
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "修改用户信息失败！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strOpenID
                oResult.ErrorMessage = "修改用户信息失败！"
                Return False
            End If


        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = "API.GetUser接口异常！" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves an uploaded image under a freshly generated .jpg name for an existing user. It returns
    ''' the stored path and the bare file name as JSON and does not change the MP_User row.
    ''' </summary>
    Public Function MakeUpImage(ByVal G_objService As SysServer, strMyOpenID As String, Img As Image, ByRef oResult As EDIResult) As Boolean

        ' These three values are computed before Try. An exception from WXMakePicFileName or
        ' DB_GetSystemValue therefore reaches the caller instead of being turned into an
        ' EDIResult.
        Dim strMyFileFullName As String = modWxOpen.WXMakePicFileName(".jpg")
        Dim strFilePath As String = G_objService.DB_GetSystemValue(10216) & strMyFileFullName
        ' Both paths end in the same file name but start with prefixes read under two different
        ' system-value keys. strFilePath is where the image is written; strFilePath_db is what the
        ' caller receives as ImgPath.
        Dim strFilePath_db As String = G_objService.DB_GetSystemValue(10215) & strMyFileFullName

        Try
            Dim strSql As String = ""
            Dim oTmpDt As DataTable = Nothing

            strSql = "Select * From MP_User Where Openid='" & SubSqlText(strMyOpenID) & "'"
            oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)


            If oTmpDt.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Return False
            End If

            ' The JSON reply is built only when UpImage reports success.
            If modWxOpen.UpImage(Img, strFilePath) Then
                Dim jsw As New StringWriter()
                Dim jw As New JsonTextWriter(jsw)
                ' The writer produces an object of the form
                ' {"ImgPath":"<prefix><name>","ImgName":"<name>"}, which is read back from the
                ' StringWriter's builder.
                jw.WriteStartObject()
                jw.WritePropertyName("ImgPath")
                jw.WriteValue(strFilePath_db)
                jw.WritePropertyName("ImgName")
                jw.WriteValue(strMyFileFullName)
                jw.WriteEndObject()
                jw.Flush()

                oResult.OK = True
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = ""
                oResult.DataContent = jsw.GetStringBuilder.ToString
                Return True
            Else
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "修改附件失败！"
                Return False
            End If

        Catch ex As Exception
            oResult.OK = False
            oResult.ErrorMessage = "API.GetUser接口异常！" & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes one image file named by ImgName for an existing user and removes its stored path
    ''' from that user's IDPhoto list.
    ''' </summary>
    Public Function MakeDeleteImage(ByVal G_objService As SysServer, strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try
            Dim strSql As String = ""
            Dim oTmpDt As DataTable = Nothing
            Dim result1 As JObject = JsonConvert.DeserializeObject(strEDI)
            If result1 Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim strOpenID As String = ""
            Dim vValue As JToken = result1(SubMakeInKeyWord("OpenID"))
            If Not vValue Is Nothing Then
                strOpenID = vValue.ToString
                strSql = "Select * From MP_User Where Openid='" & SubSqlText(strOpenID) & "'"
                oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)

                If oTmpDt.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = ""
                oResult.ErrorMessage = "OpenID 不可为空！！"
                Return False
            End If

            vValue = result1(SubMakeInKeyWord("ImgName"))
            ' Both paths use the same prefixes as MakeUpImage. strFilePath_db therefore has the
            ' same form as the ImgPath that MakeUpImage returns, which is what lets it match
            ' IDPhoto entries below.
            Dim strFilePath As String = G_objService.DB_GetSystemValue(10216) & G_objService.SB_MyTrim(vValue)
            Dim strFilePath_db As String = G_objService.DB_GetSystemValue(10215) & G_objService.SB_MyTrim(vValue)

            Dim aimg As String = ""

            If Not vValue Is Nothing AndAlso vValue.ToString <> "" Then
                ' The resolved file path must lie strictly inside the image folder. An ImgName
                ' such as ..\other.jpg resolves outside it and is refused with the not-found
                ' message.
                If Not SubPathInFolder(G_objService.DB_GetSystemValue(10216) & "", strFilePath) Then
                    oResult.OK = False
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "未检测到路径文件！"
                    Return False
                End If
                ' Dir returns an empty string when no file matches, so a name that passes the
                ' folder check but does not exist is also reported as not found.
                If Dir(strFilePath) <> "" Then
                    ' The file is deleted first, then the IDPhoto list is rewritten. The list is
                    ' rewritten only when the stored IDPhoto is non-empty.
                    Kill(strFilePath)
                    If G_objService.SB_MyTrim(oTmpDt.Rows(0)("IDPhoto")) <> "" Then
                        ' Rebuilds the list from positions 1 to the count given by
                        ' SB_SeperateGetCount, dropping every entry equal to strFilePath_db. For
                        ' example, a.jpg,b.jpg,c.jpg minus b.jpg gives a.jpg,c.jpg.
                        Dim iImgCount As Integer = G_objService.SB_SeperateGetCount(oTmpDt.Rows(0)("IDPhoto"), ",")
                        For i As Integer = 1 To iImgCount
                            Dim id_img As String = G_objService.SB_SeperateGetItem(oTmpDt.Rows(0)("IDPhoto"), i, ",")
                            ' A matching entry falls into the empty Then branch and is left out of
                            ' aimg.
                            If strFilePath_db = id_img Then

                            Else
                                If aimg = "" Then
                                    aimg = id_img
                                Else
                                    aimg = aimg & "," & id_img
                                End If
                            End If
                        Next
                        ' If every entry matched, aimg stays empty and IDPhoto is set to an empty
                        ' string.
                        G_objService.DB_ExecUpdateSQL("Update MP_User Set IDPhoto='" & SubSqlText(aimg) & "' Where OpenId='" & SubSqlText(strOpenID) & "'", False)
                    End If

                    oResult.OK = True
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "删除文件成功！"
                    Return True
                Else
                    oResult.OK = False
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "未检测到路径文件！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = strOpenID
                oResult.ErrorMessage = "ImgName 不可为空！！"
                Return False
            End If

        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口API.DeleteImg 异常！" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Registers a StandarCode as a new MTDriver record for an existing user. The mobile, nickname
    ''' and ID card values are copied from that user's MP_User row.
    ''' </summary>
    Public Function MakeDriverAdd(ByVal G_objService As SysServer, strEDI As String, ByRef oResult As EDIResult) As Boolean
        Try

            Dim result1 As JObject = JsonConvert.DeserializeObject(strEDI)
            If result1 Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析Json错误！"
                Return False
            End If
            Dim strSql As String = ""
            Dim oTmpDt As DataTable = Nothing
            '检测openID是否存在
            Dim vValue As JToken
            Dim strOpenID As String = ""
            vValue = result1(SubMakeInKeyWord("OpenID"))
            If Not vValue Is Nothing Then
                strOpenID = vValue.ToString
                strSql = "Select * From MP_User Where Openid='" & SubSqlText(strOpenID) & "'"
                oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)

                If oTmpDt.Rows.Count <= 0 Then
                    oResult.OK = False
                    oResult.MainKey = strOpenID
                    oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = ""
                oResult.ErrorMessage = "OpenID 不可为空！！"
                Return False
            End If

            '检测手机号
            Dim tmpMobile As String = G_objService.SB_MyTrim(oTmpDt.Rows(0)("Mobile"))
            If tmpMobile = "" Then
                oResult.OK = False
                oResult.MainKey = ""
                oResult.ErrorMessage = "用户手机号为空。请先绑定手机号！"
                Return False
            End If

            '获取车辆信息
            vValue = result1(SubMakeInKeyWord("StandarCode"))
            Dim StandarCode As String = ""
            If Not vValue Is Nothing Then
                StandarCode = G_objService.SB_MyTrim(vValue.ToString)

                Dim strSql1 As String = ""
                Dim oTmpDt1 As DataTable = Nothing
                ' A StandarCode may be registered once per mobile number; the same code under a
                ' different mobile passes this check.
                strSql1 = "Select DriverNo From MTDriver Where StandarCode = '" & SubSqlText(StandarCode) & "' and Mobile='" & SubSqlText(tmpMobile) & "'"
                oTmpDt1 = G_objService.DB_ExecSelectSQLTable(strSql1, False)

                If oTmpDt1.Rows.Count > 0 Then
                    oResult.OK = False
                    oResult.MainKey = ""
                    oResult.ErrorMessage = "你已经录入该车牌号！"
                    Return False
                End If
            Else
                oResult.OK = False
                oResult.MainKey = ""
                oResult.ErrorMessage = "StandarCode 不可为空！！"
                Return False
            End If


            '司机照片
            vValue = result1(SubMakeInKeyWord("DriverPic"))
            Dim strDriverPic As String = ""
            If Not vValue Is Nothing Then
                strDriverPic = G_objService.SB_MyTrim(vValue.ToString)
            End If

            Dim myMT As New AWTruckMain.MTDriver

            ' The service is attached before ClearData and the field assignments. SaveToDB then
            ' writes the record, and its ErrorMessage is appended to the reply on failure.
            myMT.SetService(G_objService)
            myMT.ClearData(False)

            ' The new DriverNo comes from SB_GetNextIndex for the MTDriver table's DriverNo
            ' column, with "0001" as its last argument.
            myMT.DriverNo = G_objService.SB_GetNextIndex("MTDriver", "DriverNo", "", "0001")
            myMT.StandarCode = StandarCode
            myMT.Mobile = tmpMobile
            ' NickName becomes DriverNameC and IDCard becomes IDCode, so values saved earlier
            ' through MakeUpUser flow into the driver record.
            myMT.DriverNameC = G_objService.SB_MyTrim(oTmpDt.Rows(0)("NickName"))
            myMT.IDCode = G_objService.SB_MyTrim(oTmpDt.Rows(0)("IDCard"))
            myMT.DriverPic = strDriverPic
            myMT.MakingDate = Now()
            If Not myMT.SaveToDB Then
                oResult.OK = False
                oResult.MainKey = ""
                oResult.ErrorMessage = "数据保存失败！请稍后再操作！" & myMT.ErrorMessage
                Return False
            End If
            oResult.OK = True
            oResult.MainKey = ""
            oResult.ErrorMessage = "操作成功！"
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = ""
            oResult.ErrorMessage = "接口:API.DriverAdd异常！" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists every MTDriver record whose Mobile equals the user's stored mobile, as a JSON array in
    ''' DataContent.
    ''' </summary>
    Public Function MakeDriverInfo(ByVal G_objService As SysServer, strMyOpenID As String, ByRef oResult As EDIResult) As Boolean
        Try

            If strMyOpenID.Length <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "OpenID参数错误！"
                ' Exit Try jumps past End Try to the end of the function. These early exits
                ' therefore return the Boolean default False, with the error fields already filled
                ' in.
                Exit Try
            End If

            Dim strSql As String = ""
            Dim oTmpDt As DataTable = Nothing
            strSql = "Select * From MP_User Where Openid='" & SubSqlText(strMyOpenID) & "'"
            oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)


            If oTmpDt.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Exit Try
            End If

            ' Only the six selected columns are returned. A user with no driver records gets []
            ' with OK set to True.
            strSql = "Select DriverNo,DriverNameC,StandarCode,IDCode,Mobile,DriverPic From MTDriver Where   Mobile='" & SubSqlText(G_objService.SB_MyTrim(oTmpDt.Rows(0)("Mobile"))) & "' "
            oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)


            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.DataContent = JsonConvert.SerializeObject(oTmpDt)

            Return True
        Catch ex As Exception
            ' This Catch sets no return value, so the function returns False.
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口:API.DriverInfo异常！" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Deletes a driver record by DriverNo, but only a record whose Mobile matches the caller's
    ''' stored mobile number.
    ''' </summary>
    Public Function MakeDriverDelete(ByVal G_objService As SysServer, strMyOpenID As String, strMyDriverNo As String, ByRef oResult As EDIResult) As Boolean
        Try

            If strMyOpenID.Length <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "OpenID参数错误！"
                Exit Try
            End If

            Dim strSql As String = ""
            Dim oTmpDt As DataTable = Nothing
            strSql = "Select * From MP_User Where Openid='" & SubSqlText(strMyOpenID) & "'"
            oTmpDt = G_objService.DB_ExecSelectSQLTable(strSql, False)


            If oTmpDt.Rows.Count <= 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "获取OpenID数据错误。未查询到用户信息！"
                Exit Try
            End If


            ' Because the DELETE matches both DriverNo and Mobile, a DriverNo registered under
            ' another mobile deletes nothing and takes the failure path below.
            strSql = "Delete MTDriver WHere DriverNo='" & SubSqlText(strMyDriverNo) & "' And Mobile='" & SubSqlText(G_objService.SB_MyTrim(oTmpDt.Rows(0)("Mobile"))) & "' "
            If G_objService.DB_ExecUpdateSQL(strSql, False) = 0 Then
                oResult.OK = False
                oResult.MainKey = strMyOpenID
                oResult.ErrorMessage = "删除车牌失败。请稍后操作！"
                Exit Try
            End If

            oResult.OK = True
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "删除成功！"
            Return True
        Catch ex As Exception
            oResult.OK = False
            oResult.MainKey = strMyOpenID
            oResult.ErrorMessage = "接口:API.DriverDelete异常！" & ex.Message
        End Try
    End Function

    '通过STR返回一个数组所做的SQL条件
    Public Function MakeUserAttSQL(ByVal strMyOpenID As String) As String
        ' Only builds the query text for this OpenID's MTAssociateUser rows; nothing is executed
        ' here.
        Return "Select * from MTAssociateUser Where OpenID='" & SubSqlText(strMyOpenID) & "'"
    End Function

    '判断文件路径是否位于指定目录之内
    Private Function SubPathInFolder(ByVal strBase As String, ByVal strPath As String) As Boolean
        ' An empty base falls back to the current directory. GetFullPath resolves . and ..
        ' segments, so the comparison works on absolute paths.
        Dim strFullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(strBase), ".", strBase))
        ' A trailing separator is added so that a sibling folder sharing the prefix, such as path
        ' C:\img2\a.jpg against base C:\img, does not match.
        If Not strFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso Not strFullBase.EndsWith(Path.AltDirectorySeparatorChar.ToString()) Then
            strFullBase = strFullBase & Path.DirectorySeparatorChar
        End If
        Dim strFullPath As String = Path.GetFullPath(strPath)
        ' The length check rejects the base folder itself, and the prefix match ignores case. With
        ' base C:\img\, path c:\IMG\a.jpg returns True, while C:\img\..\a.jpg resolves to C:\a.jpg
        ' and returns False.
        Return strFullPath.Length > strFullBase.Length AndAlso strFullPath.StartsWith(strFullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    'SQL字符串中的单引号转义
    Private Function SubSqlText(ByVal strValue As String) As String
        ' Nothing becomes an empty string, and each single quote is doubled so the value can sit
        ' inside a quoted SQL literal.
        If strValue Is Nothing Then Return ""
        Return strValue.Replace("'", "''")
    End Function

End Module
