''' <summary>
''' The PiConnect and TSYS gateways through handleClient.ProcessClient, against the PiConnect stand-in
''' on the port that the test configuration's PIURL names.
''' </summary>
Public Class PiConnectTests
    Implements IDisposable

    Private Const Sale As String = "VISA~4111111111111111~1228~1~~12.50~~~12345~1 Main~Smith~~~123~~"
    ''' <summary>
    ''' The second field is the PTK, and \1 requires the same PTK at the end of the hosted-form
    ''' address.
    ''' </summary>
    Private Const PtkAnswer As String = "^approved~(PTK\d+)~~~~http://127\.0\.0\.1:18089/hpf/hpf\.php\?ptk=\1$"
    Private ReadOnly Service As Net.HttpListener = PiConnectStandIn.PiConnectService.Start(18089)

    Public Sub New()
        File.WriteAllText(BaseDir & "PiConnectSettings.xml", "<PiConnectData><PiConnectSettings><CompanyID>VISA</CompanyID><AccountID>ACCT1</AccountID><DeviceSN>SN1</DeviceSN><TransID /></PiConnectSettings></PiConnectData>")
        UseGateway("PiConnect")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Close()
    End Sub

    <Fact>
    Public Sub CardSaleAndReturn()
        ' The reply ends with the full card number, although the log below masks it.
        Assert.Matches("^approved~PI10001~\d+~Y~~4111111111111111$", Request(Sale))
        ' The log shows the card's last four digits and no CVV.
        Assert.Contains("""token"":""XXXXXXXXXXXX1111"",""expirationdate"":""122028"",""cvv"":""""", File.ReadAllText(BaseDir & "SolnoRen.log"))
        ' Without a card number the sale answers a PTK and hosted-form address instead of an
        ' approval, and still uses ticket 10002.
        Assert.Matches(PtkAnswer, Request(Sale.Replace("4111111111111111", "")))
        Assert.Contains("<TransID>10002</TransID>", File.ReadAllText(BaseDir & "PiConnectSettings.xml"))
        Assert.Matches("^approved~PI10003~\d+~N~~4111111111111111$", Request("VISA~4111111111111111~1228~2~~5.00~~~~~~~~~~"))
        Assert.Matches("^not approved~~\d+~Y~~4111111111111111$", Request(Sale.Replace("12.50", "0.00")))
    End Sub

    <Fact>
    Public Sub OtherCardActionsAnswerAPtk()
        For Each Code As String In {"3", "4", "20"}
            Assert.Matches(PtkAnswer, Request("VISA~~~" & Code & "~~12.50~~~~~~~~~~"))
        Next
    End Sub

    <Fact>
    Public Sub Ach()
        Assert.Matches("^approved~ACH10001~\d+~~$", Request("VISA~12345678~Y~21~~25.00~~021000021~~1 Main~John Smith~~~C~~"))
        Assert.Equal("not approved~~~~", Request("VISA~12345678~Y~22~~25.00~~~~1 Main~John Smith~~~C~~"))
        ' Unlike the card sale, which is logged with LogStatus off, the ACH calls leave no log
        ' file.
        Assert.False(File.Exists(BaseDir & "SolnoRen.log"))
    End Sub

    <Fact>
    Public Sub Emv()
        Assert.Equal("yes~~~~", Request("EMV"))
        Dim PTK As String = Text.RegularExpressions.Regex.Match(Request(Sale.Replace("4111111111111111", "")), PtkAnswer).Groups(1).Value
        Assert.Contains("complete", Request("EMVSTATUS~" & PTK))
        Assert.Matches("^approved~PI10001~\d+~Y~~\w{16}~XXXXXXXXXXXX\d{4}~\d{4}~STAND-IN CARDHOLDER~VISA$", Request("EMVRESULT~" & PTK))

        Assert.Contains("unknown", Request("EMVSTATUS~PTK0"))
        Assert.StartsWith("not approved~", Request("EMVRESULT~PTK0"))
    End Sub

    <Fact>
    Public Sub TsysTakesThePiConnectPath()
        UseGateway("Payment Innovators (TSYS)")
        Assert.Equal("yes~~~~", Request("EMV"))
        Assert.Matches("^approved~PI10001~", Request(Sale))
        Assert.Contains("""TransactionResult"":true", File.ReadAllText(BaseDir & "SolnoRen.log"))
    End Sub
End Class
