''' <summary>Mini-program user and driver jobs (API.CodeLogin ... API.DeleteImg), seed src/Database/seed_api_users.sql.</summary>
Public Class MiniProgramUserTests
    ''' <summary>
    ''' Message the server returns when an OpenID matches no user; MonitorTests expects the same
    ''' text.
    ''' </summary>
    Private Const NotFound As String = "获取OpenID数据错误。未查询到用户信息！"

    ''' <summary>A unique text for keys (OpenID, mobile, plate, code).</summary>
    Private Shared Function Uid() As String
        ' Yields "t3" plus the first 16 hex digits of a new GUID, 18 characters in all, so rows
        ' left by earlier runs never clash with this run's keys.
        Return "t3" & Guid.NewGuid().ToString("N").Substring(0, 16)
    End Function

    ''' <summary>A new MP_User row; returns its OpenID.</summary>
    Private Shared Function NewUser(ByVal oService As SysServer, Optional ByVal strMobile As String = "", Optional ByVal strIDPhoto As String = "") As String
        Dim strOpenID As String = Uid()
        ' The nickname and ID card are fixed; DriverAddAddsPlatesAndRefusesARepeatedOne expects
        ' both copied onto the driver rows. Mobile and IDPhoto default to empty text when not
        ' given.
        oService.DB_Exec("INSERT INTO MP_User (OpenId,NickName,Mobile,IDCard,IDPhoto) VALUES (@p0,'张三',@p1,'310101199001011234',@p2)", strOpenID, strMobile, strIDPhoto)
        Return strOpenID
    End Function

    Private Shared Function RetData(ByVal oResult As EDIResult) As Newtonsoft.Json.Linq.JToken
        ' An empty or non-object DataContent makes JObject.Parse throw, so such a reply fails the
        ' test here rather than at a later assertion.
        Return Newtonsoft.Json.Linq.JObject.Parse(oResult.DataContent)("RetData")
    End Function

    <Fact>
    Public Sub CodeLoginGivesOpenIdAndSessionKeyAndWhetherTheUserExists()
        Dim oService As SysServer = Server()
        ' The WxJsCode2Session object is started on port 8631 before any login call and stopped in
        ' Finally, so the port is released even when an assertion fails.
        Dim oSignIn As New Fennoza.Partners.WxJsCode2Session(8631)
        oSignIn.Start()
        Try
            Dim strCode As String = Uid()
            ' The code goes in as MainKey; a fresh code whose OpenID has no user yet must give
            ' FlagStatus "0".
            Dim oData As Newtonsoft.Json.Linq.JToken = RetData(Exec(oService, "API.CodeLogin", strMainKey:=strCode))
            Assert.Equal("0", CStr(oData("FlagStatus")))
            ' Twenty-four Base64 characters encode 16 bytes, so the session key must be a 16-byte
            ' value.
            Assert.Equal(24, CStr(oData("session_key")).Length)
            ' AddUser gets one object here, while AddUserAddsTheUserOnce sends an array of one
            ' object; both forms are expected to succeed.
            Assert.True(Exec(oService, "API.AddUser", "{""OpenID"":""" & CStr(oData("openid")) & """,""Mobile"":""""}").OK)
            ' The same code is sent again; now that a user is stored for the returned OpenID,
            ' FlagStatus must read "1".
            Assert.Equal("1", CStr(RetData(Exec(oService, "API.CodeLogin", strMainKey:=strCode))("FlagStatus")))
            ' An empty code is refused through the reply's OK and error text, not through a
            ' FlagStatus.
            Dim oResult As EDIResult = Exec(oService, "API.CodeLogin", strMainKey:="")
            Assert.False(oResult.OK)
            Assert.Equal("invalid code", oResult.ErrorMessage)
        Finally
            oSignIn.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GetPhoneNumberDecryptsTheData()
        Dim strKey As String, strIV As String, strData As String
        ' Aes.Create defaults to CBC mode with PKCS7 padding, so the job must decrypt with those
        ' settings and the Base64 key and IV sent below.
        Using oAes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            ' A 128-bit key gives the 16-byte session key size the login test checks.
            oAes.KeySize = 128
            Dim arrPlain() As Byte = Text.Encoding.UTF8.GetBytes("{""phoneNumber"":""+86 13800138000"",""purePhoneNumber"":""13800138000"",""countryCode"":""86""}")
            strKey = Convert.ToBase64String(oAes.Key)
            strIV = Convert.ToBase64String(oAes.IV)
            strData = Convert.ToBase64String(oAes.CreateEncryptor().TransformFinalBlock(arrPlain, 0, arrPlain.Length))
        End Using
        ' The key travels as SessionKey beside encryptedData and iv, all three Base64.
        Dim oResult As EDIResult = Exec(Server(), "API.GetPhoneNumber", "{""errMsg"":""getPhoneNumber:ok"",""SessionKey"":""" & strKey & """,""encryptedData"":""" & strData & """,""iv"":""" & strIV & """}")
        Assert.True(oResult.OK)
        ' Only purePhoneNumber and countryCode are checked; the prefixed phoneNumber is not.
        Assert.Equal("13800138000", CStr(RetData(oResult)("purePhoneNumber")))
        Assert.Equal("86", CStr(RetData(oResult)("countryCode")))
    End Sub

    <Fact>
    Public Sub GetPhoneNumberWithoutSessionKeyIsRefused()
        ' With SessionKey absent the job must refuse with a message naming that field, whatever
        ' encryptedData and iv hold.
        Dim oResult As EDIResult = Exec(Server(), "API.GetPhoneNumber", "{""errMsg"":""getPhoneNumber:ok"",""encryptedData"":""AAAA"",""iv"":""AAAA""}")
        Assert.False(oResult.OK)
        Assert.Equal("不存在SessionKey字段", oResult.ErrorMessage)
    End Sub

    <Fact>
    Public Sub AddUserAddsTheUserOnce()
        Dim oService As SysServer = Server()
        Dim strOpenID As String = Uid()
        ' The body is an array of one object; the date-like NickName checks that the text is
        ' stored as given and not read as a date.
        Dim strData As String = "[{""OpenID"":""" & strOpenID & """,""NickName"":""12/25/2026"",""Gender"":1,""Mobile"":""13900000001""}]"
        Dim oResult As EDIResult = Exec(oService, "API.AddUser", strData)
        Assert.True(oResult.OK)
        Assert.Equal("新增成功", oResult.ErrorMessage)
        ' The same body again must still report OK, but with the already-exists message, and must
        ' add no second row.
        oResult = Exec(oService, "API.AddUser", strData)
        Assert.True(oResult.OK)
        Assert.Equal("已存在用户", oResult.ErrorMessage)
        Dim dt As DataTable = oService.DB_Query("SELECT NickName,Gender,Mobile,CreationTime FROM MP_User WHERE OpenId=@p0", strOpenID)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("12/25/2026", dt.Rows(0)("NickName"))
        Assert.Equal(1, CInt(dt.Rows(0)("Gender")))
        ' CreationTime is not sent, so it must be filled at insert and fall within the last
        ' minute.
        Assert.InRange(CDate(dt.Rows(0)("CreationTime")), Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub GetUserReturnsTheRow()
        Dim oService As SysServer = Server()
        Dim strOpenID As String = NewUser(oService, "13900000002")
        ' Square brackets in the nickname check that the value comes back as plain text.
        oService.DB_Exec("UPDATE MP_User SET NickName='[张三]' WHERE OpenId=@p0", strOpenID)
        ' The OpenID goes in as MainKey, not in a JSON body.
        Dim oResult As EDIResult = Exec(oService, "API.GetUser", strMainKey:=strOpenID)
        Assert.True(oResult.OK)
        Assert.Equal(strOpenID, CStr(RetData(oResult)("OpenId")))
        Assert.Equal("[张三]", CStr(RetData(oResult)("NickName")))
        Assert.Equal("13900000002", CStr(RetData(oResult)("Mobile")))
    End Sub

    <Fact>
    Public Sub UnknownOpenIdIsRefused()
        ' A fresh Uid has no MP_User row, so the not-found message must come back.
        Dim oResult As EDIResult = Exec(Server(), "API.GetUser", strMainKey:=Uid())
        Assert.False(oResult.OK)
        Assert.Equal(NotFound, oResult.ErrorMessage)
    End Sub

    <Fact>
    Public Sub UpUserChangesTheNames()
        Dim oService As SysServer = Server()
        Dim strOpenID As String = NewUser(oService)
        ' RealName gets a date-like text that must be kept exactly as written.
        Dim oResult As EDIResult = Exec(oService, "API.UpUser", "{""OpenID"":""" & strOpenID & """,""NickName"":""王师傅"",""RealName"":""3/4/5""}")
        Assert.True(oResult.OK)
        Assert.Equal("修改用户信息成功！", oResult.ErrorMessage)
        Dim dr As DataRow = oService.DB_Query("SELECT NickName,RealName FROM MP_User WHERE OpenId=@p0", strOpenID).Rows(0)
        Assert.Equal("王师傅", dr("NickName"))
        Assert.Equal("3/4/5", dr("RealName"))
    End Sub

    <Fact>
    Public Sub DriverAddAddsPlatesAndRefusesARepeatedOne()
        Dim oService As SysServer = Server()
        ' A unique mobile lets the query below pick out only this test's rows, since MTDriver rows
        ' are looked up by Mobile.
        Dim strMobile As String = Uid()
        Dim strOpenID As String = NewUser(oService, strMobile)
        ' The first plate omits DriverPic and the second sends one, so both shapes of body must be
        ' accepted.
        Assert.True(Exec(oService, "API.DriverAdd", "{""OpenID"":""" & strOpenID & """,""StandarCode"":""沪A00001""}").OK)
        Assert.True(Exec(oService, "API.DriverAdd", "{""OpenID"":""" & strOpenID & """,""StandarCode"":""沪A00002"",""DriverPic"":""p.jpg""}").OK)
        ' Repeating a plate the user already entered is refused and adds no third row.
        Dim oResult As EDIResult = Exec(oService, "API.DriverAdd", "{""OpenID"":""" & strOpenID & """,""StandarCode"":""沪A00001""}")
        Assert.False(oResult.OK)
        Assert.Equal("你已经录入该车牌号！", oResult.ErrorMessage)
        Dim dt As DataTable = oService.DB_Query("SELECT DriverNo,DriverNameC,IDCode FROM MTDriver WHERE Mobile=@p0 ORDER BY StandarCode", strMobile)
        Assert.Equal(2, dt.Rows.Count)
        ' Each plate gets its own DriverNo.
        Assert.NotEqual(dt.Rows(0)("DriverNo"), dt.Rows(1)("DriverNo"))
        ' Name and ID card come from the MP_User row written by NewUser, since the request body
        ' carries neither.
        Assert.Equal("张三", dt.Rows(0)("DriverNameC"))
        Assert.Equal("310101199001011234", dt.Rows(0)("IDCode"))
    End Sub

    <Fact>
    Public Sub DriverInfoListsThePlates()
        Dim oService As SysServer = Server()
        Dim strMobile As String = Uid()
        Dim strOpenID As String = NewUser(oService, strMobile)
        ' Driver rows link to the user only through the shared mobile, bound once as @p2 and used
        ' for both rows.
        oService.DB_Exec("INSERT INTO MTDriver (DriverNo,StandarCode,Mobile) VALUES (@p0,'沪B00001',@p2),(@p1,'沪B00002',@p2)", Uid(), Uid(), strMobile)
        Dim oResult As EDIResult = Exec(oService, "API.DriverInfo", strMainKey:=strOpenID)
        Assert.True(oResult.OK)
        ' The reply's order is not relied on, so plates are sorted before comparing.
        Dim arrPlates As List(Of String) = RetData(oResult).Select(Function(o) CStr(o("StandarCode"))).OrderBy(Function(s) s).ToList()
        Assert.Equal({"沪B00001", "沪B00002"}, arrPlates)
    End Sub

    <Fact>
    Public Sub DriverDeleteRemovesThePlate()
        Dim oService As SysServer = Server()
        Dim strMobile As String = Uid(), strDriverNo As String = Uid()
        Dim strOpenID As String = NewUser(oService, strMobile)
        oService.DB_Exec("INSERT INTO MTDriver (DriverNo,StandarCode,Mobile) VALUES (@p0,'沪C00001',@p1)", strDriverNo, strMobile)
        ' OpenID goes as MainKey and the DriverNo as FlowNo.
        Dim oResult As EDIResult = Exec(oService, "API.DriverDelete", strMainKey:=strOpenID, strFlowNo:=strDriverNo)
        Assert.True(oResult.OK)
        Assert.Equal("删除成功！", oResult.ErrorMessage)
        Assert.Equal(0, oService.DB_Query("SELECT * FROM MTDriver WHERE DriverNo=@p0", strDriverNo).Rows.Count)
    End Sub

    <Fact>
    Public Sub UpImageFromTheHostStoresAJpeg()
        Dim oService As SysServer = Server()
        Dim strOpenID As String = NewUser(oService)
        Dim arrImage() As Byte
        ' An 8x8 PNG is built in memory so the upload carries real image bytes in a format other
        ' than JPEG.
        Using oBitmap As New Drawing.Bitmap(8, 8), oStream As New IO.MemoryStream
            oBitmap.Save(oStream, Drawing.Imaging.ImageFormat.Png)
            arrImage = oStream.ToArray()
        End Using
        ' The EDIHost listens on port 8632 and is stopped in Finally, so the port is released even
        ' if the upload throws.
        Dim oHost As New Host.EDIHost(HS, 8632)
        oHost.Start()
        Dim strReply As String
        Try
            Using oClient As New Net.WebClient
                oClient.Headers(Net.HttpRequestHeader.ContentType) = "image/png"
                ' Method and OpenID travel in the query string while the raw PNG is the request
                ' body, typed image/png.
                strReply = Text.Encoding.UTF8.GetString(oClient.UploadData("http://127.0.0.1:8632/?method=API.UpImage&mainkey=" & strOpenID, arrImage))
            End Using
        Finally
            oHost.Stop()
        End Try
        Dim oData As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JObject.Parse(strReply)("RetData")
        ' System value 10216 is used as the folder of the saved file and 10215 as the prefix of
        ' the returned ImgPath; each is joined with ImgName.
        Dim strFile As String = oService.DB_GetSystemValue(10216) & CStr(oData("ImgName"))
        Assert.Equal(oService.DB_GetSystemValue(10215) & CStr(oData("ImgName")), CStr(oData("ImgPath")))
        Dim arrSaved() As Byte = IO.File.ReadAllBytes(strFile)
        ' The file is removed right after reading, before the JPEG check, so a failing check
        ' leaves nothing behind.
        IO.File.Delete(strFile)
        ' FF D8 is the JPEG start marker, so the stored file must be a JPEG although a PNG was
        ' sent.
        Assert.Equal({&HFF, &HD8}, arrSaved.Take(2).Select(Function(b) CInt(b)).ToArray())
    End Sub

    <Fact>
    Public Sub DeleteImgRemovesTheFileAndItsUrl()
        Dim oService As SysServer = Server()
        Dim strName As String = Uid() & ".jpg"
        Dim strUrl As String = oService.DB_GetSystemValue(10215) & strName
        ' IDPhoto holds comma-separated URLs: the one of the file to delete and one more that must
        ' survive.
        Dim strOpenID As String = NewUser(oService, "", strUrl & ",http://127.0.0.1:8630/MPUpload/other.jpg")
        ' WriteAllBytes needs the folder to exist; CreateDirectory does nothing when it already
        ' does.
        IO.Directory.CreateDirectory(oService.DB_GetSystemValue(10216))
        IO.File.WriteAllBytes(oService.DB_GetSystemValue(10216) & strName, {&HFF, &HD8})
        ' Only the file name is sent, so the job must find both the file and its URL from it and
        ' the OpenID.
        Dim oResult As EDIResult = Exec(oService, "API.DeleteImg", "{""OpenID"":""" & strOpenID & """,""ImgName"":""" & strName & """}")
        Assert.True(oResult.OK)
        Assert.Equal("删除文件成功！", oResult.ErrorMessage)
        Assert.False(IO.File.Exists(oService.DB_GetSystemValue(10216) & strName))
        ' After deletion IDPhoto must hold only the other URL, with no comma left over.
        Assert.Equal("http://127.0.0.1:8630/MPUpload/other.jpg", oService.DB_Query("SELECT IDPhoto FROM MP_User WHERE OpenId=@p0", strOpenID).Rows(0)(0))
    End Sub
End Class
