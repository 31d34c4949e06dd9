Imports System
Imports System.Data
Imports AWSysBase
Imports Fennoza.AWSysPrevlige
Imports System.Data.SqlClient
''' <summary>
''' Writes SysAccLog rows stamped with the current time, the person number from LG_GetParaStr(101)
''' and a SysLogType category. The two routines differ only in which link fields they fill. A
''' separate helper copies one page of rows out of a DataTable.
''' </summary>
Module modSysLog
    Public Sub G_MakeLogMT(ByVal G_objService As SysServer, ByVal lLogType As SysLogType, ByVal strOperateNote As String, ByVal lMTType As Integer, ByVal strMTKeyNo As String)
        Dim oLog As New SysAccLog
        oLog.SetService(G_objService)
        oLog.OperateDate = Now
        oLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        oLog.AccLogType = lLogType
        oLog.OperateNote = strOperateNote
        oLog.MTKeyNo = strMTKeyNo
        oLog.MTType = lMTType
        oLog.SaveToDB()
    End Sub
    ''' <summary>
    ''' An empty person number is replaced with EDI here, which G_MakeLogMT does not do.
    ''' </summary>
    Public Sub G_MakeLogB2C(ByVal G_objService As SysServer, ByVal lLogType As SysLogType, ByVal strOperateNote As String, lB2CExpressID As Integer, lWMSOutPreMainID As Integer, lOrderBillID As Integer)
        Dim oLog As New SysAccLog
        oLog.SetService(G_objService)
        oLog.OperateDate = Now
        oLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        If oLog.OperatePersonNo.Length = 0 Then oLog.OperatePersonNo = "EDI"
        oLog.AccLogType = lLogType
        oLog.OperateNote = strOperateNote
        oLog.OrderBillID = lOrderBillID
        oLog.B2CExpressID = lB2CExpressID
        oLog.WMSOutPreMainID = lWMSOutPreMainID
        oLog.SaveToDB()
    End Sub
    ''' <summary>
    ''' Values are grouped by area: 100s for settlement, 200s for invoicing, 1100 and up for
    ''' warehouse, and 3000 for B2C express.
    ''' </summary>
    Enum SysLogType
        '财务-结算
        Log_NVOCC_AccCheck = 100
        Log_NVOCC_AccReceive = 101
        Log_NVOCC_AccPrint = 103
        Log_NVOCC_AccOver = 102
        Log_NVOCC_AccCanCel = 104
        Log_NVOCC_AccUpdate = 105
        Log_NVOCC_AccAddFee = 106
        Log_NVOCC_AccEditFlag = 107
        '开票
        Log_NVOCC_InvoCheck = 200
        Log_NVOCC_InvoReceive = 201
        Log_NVOCC_InvoPrint = 203
        Log_NVOCC_InvoOver = 202
        Log_NVOCC_InvoCanCel = 204


        Log_MT_Maintain = 1100

        Log_WMS_InPreMain = 1100
        Log_WMS_InMain = 1200
        Log_WMS_OutPreMain = 1300
        Log_WMS_OutMain = 1400
        Log_WMS_Handle = 1500
        Log_WMS_OutSale = 1600
        Log_WMS_Pallet = 1700
        Log_WMS_Inventory = 1800
        Log_WMS_Process = 1900
        Log_WMS_StkFeeMake = 2000
        Log_WMS_Mortgage = 2100
        Log_WMS_MortRelease = 2101

        Log_WMS_Location = 2500
        Log_B2C_Express = 3000
    End Enum
    ''' <summary>
    ''' PageIndex is 1-based, and 0 returns dt itself. Example: 25 rows, PageSize 10, PageIndex 3
    ''' gives rowbegin 20 and rowend 30, which is clamped to 25, so rows 20 to 24 are copied.
    ''' PageIndex 4 gives rowbegin 30, which returns an empty table with the same columns.
    ''' </summary>
    Public Function GetPagedTable(ByVal dt As DataTable, ByVal PageIndex As Integer, ByVal PageSize As Integer) As DataTable     '*****传入参数就是需要分页的表和每页多少行,返回值就是这页的表******
        If PageIndex = 0 Then Return dt
        Dim newdt As DataTable = dt.Copy
        newdt.Clear()     '******先复制一个与原表相同的表,再清空行.为什么不直接用dt? 因为要用分页后的数据源绑定控件******

        Dim rowbegin As Integer = (PageIndex - 1) * PageSize
        Dim rowend As Integer = PageIndex * PageSize

        If rowbegin >= dt.Rows.Count Then Return newdt     '******源表记录为0,或源表记录数小于等于要显示的记录的开始行数时候,就返回一个空表.******

        If rowend > dt.Rows.Count Then rowend = dt.Rows.Count
        For i As Integer = rowbegin To rowend - 1     '*****节点小于结束行,进行循环******
            Dim newdr As DataRow = newdt.NewRow     '*****定义一个DataRow*****
            Dim dr As DataRow = dt.Rows(i)      '*****将要显示的源表中的行给DataRow*****
            For Each column As DataColumn In dt.Columns     '*****为DataRow的所有列赋值******
                ' Copying by name works because newdt came from dt.Copy and has identical columns.
                newdr(column.ColumnName) = dr(column.ColumnName)
            Next

            newdt.Rows.Add(newdr)     '*****将DataRow 添加到与源表结构相同的表中,这个表用来绑定******
        Next

        Return newdt
    End Function
End Module
