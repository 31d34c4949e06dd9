Imports Newtonsoft.Json
Imports AWSysBase.SysConst
Imports Newtonsoft.Json.Linq

Module modCommon
#Region "错误编号"
    ''' <summary>
    ''' Public, so any module in the project can reference this error number.
    ''' </summary>
    Public Const conEDITypeError = 100

#End Region
End Module
