' Stand-in base for the partners' HTTP servers: listens on 127.0.0.1 and answers each request with
' what Answer computes from it.
Public MustInherit Class PartnerServer
    Private ReadOnly oListener As New HttpListener

    Public Sub New(ByVal lPort As Integer)
        oListener.Prefixes.Add("http://127.0.0.1:" & lPort & "/")
    End Sub

    ''' <summary>The reply to one request: its HTTP method, path, query string and body.</summary>
    Protected MustOverride Function Answer(ByVal strMethod As String, ByVal strPath As String, ByVal q As Specialized.NameValueCollection, ByVal strBody As String) As String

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
            Dim strBody As String = New IO.StreamReader(oContext.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
            SyncLock Me
                strReply = Answer(oContext.Request.HttpMethod, oContext.Request.Url.AbsolutePath, oContext.Request.QueryString, strBody)
            End SyncLock
        Catch ex As Exception
            strReply = ex.Message
            oContext.Response.StatusCode = 500
        End Try
        Dim arrReply() As Byte = Text.Encoding.UTF8.GetBytes(strReply)
        oContext.Response.ContentType = "application/json; charset=utf-8"
        oContext.Response.OutputStream.Write(arrReply, 0, arrReply.Length)
        oContext.Response.Close()
    End Sub
End Class

Module Program
    ''' <summary>Every partner stand-in, on the port the seed rows of SysEDIOpMTType point at.</summary>
    Public Function AllServers() As List(Of PartnerServer)
        Return New List(Of PartnerServer) From {
            New WxJsCode2Session(8631),
            New EInvoicePlatform(8681),
            New StockListServer(),
            New DeliveryBillServer(8670, "TMS-TOKEN-8670")
        }
    End Function

    ''' <summary>Starts every stand-in; Enter stops them.</summary>
    Sub Main()
        Dim lstServers As List(Of PartnerServer) = AllServers()
        lstServers.ForEach(Sub(o) o.Start())
        Console.WriteLine("partner stand-ins started: " & lstServers.Count)
        If Console.In.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        lstServers.ForEach(Sub(o) o.Stop())
    End Sub
End Module
