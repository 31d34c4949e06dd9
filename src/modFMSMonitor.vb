Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports AWSysBase

Module modFMSMonitor
    Public Function SubGetFMS(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByRef oResult As EDIResult) As Boolean
        Throw New NotImplementedException("SubGetFMS")
    End Function

    Public Function SubGetFMSItem(ByVal G_objService As AWSysBase.SysServer, ByVal strMyOpenID As String, ByVal strFlowNo As String, ByRef oResult As EDIResult) As Boolean
        Throw New NotImplementedException("SubGetFMSItem")
    End Function
End Module
