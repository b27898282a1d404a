''' <summary>
''' The Paygateway gateways (Open Edge PayMover, PPI PayMover and ChargeItPro) through
''' handleClient.ProcessClient, with the Paygateway stand-in answering.
''' </summary>
Public Class PayMoverTests
    ''' <summary>
    ''' The first field names the company whose PPISettings row supplies the account token, and the
    ''' sixth is the amount.
    ''' </summary>
    Private Const Sale As String = "VISA~4111111111111111~1228~1~~12.50~~~12345~1 Main~Smith~~~123~~"
    Private Const AchDebit As String = "VISA~12345678~Y~21~~25.00~~021000021~~1 Main~John Smith~~~C~~"

    Public Sub New()
        ' A new instance is made for each test, so every test starts with TOKEN1 for VISA and an
        ' empty TransID, and its order ids count from 10001.
        File.WriteAllText(BaseDir & "PPISettings.xml", "<PPIData><PPISettings><CompanyID>VISA</CompanyID><AccountToken>TOKEN1</AccountToken><TransID /></PPISettings></PPIData>")
    End Sub

    <Fact>
    Public Sub CardTransactions()
        UseGateway("Open Edge PayMover")
        Assert.Equal("approved~AP10001~10001~Y~M", Request(Sale))
        Assert.Equal("approved~AP10002~10002~Y~M", Request(Sale))
        ' The last order id used is written back to the company's TransID.
        Assert.Contains("<TransID>10002</TransID>", File.ReadAllText(BaseDir & "PPISettings.xml"))
        Assert.Equal("approved~AP10003~10003~N~P", Request("VISA~~~3~~12.50~~~~~~~~~~"))
        Assert.Equal("approved~AP10004~10004~N~P~PAYER1111", Request("VISA~4111111111111111~1228~20~~~~~~~~~~~~"))

        ' No row for the company, and an amount of zero
        Assert.StartsWith("cancelled~~", Request(Sale.Replace("VISA", "AMEX")))
        Assert.StartsWith("not approved~~10005~", Request(Sale.Replace("12.50", "0.00")))
    End Sub

    <Fact>
    Public Sub AchDebitAndNegativeAmountAsCredit()
        UseGateway("PPI PayMover")
        Assert.Equal("approved~10001~10001~~", Request(AchDebit))
        Assert.Equal("approved~10002~10002~~", Request(AchDebit.Replace("25.00", "-25.00")))
    End Sub

    <Fact>
    Public Sub ChargeItProAnswersLikePayMover()
        UseGateway("ChargeItPro")
        Assert.Equal("yes~~~~", Request("EMV"))
        Assert.Equal("approved~10001~10001~~", Request(AchDebit))
        ' With LogStatus off no log file appears; the next request turns it on.
        Assert.False(File.Exists(BaseDir & "SolnoRen.log"))
        Assert.Equal("approved~AP10002~10002~Y~M", Request(Sale, True))
        Assert.Contains(Sale, File.ReadAllText(BaseDir & "SolnoRen.log"))
    End Sub

    <Fact>
    Public Sub LogsAndErrors()
        UseGateway("Open Edge PayMover")
        Request(Sale, False)
        Request(AchDebit, False)
        Assert.False(File.Exists(BaseDir & "SolnoRen.log"))
        Request(Sale, True)
        Assert.Contains(Sale, File.ReadAllText(BaseDir & "SolnoRen.log"))

        ' Swiped track data with imported card data that lacks its fields throws.
        Assert.Equal("cancelled~~error~", Request("VISA~~1228~1~~12.50~~;4111=2812?~~~~~~~~1|2"))
        ' The exception text, with the request, goes to debug.log.
        Assert.Contains("Exception: VISA~~1228~1", File.ReadAllText(BaseDir & "debug.log"))
    End Sub
End Class
