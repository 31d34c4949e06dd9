''' <summary>
''' 微信开放数据：解密小程序加密数据，生成上传图片文件名，保存上传图片。
''' </summary>
Module modWxOpen
    ''' <summary>
    ''' Decrypts WeChat's encrypted open data (AES-128-CBC, PKCS7; key, iv and data in Base64) and
    ''' returns its JSON; on failure a JSON with errcode above 0 and errmsg.
    ''' </summary>
    Public Function MakeWxOpen(ByVal strSessionKey As String, ByVal strEncryptedData As String, ByVal strIV As String) As String
        Try
            Using oAes As Aes = Aes.Create()
                oAes.Mode = CipherMode.CBC
                oAes.Padding = PaddingMode.PKCS7
                oAes.Key = Convert.FromBase64String(strSessionKey)
                oAes.IV = Convert.FromBase64String(strIV)
                Dim arrData() As Byte = Convert.FromBase64String(strEncryptedData)
                Using oDecryptor As ICryptoTransform = oAes.CreateDecryptor()
                    Return System.Text.Encoding.UTF8.GetString(oDecryptor.TransformFinalBlock(arrData, 0, arrData.Length))
                End Using
            End Using
        Catch ex As Exception
            Return JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {{"errcode", 1}, {"errmsg", "解密失败：" & ex.Message}})
        End Try
    End Function

    ''' <summary>A new, unique bare file name with the extension strExt (".jpg").</summary>
    Public Function WXMakePicFileName(ByVal strExt As String) As String
        Return Format(Now, "yyyyMMddHHmmss") & Guid.NewGuid().ToString("N") & strExt
    End Function

    ''' <summary>Saves the image as JPEG at strFilePath (its folder created if missing); returns whether it did.</summary>
    Public Function UpImage(ByVal Img As System.Drawing.Image, ByVal strFilePath As String) As Boolean
        Try
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(strFilePath))
            Img.Save(strFilePath, System.Drawing.Imaging.ImageFormat.Jpeg)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
