''' <summary>
''' Serves EDIInterface over HTTP on 127.0.0.1, as the ERP's web service does: the query string gives
''' method, keyid, mainkey, flowno, clientno, note and para0..para9 (EDIPara), or his (an EDIExecHis id);
''' the body is the data content, posted raw or as "name=content" the way SubHTTPPostData sends it, or
''' an image (Content-Type image/*) for API.UpImage. The reply is the one EDIResult builds, its status the
''' value EDIExecMethod (or EDIExecHis) returns.
''' </summary>
Public Class EDIHost
    Private ReadOnly oListener As New HttpListener
    Private ReadOnly strDatabase As String

    Public Sub New(ByVal strDatabase As String, ByVal lPort As Integer)
        Me.strDatabase = strDatabase
        oListener.Prefixes.Add("http://127.0.0.1:" & lPort & "/")
    End Sub

    ''' <summary>The MariaDB socket, from the setting Socket.</summary>
    Public Shared Socket As String = If(If(Environment.GetEnvironmentVariable("FENNOZA_SOCKET"), System.Configuration.ConfigurationManager.AppSettings("Socket")), "/run/mysqld/mysqld.sock")

    ''' <summary>MariaDB connection string for strDatabase.</summary>
    Public Shared Function ConnectionString(ByVal strDatabase As String) As String
        Return "Server=" & Socket & ";Protocol=Unix;User ID=root;Database=" & strDatabase & ";Allow User Variables=true"
    End Function

    Public Sub Start()
        oListener.Start()
        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                While oListener.IsListening
                    Try
                        Dim oContext As HttpListenerContext = oListener.GetContext()
                        Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(oContext))
                    Catch ex As HttpListenerException
                    End Try
                End While
            End Sub)
    End Sub

    Public Sub [Stop]()
        oListener.Close()
    End Sub

    Private Sub Serve(ByVal oContext As HttpListenerContext)
        Dim strReply As String
        Try
            strReply = Execute(oContext.Request)
        Catch ex As Exception
            strReply = ex.ToString()
            oContext.Response.StatusCode = 500
        End Try
        Dim arrReply() As Byte = Text.Encoding.UTF8.GetBytes(strReply)
        oContext.Response.ContentType = "application/json; charset=utf-8"
        oContext.Response.OutputStream.Write(arrReply, 0, arrReply.Length)
        oContext.Response.Close()
    End Sub

    Private Function Execute(ByVal oRequest As HttpListenerRequest) As String
        Dim q As Specialized.NameValueCollection = oRequest.QueryString
        Dim oService As New SysServer(ConnectionString(strDatabase))
        Try
            Dim oInterface As New EDIInterface
            If Not oInterface.SetService(oService) Then Return "{""RetStatus"":""0"",""RetMsg"":""" & oService.ErrorMessage.Replace("""", "'") & """}"
            Dim oReceive As New EDIReceive
            If oRequest.ContentType IsNot Nothing AndAlso oRequest.ContentType.StartsWith("image/") Then
                oReceive.Img = Drawing.Image.FromStream(oRequest.InputStream)
            Else
                oReceive.DataContent = BodyContent(oRequest)
            End If
            If q("his") IsNot Nothing Then
                Dim bOK As Boolean = oInterface.EDIExecHis(CInt(q("his")), oReceive.DataContent)
                Return "{""RetStatus"":""" & If(bOK, "1", "0") & """,""RetMsg"":" & Newtonsoft.Json.JsonConvert.ToString(oInterface.ErrorMessage) & "}"
            End If
            oReceive.Method = If(q("method"), "")
            oReceive.KeyID = If(q("keyid"), "")
            oReceive.MainKey = If(q("mainkey"), "")
            oReceive.FlowNo = If(q("flowno"), "")
            oReceive.ClientNo = If(q("clientno"), "")
            oReceive.Note = If(q("note"), "IP：" & oRequest.RemoteEndPoint.Address.ToString())
            For i As Integer = 0 To 9
                If q("para" & i) IsNot Nothing Then oReceive(i) = q("para" & i)
            Next
            Dim oResult As New EDIResult
            oResult.OK = oInterface.EDIExecMethod(oReceive, oResult)
            Return If(oReceive.Method.StartsWith("API."), oResult.MakeResult_Api(1), oResult.MakeResult(0))
        Finally
            oService.DB_Close()
        End Try
    End Function

    ''' <summary>The posted content: raw JSON or XML as it is, else what follows "name=".</summary>
    Private Shared Function BodyContent(ByVal oRequest As HttpListenerRequest) As String
        Dim strBody As String = New IO.StreamReader(oRequest.InputStream, Text.Encoding.UTF8).ReadToEnd()
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strBody, "^\w+=")
        If m.Success Then Return strBody.Substring(m.Length)
        Return strBody
    End Function
End Class

Module Program
    ''' <summary>Starts the host: FennozaHost.exe [Database=AWCargoWebHS] [Port=8610]; Enter stops it.</summary>
    Sub Main(ByVal args() As String)
        ' The culture of the ERP's web service that loads the library: dates the code writes into SQL read as yyyy/M/d.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("zh-CN")
        Dim oSettings As New Specialized.NameValueCollection(System.Configuration.ConfigurationManager.AppSettings)
        For Each strArg As String In args
            Dim arr() As String = strArg.Split("="c)
            If arr.Length = 2 Then oSettings(arr(0)) = arr(1)
        Next
        EDIHost.Socket = If(Environment.GetEnvironmentVariable("FENNOZA_SOCKET"), oSettings("Socket"))
        Dim oHost As New EDIHost(oSettings("Database"), CInt(oSettings("Port")))
        oHost.Start()
        Console.WriteLine("Fennoza.SysInterface host on http://127.0.0.1:" & oSettings("Port") & "/ database " & oSettings("Database"))
        If Console.In.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        oHost.Stop()
    End Sub
End Module
