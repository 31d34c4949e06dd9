Imports System.Runtime.InteropServices
Imports System.Data
Imports AWSysBase

''' <summary>
''' Wraps HttpWebRequest calls that exchange interface data with outside services, download order
''' pictures into a server folder, and hash strings with MD5 in two output forms. The three sending
''' functions follow one path: build the URL, write a UTF-8 body, read the whole UTF-8 response into
''' the caller's EDIResult, and report the outcome through both its OK flag and the Boolean return.
''' SubHTTPDownPic instead reports only through its return value and ErrorMessage. Every function
''' writes into the EDIResult passed in, so callers must supply one.
''' </summary>
Module modHTTP
    ''' <summary>
    ''' Posts one form field named strEDIParaName, or data_content when that is empty, with strEDI
    ''' as its value, and appends strPara to the query string. strEDI is placed after the equals
    ''' sign exactly as given, so any form encoding has to be done by the caller.
    ''' </summary>
    Public Function SubHTTPPostData(ByVal G_objService As SysServer, ByVal strURL As String, ByVal strPara As String, ByVal strEDIParaName As String, ByVal strEDI As String, ByVal oSendResult As EDIResult) As Boolean
        Dim httpWebRequest As System.Net.HttpWebRequest
        Dim strFullPostURL As String = ""
        If InStr(strURL, "?") > 0 Then
            strFullPostURL = strURL & "&" & strPara
        Else
            strFullPostURL = strURL & "?" & strPara
        End If
        If strEDIParaName.Length = 0 Then strEDIParaName = "data_content"
        Try
            Dim requestUri As New Uri(strFullPostURL)
            httpWebRequest = DirectCast(System.Net.WebRequest.Create(requestUri), System.Net.HttpWebRequest)
            ' The timeout is in milliseconds, so getting the request stream and getting the
            ' response can each wait up to 60 seconds.
            httpWebRequest.Timeout = 60000
            httpWebRequest.Method = "POST"
            httpWebRequest.ContentType = "application/x-www-form-urlencoded"
            Dim ByteToPost() As Byte
            ByteToPost = System.Text.Encoding.UTF8.GetBytes(strEDIParaName & "=" & strEDI)
            ' ContentLength must be the UTF-8 byte count rather than the string length, because
            ' Chinese characters take more than one byte each.
            httpWebRequest.ContentLength = ByteToPost.Length
            ' 开始写POST报文
            Dim requestStream As IO.Stream = httpWebRequest.GetRequestStream()
            requestStream.Write(ByteToPost, 0, ByteToPost.Length)
            requestStream.Close()
            '读返回报文
            Dim httpWebResponse As System.Net.HttpWebResponse = httpWebRequest.GetResponse()
            Dim responseStream As IO.StreamReader = New IO.StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.GetEncoding("UTF-8"))
            Dim strResponseContent As String
            strResponseContent = responseStream.ReadToEnd
            responseStream.Close()
            httpWebResponse.Close()
            oSendResult.DataContent = strResponseContent
            oSendResult.OK = True
            Return True
        Catch ex As Exception
            ' The message repeats the full URL, including strPara, and the field name, so the
            ' failing call can be identified from the text alone.
            oSendResult.ErrorMessage = "发送接口数据错误!URL=" & strFullPostURL & "  DataPara=" & strEDIParaName & " 错误信息：" & ex.Message
            oSendResult.OK = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches strURL with a GET and saves it under a unique name in the folder given by system
    ''' value 10210. On success it rewrites oPic.PicFileName to the stored name. It does not touch
    ''' oSendResult.OK.
    ''' </summary>
    Public Function SubHTTPDownPic(ByVal G_objService As SysServer, ByVal strURL As String, ByVal oPic As AWSvcMain.SvcOrderPic, ByVal oSendResult As EDIResult) As Boolean
        Try
            Dim strPicFileName As String = oPic.PicFileName
            Dim strFileNameInDB As String = ""
            Dim strFileName As String = ""

            Dim uri As New Uri(strURL)
            If strPicFileName.Length = 0 Then
                strPicFileName = uri.Segments(uri.Segments.Length - 1)
            End If
            ' Strips any directory part, so only a bare name is joined to the folder.
            strPicFileName = IO.Path.GetFileName(strPicFileName)
            ' The stored name is twelve yyMMddHHmmss digits, then the random part, then the
            ' original name, for example twelve digits followed by _07_photo.jpg. This separates
            ' repeated downloads of one file.
            strFileNameInDB = Format(Now, "yyMMddHHmmss") & SubGetRandom() & strPicFileName
            Dim httpWebRequest As System.Net.HttpWebRequest
            httpWebRequest = DirectCast(System.Net.WebRequest.Create(strURL), System.Net.HttpWebRequest)
            httpWebRequest.Timeout = 60000
            httpWebRequest.Method = "GET"

            '读返回报文
            Dim httpWebResponse As System.Net.HttpWebResponse = httpWebRequest.GetResponse()

            ' The folder value is concatenated with no separator added, so it has to end with one.
            strFileName = G_objService.DB_GetSystemValue(10210) & strFileNameInDB
            Dim fs As IO.FileStream = New IO.FileStream(strFileName, IO.FileMode.Create)
            Dim arr() As Byte = New [Byte](1024) {}
            Dim size As Integer
            ' Copies the response in chunks of at most 1024 bytes until Read returns 0 at the end
            ' of the stream.
            size = httpWebResponse.GetResponseStream().Read(arr, 0, 1024)
            While size > 0
                fs.Write(arr, 0, size)
                size = httpWebResponse.GetResponseStream().Read(arr, 0, 1024)
            End While
            fs.Close()
            ' The name changes only after the file is fully written, so on any exception oPic
            ' keeps its old PicFileName.
            oPic.PicFileName = strFileNameInDB
            httpWebResponse.Close()
            Return True
        Catch ex As Exception
            oSendResult.ErrorMessage = "下载文件失败!" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns _NN_ with NN from 00 to 98, because Random.Next excludes its upper bound.
    ''' </summary>
    Private Function SubGetRandom() As String
        Dim generator As New Random()
        Dim nextNumber As Integer = generator.Next(0, 99)
        Return "_" & Format(nextNumber, "00") & "_"
    End Function
    ''' <summary>
    ''' Produces 32 uppercase hex characters: each digest byte becomes two lowercase digits via x2,
    ''' and the result is then passed through ToUpper.
    ''' </summary>
    Public Function SubSysMD5Frank(ByVal Sourcein As String) As String
        Dim oMD5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim bytSourceIn() As Byte
        bytSourceIn = System.Text.Encoding.UTF8.GetBytes(Sourcein)
        Dim bytOut() As Byte
        bytOut = oMD5.ComputeHash(bytSourceIn)
        Dim sBuilder As New Text.StringBuilder()
        Dim i As Integer
        For i = 0 To bytOut.Length - 1
            sBuilder.Append(bytOut(i).ToString("x2"))
        Next
        Return sBuilder.ToString.ToUpper
    End Function
    ''' <summary>
    ''' Computes the same MD5 over the UTF-8 bytes, but Base64-encodes the 16-byte digest, which
    ''' gives 24 characters ending in ==.
    ''' </summary>
    Public Function SubSysMD5DXT(ByVal Sourcein As String) As String
        Dim oMD5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim bytSourceIn() As Byte
        bytSourceIn = System.Text.Encoding.UTF8.GetBytes(Sourcein)
        Dim bytOut() As Byte
        bytOut = oMD5.ComputeHash(bytSourceIn)
        Return Convert.ToBase64String(bytOut)
    End Function
    ''' <summary>
    ''' Method and content type are parameters here, defaulting to POST and application/json. An
    ''' empty strEDIParaName sends strEDI as the raw body with no default name. Only WebException is
    ''' caught, so a bad URL raises to the caller.
    ''' </summary>
    Public Function TMSSubHTTPData(ByVal G_objService As SysServer, ByVal strURL As String, ByVal strPara As String, ByVal strEDIParaName As String, ByVal strEDI As String, ByVal oSendResult As EDIResult, Optional ByVal requestMethod As String = "POST", Optional ByVal requestContentType As String = "application/json") As Boolean
        Dim httpWebRequest As System.Net.HttpWebRequest
        Dim strFullPostURL As String = ""
        If InStr(strURL, "?") > 0 Then
            strFullPostURL = strURL & "&" & strPara
        Else
            strFullPostURL = strURL & "?" & strPara
        End If
        Try
            Dim requestUri As New Uri(strFullPostURL)
            httpWebRequest = DirectCast(System.Net.WebRequest.Create(requestUri), System.Net.HttpWebRequest)
            httpWebRequest.Timeout = 60000
            httpWebRequest.Method = requestMethod
            httpWebRequest.ContentType = requestContentType

            Dim ByteToPost() As Byte
            If strEDIParaName.Length > 0 Then
                ByteToPost = System.Text.Encoding.UTF8.GetBytes(strEDIParaName & "=" & strEDI)
            Else
                ByteToPost = System.Text.Encoding.UTF8.GetBytes(strEDI)
            End If
            ' For GET the body bytes are built but never written, because a GET request carries no
            ' request stream.
            If requestMethod <> "GET" Then
                httpWebRequest.ContentLength = ByteToPost.Length
                ' 开始写POST报文
                Dim requestStream As IO.Stream = httpWebRequest.GetRequestStream()
                requestStream.Write(ByteToPost, 0, ByteToPost.Length)
                requestStream.Close()
            End If

            '读返回报文
            Dim httpWebResponse As System.Net.HttpWebResponse = httpWebRequest.GetResponse()
            Dim responseStream As IO.StreamReader = New IO.StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.GetEncoding("UTF-8"))
            Dim strResponseContent As String
            strResponseContent = responseStream.ReadToEnd
            responseStream.Close()
            httpWebResponse.Close()
            oSendResult.DataContent = strResponseContent
            oSendResult.OK = True
            Return True
        Catch ex As System.Net.WebException
            Dim httpWebResponse As System.Net.HttpWebResponse = ex.Response()
            Dim strResponseContent As String = ex.Message
            If httpWebResponse IsNot Nothing Then
                Dim responseStream As IO.StreamReader = New IO.StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.GetEncoding("UTF-8"))
                strResponseContent = responseStream.ReadToEnd
                responseStream.Close()
                httpWebResponse.Close()
            End If
            oSendResult.DataContent = strResponseContent
            oSendResult.ErrorMessage = strResponseContent
            oSendResult.OK = False
            Return False
        End Try
    End Function
    Public Function SubBaiwangHTTPPost(ByVal strURL As String, ByVal strEDI As String, ByVal oSendResult As EDIResult) As Boolean
        Dim httpWebRequest As System.Net.HttpWebRequest
        Try
            Dim requestUri As New Uri(strURL)

            ' SecurityProtocol is process-wide, so later connections from every function here also
            ' use TLS 1.2.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            httpWebRequest = DirectCast(System.Net.WebRequest.Create(requestUri), System.Net.HttpWebRequest)
            httpWebRequest.Timeout = 60000
            httpWebRequest.Method = "POST"
            httpWebRequest.ContentType = "application/json"
            Dim ByteToPost() As Byte
            ByteToPost = System.Text.Encoding.UTF8.GetBytes(strEDI)
            httpWebRequest.ContentLength = ByteToPost.Length
            ' 开始写POST报文
            Dim requestStream As IO.Stream = httpWebRequest.GetRequestStream()
            requestStream.Write(ByteToPost, 0, ByteToPost.Length)
            requestStream.Close()
            '读返回报文
            Dim httpWebResponse As System.Net.HttpWebResponse = httpWebRequest.GetResponse()
            Dim responseStream As IO.StreamReader = New IO.StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.GetEncoding("UTF-8"))
            Dim strResponseContent As String
            strResponseContent = responseStream.ReadToEnd
            responseStream.Close()
            httpWebResponse.Close()
            oSendResult.DataContent = strResponseContent
            oSendResult.OK = True
            Return True
        Catch ex As Exception
            oSendResult.ErrorMessage = "发送接口数据错误!URL=" & strURL & "  DataPara=" & strEDI & " 错误信息：" & ex.Message
            oSendResult.OK = False
            Return False
        End Try
    End Function

End Module
