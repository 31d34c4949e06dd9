''' <summary>What every test needs: a SysServer on a test database, an EDIInterface on it, a host.</summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestDb
    Public Const HS As String = "AWCargoWebHS"
    Public Const ZT As String = "AWCargoWebZT"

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
