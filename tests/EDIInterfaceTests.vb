''' <summary>
''' Checks EDIInterface's entry points: SetService accepts only a server it can connect to, and
''' EDIExecMethod refuses an empty method, a method without a type row, and a method that has a type
''' row but no branch, logging each refusal in the history. The constructor seeds the type row for
''' EDI.NoCase, and NOT EXISTS keeps the per-test construction from adding duplicates. Before
''' refusing EDI.NoCase, EDIExecMethod is expected to fill ClientCustomerNo from ClientNo. The host
''' test posts form fields to port 8690 and expects the same refusal back as a JSON reply.
''' </summary>
Public Class EDIInterfaceTests
    ''' <summary>A method with a type row and no Case in EDIExecMethod, which no shipped setting has.</summary>
    Public Sub New()
        Server().DB_Exec("INSERT INTO SysEDIOpMTType (EDIOpTypeIdx, EDIOpMethod) SELECT 101, 'EDI.NoCase' WHERE NOT EXISTS (SELECT 1 FROM SysEDIOpMTType WHERE EDIOpMethod='EDI.NoCase')")
    End Sub

    <Fact>
    Public Sub SetServiceTakesAConnectedServerOnly()
        Assert.True(New EDIInterface().SetService(Server()))
        ' The Unix socket path doesn't exist, so the connection fails and SetService returns
        ' False.
        Assert.False(New EDIInterface().SetService(New SysServer("Server=/nonexistent.sock;Protocol=Unix;User ID=root")))
    End Sub

    <Fact>
    Public Sub EmptyMethodIsRefusedAndLogged()
        Dim oService As SysServer = Server()
        Dim oInterface As EDIInterface = NewInterface(oService)
        Dim oResult As New EDIResult
        Assert.False(oInterface.EDIExecMethod(New EDIReceive With {.DataContent = "{""a"":1}"}, oResult))
        Assert.Equal("001", oResult.ErrorCode)
        Assert.Equal("Method参数不能为空!", oInterface.ErrorMessage)
        Dim drHis As DataRow = LastHis(oService)
        Assert.Equal(100, CInt(drHis("EDIType")))
        Assert.Equal("{""a"":1}", drHis("HisData"))
    End Sub

    <Fact>
    Public Sub MethodWithoutTypeRowIsRefusedAndLogged()
        Dim oService As SysServer = Server()
        Dim oResult As EDIResult = Exec(oService, "No.SuchMethod")
        Assert.False(oResult.OK)
        Assert.Equal("未找到对应的接口参数，请检查!", oResult.ErrorMessage)
        Assert.Contains("No.SuchMethod", CStr(LastHis(oService)("HisMsg")))
    End Sub

    <Fact>
    Public Sub MethodWithoutCaseIsRefusedAndTheReplyLogged()
        Dim oService As SysServer = Server()
        Dim oResult As EDIResult = Exec(oService, "EDI.NoCase", "x")
        Assert.False(oResult.OK)
        Assert.Equal("方法类型错误", oResult.ErrorMessage)
        Dim drHis As DataRow = LastHis(oService)
        Assert.Equal(100, CInt(drHis("EDIType")))
        Assert.Contains("方法类型错误", CStr(drHis("HisResultData")))
    End Sub

    <Fact>
    Public Sub ClientNoFillsTheCustomerOfTheEmployee()
        Dim oReceive As New EDIReceive With {.Method = "EDI.NoCase", .ClientNo = "SYS"}
        NewInterface(Server()).EDIExecMethod(oReceive, New EDIResult)
        Assert.Equal("C0001", oReceive.ClientCustomerNo)
    End Sub

    <Fact>
    Public Sub HostAnswersWithTheResultReply()
        Dim oHost As New Host.EDIHost(HS, 8690)
        oHost.Start()
        Try
            ' The host is expected to map the form fields method and data_content onto the
            ' request.
            Dim strReply As String = Post(8690, "method=EDI.NoCase", "data_content={}")
            Assert.Contains("""RetStatus"":""0""", strReply)
            Assert.Contains("方法类型错误", strReply)
        Finally
            oHost.Stop()
        End Try
    End Sub
End Class
