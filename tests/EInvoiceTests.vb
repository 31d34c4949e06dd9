''' <summary>Starts the stand-in of the e-invoicing platform on the port that seed_einvoice.sql names.</summary>
Public Class EInvoicePlatformFixture
    Implements IDisposable
    Private ReadOnly oPlatform As New Global.Fennoza.Partners.EInvoicePlatform(8681)

    ''' <summary>
    ''' xUnit builds this class once before the first test of EInvoiceTests and disposes it after
    ''' the last, so the platform on 8681 starts and stops once for the whole class.
    ''' </summary>
    Public Sub New()
        oPlatform.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oPlatform.Stop()
    End Sub
End Class

''' <summary>E-invoicing: the methods of the e-invoicing platform and ZT.PushInvoice, on invoices made here.</summary>
Public Class EInvoiceTests
    Implements IClassFixture(Of EInvoicePlatformFixture)

    ''' <summary>
    ''' Buyer tax code for most invoices; QueryInvoicePoolSavesTheRangesNewInvoicesOnce uses the
    ''' company's own code instead.
    ''' </summary>
    Private Const Buyer As String = "91320000MA0000123B"

    ''' <summary>
    ''' The parameter exists only so xUnit creates the platform server; the instance is not used.
    ''' </summary>
    Public Sub New(ByVal oFixture As EInvoicePlatformFixture)
    End Sub

    ''' <summary>A new invoice to strTaxCode with one transport line of decAmount (9% tax); returns its id.</summary>
    Private Shared Function NewInvoice(ByVal oService As SysServer, ByVal strTaxCode As String, ByVal decAmount As Decimal, Optional ByVal decTotal As Decimal = 0, Optional ByVal strOld As String = "") As Integer
        ' TotalFeeAmount defaults to the line amount; decTotal lets a test make the header
        ' disagree with the line, as the refusal test does with 1000 against 1090.
        oService.DB_Exec("INSERT INTO SvcInvoice (InvoiceCode,InvoiceType,TaxCode,ObjectName,TotalFeeAmount,OldAccountCode) VALUES (@p0,1,@p1,'测试客户',@p2,@p3)",
                         "EI-" & Guid.NewGuid().ToString("N").Substring(0, 16), strTaxCode, If(decTotal = 0, decAmount, decTotal), strOld)
        Dim lID As Integer = CInt(oService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
        ' A negative decAmount makes a red line: UnitPrice is the absolute amount and Unit the
        ' sign, e.g. -2180 stores UnitPrice 2180, Unit -1 and FeeAmount -2180. TaxAmount is 1090
        ' whatever the amount.
        oService.DB_Exec("INSERT INTO SvcInvoiceFee (InvoiceID,PrintFeeName,UnitPrice,Unit,FeeAmount,TaxAmount) VALUES (@p0,'运输费',@p1,@p2,@p3,1090)", lID, Math.Abs(decAmount), Math.Sign(decAmount), decAmount)
        Return lID
    End Function

    Private Shared Function Invoice(ByVal oService As SysServer, ByVal lID As Integer) As DataRow
        Return oService.DB_Query("SELECT * FROM SvcInvoice WHERE InvoiceID=@p0", lID).Rows(0)
    End Function

    Private Shared Sub AssertFiles(ByVal dr As DataRow)
        ' Each address must end in the invoice number plus extension, e.g. number N gives …/N.pdf,
        ' …/N.ofd and …/N.xml.
        Assert.EndsWith("/" & CStr(dr("AccountCode")) & ".pdf", CStr(dr("ServicePdfUrl")))
        Assert.EndsWith("/" & CStr(dr("AccountCode")) & ".ofd", CStr(dr("ServiceOFDUrl")))
        Assert.EndsWith("/" & CStr(dr("AccountCode")) & ".xml", CStr(dr("ServiceXMLUrl")))
    End Sub

    <Fact>
    Public Sub IssueStoresTheNumberDateAndFileAddresses()
        Dim oService As SysServer = Server()
        Dim lID As Integer = NewInvoice(oService, Buyer, 1090D)
        Dim oResult As EDIResult = Exec(oService, "baiwang.output.invoice.issue", strKeyID:=CStr(lID))
        Assert.True(oResult.OK)
        Assert.Equal("", oResult.ErrorMessage)
        ' ServicePointManager.SecurityProtocol is process-wide, so this checks that the issue call
        ' left TLS 1.2 set.
        Assert.Equal(Net.SecurityProtocolType.Tls12, Net.ServicePointManager.SecurityProtocol)
        Dim dr As DataRow = Invoice(oService, lID)
        ' The number must be exactly 20 digits, and the date within a minute of now.
        Assert.Matches("^\d{20}$", CStr(dr("AccountCode")))
        Assert.InRange(CDate(dr("InvoiceDate")), Now.AddMinutes(-1), Now.AddMinutes(1))
        AssertFiles(dr)
    End Sub

    <Fact>
    Public Sub FormatCreateStoresTheFileAddressesOfAnIssuedInvoice()
        Dim oService As SysServer = Server()
        Dim lID As Integer = NewInvoice(oService, Buyer, 545D)
        Exec(oService, "baiwang.output.invoice.issue", strKeyID:=CStr(lID))
        ' Clearing the addresses first shows that the format-create call writes them itself rather
        ' than leaving the issue call's values in place.
        oService.DB_Exec("UPDATE SvcInvoice SET ServicePdfUrl='',ServiceOFDUrl='',ServiceXMLUrl='' WHERE InvoiceID=@p0", lID)
        Dim oResult As EDIResult = Exec(oService, "baiwang.output.format.create", strKeyID:=CStr(lID))
        Assert.True(oResult.OK)
        Assert.Equal("", oResult.ErrorMessage)
        AssertFiles(Invoice(oService, lID))
        Assert.Equal(332, CInt(LastHis(oService)("EDIType")))
    End Sub

    <Fact>
    Public Sub RedInvoiceAddStoresTheConfirmationAndIssuesTheRedInvoice()
        Dim oService As SysServer = Server()
        Dim lBlue As Integer = NewInvoice(oService, Buyer, 2180D)
        Exec(oService, "baiwang.output.invoice.issue", strKeyID:=CStr(lBlue))
        Dim strBlue As String = CStr(Invoice(oService, lBlue)("AccountCode"))
        ' The red invoice negates the blue amount and names the blue number in OldAccountCode,
        ' which the red-confirmation call works from.
        Dim lRed As Integer = NewInvoice(oService, Buyer, -2180D, strOld:=strBlue)
        Dim oResult As EDIResult = Exec(oService, "baiwang.output.redinvoice.add", strKeyID:=CStr(lRed))
        Assert.True(oResult.OK)
        Assert.Equal("", oResult.ErrorMessage)
        Dim dr As DataRow = Invoice(oService, lRed)
        ' The red invoice gets a confirmation number and a 20-digit number of its own, different
        ' from the blue one.
        Assert.Matches("^\d{20}$", CStr(dr("ServiceRedCode")))
        Assert.Matches("^\d{20}$", CStr(dr("AccountCode")))
        Assert.NotEqual(strBlue, CStr(dr("AccountCode")))
        AssertFiles(dr)
    End Sub

    <Fact>
    Public Sub QueryInvoicePoolSavesTheRangesNewInvoicesOnce()
        Dim oService As SysServer = Server()
        ' Issuing to the company's own tax code makes the invoice show up in the input pool
        ' queried below, with that code as SalesTaxNo.
        Dim strOwnTaxNo As String = CStr(oService.DB_Query("SELECT TaxCode FROM MTObject WHERE ObjectNo='0791'").Rows(0)(0))
        Dim lID As Integer = NewInvoice(oService, strOwnTaxNo, 327D)
        Exec(oService, "baiwang.output.invoice.issue", strKeyID:=CStr(lID))
        Dim strNumber As String = CStr(Invoice(oService, lID)("AccountCode"))
        ' The pool query runs twice; after each run exactly one row for the number must exist, so
        ' the second run must not save it again.
        For i As Integer = 1 To 2
            Dim oReceive As New EDIReceive With {.Method = "baiwang.input.invoice.queryinvoicepool"}
            ' Indexes 1 and 2 of EDIReceive carry the start and end dates, both today here, so the
            ' range is a single day.
            oReceive(1) = Today.ToString("yyyy-MM-dd")
            oReceive(2) = Today.ToString("yyyy-MM-dd")
            Assert.True(NewInterface(oService).EDIExecMethod(oReceive, New EDIResult))
            Dim dt As DataTable = oService.DB_Query("SELECT * FROM SvcInvoiceSupplierTB WHERE AccountCode=@p0", strNumber)
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal(strOwnTaxNo, CStr(dt.Rows(0)("SalesTaxNo")))
            Assert.Equal(327D, CDec(dt.Rows(0)("TotalAmount")))
            ' 327 is the invoice's total; 9% is the rate the pool reports for the line.
            Assert.Equal("9%", CStr(dt.Rows(0)("TaxRate")))
        Next
    End Sub

    <Fact>
    Public Sub PushInvoicePostsTheTotalsAndRecordsTheOutcome()
        Dim oService As SysServer = Server()
        Dim lID As Integer = NewInvoice(oService, Buyer, 218D)
        ' ZT.PushInvoice is expected to sum the account rows of the invoice: 100+100 = 200 net and
        ' 9+9 = 18 tax, while 109+109 = 218 matches the invoice total.
        oService.DB_Exec("INSERT INTO SvcAccount (TotalFeeAmount,TotalTaxAmount,TaxAmount,InvoID) VALUES (100,9,109,@p0),(100,9,109,@p0)", lID)
        Assert.True(Exec(oService, "ZT.PushInvoice", strKeyID:=CStr(lID)).OK)
        Dim drHis As DataRow = LastHis(oService)
        Assert.Equal(335, CInt(drHis("EDIType")))
        Assert.Equal(1, CInt(drHis("EDIStatus")))
        ' amount is the net fee, tax the tax, taxAmount the total with tax (the invoice's 218).
        Assert.Contains("""amount"":200.0,""tax"":18.0,""taxAmount"":218.0", CStr(drHis("HisData")))
        ' The reply is expected to echo the invoice's own code as sourceOrder.
        Assert.Contains("""sourceOrder"":""" & CStr(Invoice(oService, lID)("InvoiceCode")) & """", CStr(drHis("HisResultData")))
    End Sub

    <Fact>
    Public Sub RefusalOfThePlatformIsReportedWithItsMessage()
        Dim oService As SysServer = Server()
        ' A header total of 1000 against a line of 1090 makes the platform refuse; its message
        ' becomes ErrorMessage and goes into the history, and no number is stored.
        Dim lID As Integer = NewInvoice(oService, Buyer, 1090D, decTotal:=1000D)
        Dim oResult As EDIResult = Exec(oService, "baiwang.output.invoice.issue", strKeyID:=CStr(lID))
        Assert.Equal("invoice_total_price_tax 1000.0000 differs from the lines' total 1090", oResult.ErrorMessage)
        Assert.Equal("", CStr(Invoice(oService, lID)("AccountCode")))
        Assert.Contains("differs from", CStr(LastHis(oService)("HisMsg")))
    End Sub
End Class
