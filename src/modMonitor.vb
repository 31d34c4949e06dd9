Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports AWSysBase

Module modMonitor
    Public Function SubGetMonitor(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Throw New NotImplementedException("SubGetMonitor")
    End Function

    Public Function SubGetMonitorObject(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByVal strFlowNo As String, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Throw New NotImplementedException("SubGetMonitorObject")
    End Function
End Module
