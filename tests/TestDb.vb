''' <summary>What every test needs: a SysServer on a test database, an EDIInterface on it, a host.</summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestDb
    Public Const HS As String = "AWCargoWebHS"
    Public Const ZT As String = "AWCargoWebZT"

    ''' <summary>The tests run in the culture of the web service that loads the library, as the example host does.</summary>
    Sub New()
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("zh-CN")
    End Sub

    Public Function Server(Optional ByVal strDatabase As String = HS) As SysServer
        Return New SysServer(Host.EDIHost.ConnectionString(strDatabase))
    End Function

    Public Function NewInterface(ByVal oService As SysServer) As EDIInterface
        Dim oInterface As New EDIInterface
        Assert.True(oInterface.SetService(oService))
        Return oInterface
    End Function

    ''' <summary>Runs one method through EDIExecMethod and returns its result.</summary>
    Public Function Exec(ByVal oService As SysServer, ByVal strMethod As String, Optional ByVal strData As String = "",
                         Optional ByVal strKeyID As String = "", Optional ByVal strMainKey As String = "",
                         Optional ByVal strFlowNo As String = "") As EDIResult
        Dim oReceive As New EDIReceive With {.Method = strMethod, .DataContent = strData, .KeyID = strKeyID, .MainKey = strMainKey, .FlowNo = strFlowNo}
        Dim oResult As New EDIResult
        oResult.OK = NewInterface(oService).EDIExecMethod(oReceive, oResult)
        Return oResult
    End Function

    ''' <summary>Runs an insert and returns the id it made.</summary>
    Public Function NewID(ByVal oService As SysServer, ByVal strSQL As String, ByVal ParamArray v() As Object) As Integer
        oService.DB_Exec(strSQL, v)
        Return CInt(oService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
    End Function

    ''' <summary>The first value of a query, Nothing when it has no row.</summary>
    Public Function Value(ByVal oService As SysServer, ByVal strSQL As String, ByVal ParamArray v() As Object) As Object
        Dim dt As DataTable = oService.DB_Query(strSQL, v)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>The newest SysEDIOpHis row joined with its main row.</summary>
    Public Function LastHis(ByVal oService As SysServer) As DataRow
        Return oService.DB_Query("SELECT * FROM SysEDIOpHis h JOIN SysEDIOpMain m ON h.EDIOpMainID=m.EDIOpMainID ORDER BY h.EDIOpHisID DESC LIMIT 1").Rows(0)
    End Function

    ''' <summary>Posts strBody to a running host and returns its reply.</summary>
    Public Function Post(ByVal lPort As Integer, ByVal strQuery As String, ByVal strBody As String) As String
        Using oClient As New Net.WebClient
            oClient.Encoding = Text.Encoding.UTF8
            Return oClient.UploadString("http://127.0.0.1:" & lPort & "/?" & strQuery, strBody)
        End Using
    End Function
End Module
