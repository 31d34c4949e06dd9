' Stand-in for the customer's system that receives WMS.ExpStockList (the stock list of a customer,
' posted as data_content=<JSON array>): keeps each list it is sent and answers that it got it.
Public Class StockListServer
    Inherits PartnerServer

    Public Const Port As Integer = 8712

    ''' <summary>The posted contents (what follows "data_content="), oldest first.</summary>
    Public ReadOnly Received As New List(Of String)

    Public Sub New()
        MyBase.New(Port)
    End Sub

    Protected Overrides Function Answer(ByVal strMethod As String, ByVal strPath As String, ByVal q As Specialized.NameValueCollection, ByVal strBody As String) As String
        Dim strData As String = Text.RegularExpressions.Regex.Replace(strBody, "^\w+=", "")
        Received.Add(strData)
        Console.WriteLine("stock list received: " & strData)
        Return "{""RetStatus"":""1"",""RetMsg"":""received " & JArray.Parse(strData).Count & " lines""}"
    End Function
End Class
