' Stand-in for WeChat's mini-program sign-in service (sns/jscode2session), which cannot be reached here:
' it answers openid and session_key made from the js_code it is given (the same code gives the same
' user), and errcode/errmsg for an empty code.
Public Class WxJsCode2Session
    Inherits PartnerServer

    Public Sub New(Optional ByVal lPort As Integer = 8631)
        MyBase.New(lPort)
    End Sub

    Protected Overrides Function Answer(ByVal strMethod As String, ByVal strPath As String, ByVal q As Specialized.NameValueCollection, ByVal strBody As String) As String
        Dim strCode As String = If(q("js_code"), "")
        Dim o As New JObject
        If strCode = "" Then
            o("errcode") = 40029
            o("errmsg") = "invalid code"
        Else
            Using oMD5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Dim arrHash() As Byte = oMD5.ComputeHash(Text.Encoding.UTF8.GetBytes(strCode))
                ' session_key: 16 bytes in Base64, an AES-128 key as WeChat's is.
                o("session_key") = Convert.ToBase64String(oMD5.ComputeHash(Text.Encoding.UTF8.GetBytes("session_key:" & strCode)))
                o("openid") = "o" & Convert.ToBase64String(arrHash).TrimEnd("="c).Replace("+", "-").Replace("/", "_")
            End Using
        End If
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
