' Stand-in for the PiConnect payment service that handleClient calls at PIURL for the gateways "PiConnect"
' and "Payment Innovators (TSYS)". The service itself is not rebuilt: this small HTTP server on 127.0.0.1
' answers the calls handleClient makes, with the fields it reads, computed from each request. It also
' plays the customer's card device: a PTK is completed with a card it makes up once.
' Start: mono PiConnectStandIn.exe PORT, then set PIURL in SolnoRen.exe.config to http://127.0.0.1:PORT/
Public Module PiConnectService

    ' Each PTK with the request that asked for it, and the card that completed it.
    Private ReadOnly Requests As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly Cards As New Dictionary(Of String, Dictionary(Of String, Object))
    Private ReadOnly Chance As New Random
    Private Numbers As Integer = 0

    Sub Main(ByVal args As String())
        Start(Convert.ToInt32(args(0)))
        Console.WriteLine("PiConnect stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 at the port and answers in the background until the listener is stopped.
    ''' </summary>
    Public Function Start(ByVal Port As Integer) As HttpListener
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Worker As New Thread(Sub() Serve(Listener))
        Worker.IsBackground = True
        Worker.Start()
        Return Listener
    End Function

    Private Sub Serve(ByVal Listener As HttpListener)
        Do
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Exit Sub ' the listener was stopped
            End Try
            Dim Body As String = New StreamReader(Context.Request.InputStream).ReadToEnd()
            Dim Answer As Object
            SyncLock Requests
                Answer = Reply(Context.Request.Url.AbsolutePath, Context.Request.QueryString, Body)
            End SyncLock
            Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(Answer))
            Context.Response.ContentType = "application/json"
            Context.Response.OutputStream.Write(Data, 0, Data.Length)
            Context.Response.Close()
        Loop
    End Sub

    Private Function Reply(ByVal Path As String, ByVal Query As Specialized.NameValueCollection, ByVal Body As String) As Dictionary(Of String, Object)
        Dim Request As New Dictionary(Of String, String)
        If Body.Length > 0 Then Request = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(Body)
        Dim PTK As String = Query("ptk")
        Dim Approved As Boolean

        Select Case Path
            Case "/transaction/request"
                Approved = Field(Request, "account").Length > 0 AndAlso Amount(Request) > 0
                Return Fields("TransactionResult", Approved, "AuthCode", If(Approved, "PI" & Field(Request, "ticketid"), ""),
                              "TransactionID", NextNumber(), "AvsResponse", AvsResponse(Request), "Token", Field(Request, "token"))
            Case "/hpf/ptkrequest.php"
                PTK = "PTK" & NextNumber()
                Requests(PTK) = Request
                Return Fields("Status", True, "PTK", PTK)
            Case "/hpf/actions"
                Dim Known As Boolean = PTK IsNot Nothing AndAlso Requests.ContainsKey(PTK)
                If Query("action") = "status" Then Return Fields("PTK", PTK, "Status", If(Known, "complete", "unknown PTK"))
                If Known Then Return Complete(PTK)
                Return Fields("TransactionResult", False)
            Case "/ach/request.php"
                Approved = Field(Request, "checkaccount").Length > 0 AndAlso Field(Request, "checkrouting").Length > 0 AndAlso Amount(Request) > 0
                Return Fields("TransactionResult", Approved, "AuthCode", If(Approved, "ACH" & Field(Request, "ticketid"), ""),
                              "UniqueID", If(Approved, NextNumber(), ""))
        End Select
        Return Fields("Status", False, "Error", "unknown call " & Path)
    End Function

    ' The device completes a PTK once, with a card it makes up.
    Private Function Complete(ByVal PTK As String) As Dictionary(Of String, Object)
        If Not Cards.ContainsKey(PTK) Then
            Dim Request As Dictionary(Of String, String) = Requests(PTK)
            Dim Number As String = "4" & Chance.Next(1000000, 9999999) & Chance.Next(10000000, 99999999)
            Cards(PTK) = Fields("TransactionResult", True, "AuthCode", "PI" & Field(Request, "ticketid"), "TransactionID", NextNumber(),
                                "AvsResponse", AvsResponse(Request), "Token", Guid.NewGuid().ToString("N").Substring(0, 16),
                                "AccountNum", Number.Substring(12), "ExpirationDate", Date.Today.AddYears(3).ToString("MMyyyy"),
                                "CardHolder", "STAND-IN CARDHOLDER", "CardType", "VISA")
        End If
        Return Cards(PTK)
    End Function

    Private Function Fields(ByVal ParamArray NamesAndValues() As Object) As Dictionary(Of String, Object)
        Dim Result As New Dictionary(Of String, Object)
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Result(NamesAndValues(i)) = NamesAndValues(i + 1)
        Next
        Return Result
    End Function

    Private Function Field(ByVal Request As Dictionary(Of String, String), ByVal Name As String) As String
        If Request.ContainsKey(Name) AndAlso Request(Name) IsNot Nothing Then Return Request(Name)
        Return ""
    End Function

    Private Function Amount(ByVal Request As Dictionary(Of String, String)) As Double
        Dim Total As Double
        Double.TryParse(Field(Request, "amount"), NumberStyles.Any, CultureInfo.InvariantCulture, Total)
        Return Total
    End Function

    Private Function AvsResponse(ByVal Request As Dictionary(Of String, String)) As String
        Return If(Field(Request, "zip").Length > 0, "Y", "N")
    End Function

    Private Function NextNumber() As String
        Numbers += 1
        Return (100000 + Numbers).ToString()
    End Function
End Module
