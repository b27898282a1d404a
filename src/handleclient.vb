' Handles one framed client message: ProcessClient drops a five-character header, reverses the
' DPCrypt character shift, reads tilde-separated fields and picks a handler from the configured
' gateway name. ProcessPPIPayMover and ProcessChargeItPro send Paygateway request objects, while
' ProcessPiConnect and the EMV functions exchange JSON with the PIURL service. Handlers take
' per-action keys and an incrementing TransID from datasets saved back through AppConfig, and they
' log to files in the application base directory. They return tilde-separated replies that
' ProcessClient shifts and frames. Option Compare Text makes =, Select Case, StrComp and InStr
' comparisons ignore case here.
Option Compare Text

Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' Instance fields hold the datasets that the handlers pass to AppConfig for filling and saving,
''' and the base address for every HTTP call; all other per-request data lives in locals.
''' </summary>
Public Class handleClient

    ''' <summary>
    ''' Passed to AppConfig.GetPPIDataSet and SavePPIDataSet by both ProcessPPIPayMover and
    ''' ProcessChargeItPro; table 0 columns are read as action name, account token and last TransID.
    ''' </summary>
    Dim PPIDataSet As New DataSet
    ''' <summary>
    ''' Filled and saved the same way by ProcessPiConnect; table 0 columns are action name, account
    ''' key, serial number and last TransID.
    ''' </summary>
    Dim PiConnectDataSet As New DataSet
    Dim ChargeItProDataSet As New DataSet
    ''' <summary>
    ''' Read from the PIURL app setting when the instance is created; every PiConnect and EMV URL is
    ''' this value with a relative path appended directly, so the setting needs its own trailing
    ''' separator.
    ''' </summary>
    ReadOnly PIURL As String = System.Configuration.ConfigurationManager.AppSettings("PIURL")
    ''' <summary>
    ''' A single double-quote character, used to build the JSON request bodies by hand.
    ''' </summary>
    Const DQ As String = """"

    ''' <summary>
    ''' Takes the raw framed message and returns a framed, shifted reply; LogStatus is only passed
    ''' on to the handlers.
    ''' </summary>
    Function ProcessClient(ByVal MsgStr As String, ByVal LogStatus As Boolean) As String
        Dim AppConfig As New SolnoRen.AppConfig
        AppConfig.GetSettings()
        ' The gateway string is compared with fixed names below; case doesn't matter under Option
        ' Compare Text, but spelling and spacing must match, and a name that matches none leaves
        ' the default error reply.
        Dim PaymentGateway As String = AppConfig.GetPaymentGateway
        Dim MessageStr, ResultStr, MessageLen As String
        Dim RequestType As String
        ' Trim off header length and get result message
        MessageStr = Mid(MsgStr, 6, MsgStr.Length)
        ' Mid from position 6 keeps everything after the fifth character, a header like the one
        ' built at the end of this method, and its digits are not checked; a message of five or
        ' fewer characters becomes ''. DPDecrypt then lowers each character code by one.
        MessageStr = DPDecrypt(MessageStr)
        ' Default reply, kept when no gateway name matches or when a gateway has no handler for
        ' EMVSTATUS or EMVRESULT; split on '~' it gives 'cancelled', '', 'error', the message text
        ' and a trailing ''.
        ResultStr = "cancelled~~error~Communication Error~"
        ' Field 0 serves as the request type for the EMV checks here and, inside the handlers, as
        ' the action name used for the dataset lookup.
        RequestType = DPGetResult(MessageStr, 0)

        ' Both PayMover names route the same way: an EMV query is answered 'no~~~~' without
        ' contacting a gateway, EMVSTATUS and EMVRESULT keep the default error reply, and
        ' everything else goes to ProcessPPIPayMover.
        If PaymentGateway = "Open Edge PayMover" Then
            Select Case RequestType
                Case "EMV"
                    ResultStr = "no~~~~"
                ' An empty case leaves ResultStr at the default error reply instead of falling
                ' into Case Else.
                Case "EMVSTATUS", "EMVRESULT"
                Case Else
                    ResultStr = ProcessPPIPayMover(MessageStr, LogStatus)
            End Select
        End If

        ' Routed exactly like the branch above.
        If PaymentGateway = "PPI PayMover" Then
            Select Case RequestType
                Case "EMV"
                    ResultStr = "no~~~~"
                Case "EMVSTATUS", "EMVRESULT"
                Case Else
                    ResultStr = ProcessPPIPayMover(MessageStr, LogStatus)
            End Select
        End If

        ' These two names support EMV: the EMV query answers 'yes~~~~', EMVSTATUS and EMVRESULT
        ' pass the PTK from field 1 to the hosted-page calls, and other requests go to
        ' ProcessPiConnect.
        If PaymentGateway = "PiConnect" Then
            Select Case RequestType
                Case "EMV"
                    ResultStr = "yes~~~~"
                Case "EMVSTATUS"
                    ' The reply here is the unparsed HTTP body of the status call, not a
                    ' tilde-separated result.
                    ResultStr = GetEMVStatus(DPGetResult(MessageStr, 1), LogStatus)
                Case "EMVRESULT"
                    ' Returns a ten-field result built from the fetched transaction rather than a
                    ' five-field handler reply.
                    ResultStr = GetEMVResult(DPGetResult(MessageStr, 1), LogStatus)
                Case Else
                    ResultStr = ProcessPiConnect(MessageStr, LogStatus)
            End Select
        End If

        ' Routed exactly like the branch above.
        If PaymentGateway = "Payment Innovators (TSYS)" Then
            Select Case RequestType
                Case "EMV"
                    ResultStr = "yes~~~~"
                Case "EMVSTATUS"
                    ResultStr = GetEMVStatus(DPGetResult(MessageStr, 1), LogStatus)
                Case "EMVRESULT"
                    ResultStr = GetEMVResult(DPGetResult(MessageStr, 1), LogStatus)
                Case Else
                    ResultStr = ProcessPiConnect(MessageStr, LogStatus)
            End Select
        End If

        ' Answers 'yes' to the EMV query but, like the PayMover branches, leaves EMVSTATUS and
        ' EMVRESULT at the default reply.
        If PaymentGateway = "ChargeItPro" Then
            Select Case RequestType
                Case "EMV"
                    ResultStr = "yes~~~~"
                Case "EMVSTATUS", "EMVRESULT"
                Case Else
                    ResultStr = ProcessChargeItPro(MessageStr, LogStatus)
            End Select
        End If

        ' The length is taken before the shift, which never changes length; 'D4' pads to four
        ' digits, so 'no~~~~' (6 characters) gives '0006', and a reply of 10000 or more characters
        ' would get five digits.
        MessageLen = ResultStr.Length.ToString("D4")
        ResultStr = DPCrypt(ResultStr)
        ' For example 'no~~~~' leaves as '1' + '0006' + 'op' followed by four characters of code
        ' 127, each '~' (126) raised by one.
        ProcessClient = "1" + MessageLen + ResultStr

    End Function

    ''' <summary>
    ''' Sends one card or ACH transaction through the Paygateway client and returns
    ''' 'result~reference~orderid~avs~cvv', with a sixth payer-identifier field after an approved
    ''' token request; an exception inside either Try gives 'cancelled~~error~' instead.
    ''' </summary>
    Function ProcessPPIPayMover(ByVal MessageStr As String, ByVal LogStatus As Boolean) As String
        Dim DPAction, AccountNumber, ExpirationMonth, ExpirationYear, TransactionType As String
        Dim Amount, Zip, Track2, MagSwipe, Address, LastName, AuthCode, ReferenceNo As String
        Dim BankCode, WSCardCode As String
        Dim ImportCardData As String
        Dim i As Integer
        Dim TransactionCode As Integer
        Dim AppConfig As New SolnoRen.AppConfig
        Dim AccountToken As String
        ' Preallocated with 21 empty slots; once ImportCardData is split, the array holds only as
        ' many entries as there are pipe-separated parts.
        Dim ImportCardFields() As String = New String(20) {}
        Dim PPITransactionType As String
        Dim ResultStr, ResultCode, RefNumber, OrderID, ResultMsg, AVSResult, CVVResult As String
        Dim SpacePosition As Integer
        Dim LastCharStr As String
        Dim WebTransaction As Boolean
        Dim TransID As String

        ' Get Transaction information
        DPAction = DPGetResult(MessageStr, 0)
        ' Fields are positional: 0 action, 1 account number, 2 MMYY expiry or the ACH personal
        ' flag, 3 numeric transaction code, 5 amount, 6 reference number, 7 track data or the ACH
        ' routing number, 8 zip, 9 address, 10 name, 13 CVV or the ACH account-type code, 14
        ' WSCardCode, 15 pipe-separated card data or payer token.
        AccountNumber = DPGetResult(MessageStr, 1)
        ExpirationMonth = DPGetResult(MessageStr, 2)
        TransactionType = DPGetResult(MessageStr, 3)
        ExpirationYear = DPGetResult(MessageStr, 4)
        Amount = DPGetResult(MessageStr, 5)
        ReferenceNo = DPGetResult(MessageStr, 6)
        Track2 = DPGetResult(MessageStr, 7)
        Zip = DPGetResult(MessageStr, 8)
        Address = DPGetResult(MessageStr, 9)
        LastName = DPGetResult(MessageStr, 10)
        AuthCode = DPGetResult(MessageStr, 11)
        MagSwipe = DPGetResult(MessageStr, 12)
        BankCode = DPGetResult(MessageStr, 13)
        WSCardCode = DPGetResult(MessageStr, 14)
        ImportCardData = DPGetResult(MessageStr, 15)

        ' Trim all fields
        DPAction = TrimField(DPAction)
        ' Each field is cut at its first NUL and loses trailing white space; MagSwipe, WSCardCode
        ' and ImportCardData are not trimmed, so WSCardCode must be exactly '1' or '2' to match
        ' below.
        AccountNumber = TrimField(AccountNumber)
        ExpirationMonth = TrimField(ExpirationMonth)
        TransactionType = TrimField(TransactionType)
        Amount = TrimField(Amount)
        ReferenceNo = TrimField(ReferenceNo)
        Track2 = TrimField(Track2)
        Zip = TrimField(Zip)
        Address = TrimField(Address)
        LastName = TrimField(LastName)
        AuthCode = TrimField(AuthCode)
        BankCode = TrimField(BankCode)

        ' This is the class's own IsNumeric: '123456789' passes and is cut to '12345678', while
        ' 'ABC' becomes ''. ReferenceNo is used only by ACH VOID and QUERY requests.
        If IsNumeric(ReferenceNo) = False Then
            ' If extracted field is non-numeric, set to empty string
            ReferenceNo = ""
        End If
        ' If extracted field is longer than 8 digits, shorten it to 8
        If ReferenceNo.Length > 8 Then ReferenceNo = ReferenceNo.Substring(0, 8)

        ' The swiped-card path below reads the split array by index, so it needs at least nine
        ' parts.
        If ImportCardData.Length > 0 Then ImportCardFields = ImportCardData.Split("|"c)
        ' Process Payment Innovators PayMover Transactions
        ' Search for TransID based on credit card type
        AccountToken = ""
        TransID = "10000"
        ' Loads the dataset, then compares the action with column 0 of every row, ignoring case
        ' and trailing spaces; with no match the token stays '' and TransID stays '10000' without
        ' being saved.
        AppConfig.GetPPIDataSet(PPIDataSet)
        For i = 0 To PPIDataSet.Tables(0).Rows.Count - 1
            If StrComp(DPAction, PPIDataSet.Tables(0).Rows(i).Item(0).TrimEnd, CompareMethod.Text) = 0 Then
                AccountToken = PPIDataSet.Tables(0).Rows(i).Item(1)
                ' When searching, Set to 10000 if blank
                TransID = PPIDataSet.Tables(0).Rows(i).Item(2)
                If TransID.Length = 0 Then TransID = "10000"
                ' Increment TransID
                TransID = Convert.ToString(Convert.ToInt32(TransID) + 1)
                ' The counter is written back and saved before the gateway call, so a TransID is
                ' used up even if the request later fails; a stored '10041' sends '10042', and a
                ' blank cell sends '10001'. A non-integer cell makes Convert.ToInt32 throw here,
                ' outside any Try, so the exception leaves ProcessClient.
                PPIDataSet.Tables(0).Rows(i).Item(2) = TransID
                ' The loop does not stop at a match: every matching row is incremented and saved,
                ' and the last one supplies AccountToken and TransID.
                AppConfig.SavePPIDataSet(PPIDataSet)
            End If
        Next

        Dim ManagePayerData As Boolean = False
        Dim PayerIdentifier As String = ""
        Dim SPAN As String = ""
        ' Translate and set transaction type
        TransactionCode = Convert.ToInt32(TransactionType)
        ' Codes 1 to 5 map to card charge types, 20 to 24 to token and ACH operations, and any
        ' other code to SALE; the split at 21 below makes unmapped codes under 21 card sales and
        ' codes above 24 ACH requests with charge type SALE.
        Select Case TransactionCode
            Case 1
                PPITransactionType = "SALE"
            Case 2
                PPITransactionType = "CREDIT"
            Case 3
                PPITransactionType = "VOID"
            Case 4
                PPITransactionType = "AUTH"
            Case 5
                PPITransactionType = "FORCE_SALE"

                ' SolnoRen51 CardSave Get Token Transaction
            Case 20
                ' Token request: an AUTH for a fixed 1.00 with ManagePayerData set, sending the
                ' field-15 value as payer identifier and clearing ImportCardData so the split card
                ' fields are not used.
                PPITransactionType = "AUTH"
                ManagePayerData = True
                PayerIdentifier = ImportCardData
                ImportCardData = ""
                Amount = "1.00"

                ' SolnoRen51 Rebate (ACH Credit)
            Case 21
                ' A string compared with a number is converted to Double: '25.00' gives DEBIT, and
                ' '-12.50' gives CREDIT with amount '12.50'; a non-numeric amount throws outside
                ' any Try.
                If Amount >= 0 Then
                    PPITransactionType = "DEBIT"
                Else
                    PPITransactionType = "CREDIT"
                    Amount = Replace(Amount, "-", "")
                End If

                ' SolnoRen51 ACH Return (ACH Credit)
            Case 22
                PPITransactionType = "CREDIT"

                ' SolnoRen51 ACH Void (Void ACH Transaction)
            Case 23
                PPITransactionType = "VOID"

                ' SolnoRen51 Query Account (Get pre-approval status)
            Case 24
                PPITransactionType = "QUERY"

            Case Else
                PPITransactionType = "SALE"
        End Select

        ' If account data is SPAN, set flag and extract its last digits
        If StrComp(Mid(AccountNumber, 1, 9), "ENCRYPTED") = 0 Then
            ' StrComp follows Option Compare Text, so the nine-character prefix matches in any
            ' case; 'ENCRYPTED1234' yields SPAN '1234', the field-15 value becomes the payer
            ' identifier, and the account number and card data are cleared so neither is sent.
            ManagePayerData = True
            PayerIdentifier = ImportCardData
            SPAN = Mid(AccountNumber, 10, 4)
            ImportCardData = ""
            AccountNumber = ""

        End If
        ' Codes below 21 take the card path; 21 and above, including unmapped codes such as 25,
        ' take the ACH path.
        If TransactionCode < 21 Then

            ' Handle any CreditCard request
            Try
                Dim oRequest As New Paygateway.CreditCardRequest
                Dim oClient As New Paygateway.TransactionClient

                ' The same fixed cartridge type goes on every Paygateway request built here,
                ' including the follow-up VOID.
                oRequest.setCartridgeType("Northwind 7.4")
                oRequest.setChargeType(PPITransactionType)
                oRequest.setChargeTotal(Amount)
                ' ExpirationMonth holds MMYY: the first two characters are the month, and the last
                ' two get a '20' prefix for a four-digit year; Mid returns shorter strings on
                ' short input rather than throwing.
                oRequest.setExpireMonth(Mid(ExpirationMonth, 1, 2))
                oRequest.setExpireYear("20" + Mid(ExpirationMonth, 3, 2))
                ' Set unique TransID based on credit card type
                oRequest.setOrderId(TransID)
                oRequest.setBillAddressOne(Address)
                oRequest.setBillPostalCode(Zip)
                oRequest.setBillLastName(LastName)
                oRequest.setCreditCardVerificationNumber(BankCode)
                ' Track data selects the present-card path (RETAIL, condition code 7); without it
                ' any card number is keyed, and the condition code depends on WSCardCode and on
                ' whether a stored token is used.
                If Track2.Length > 0 Then
                    If ImportCardData.Length = 0 Then
                        ' If previous CardSave request, set track1 data
                        oRequest.setTrack1(Track2)
                    Else
                        ' Reads parts 1, 2, 4, 5, 8 and 6 of the split card data; with fewer than
                        ' nine parts an IndexOutOfRangeException lands in the Catch and the reply
                        ' becomes 'cancelled~~error~'.
                        oRequest.setTrack1(ImportCardFields(1))
                        oRequest.setTrack2(ImportCardFields(2))
                        ' Set Unencrypted Data
                        oRequest.setMagneticSignatureStatus(ImportCardFields(4))
                        oRequest.setMagneticSignature(ImportCardFields(5))
                        oRequest.setMSRKeySerialNumber(ImportCardFields(8))
                        oRequest.setMSRDeviceSerialNumber(ImportCardFields(6))
                        oRequest.setMSREncryptionType("MAGENSA_V5")
                    End If
                    oRequest.setIndustry("RETAIL")
                    oRequest.setTransactionConditionCode(7)
                Else
                    If AccountNumber.Length > 0 Then oRequest.setCreditCardNumber(AccountNumber)
                    ' WSCardCode '1' gives RETAIL with code 9; '2' gives DIRECT_MARKETING with
                    ' code 5; anything else is DIRECT_MARKETING with 6 when only a stored token
                    ' identifies the card, and with 2 otherwise.
                    If WSCardCode = "1" Then
                        oRequest.setIndustry("RETAIL")
                        oRequest.setTransactionConditionCode(9)
                    Else
                        oRequest.setIndustry("DIRECT_MARKETING")
                        If WSCardCode = "2" Then
                            oRequest.setTransactionConditionCode(5)
                        Else
                            If AccountNumber.Length = 0 And ManagePayerData = True Then
                                oRequest.setTransactionConditionCode(6)
                            Else
                                oRequest.setTransactionConditionCode(2)
                            End If
                        End If
                    End If
                End If

                ' False unless the token request or the ENCRYPTED prefix set it above.
                oRequest.setManagePayerData(ManagePayerData)
                If PayerIdentifier.Length > 0 Then oRequest.setPayerIdentifier(PayerIdentifier)
                If SPAN.Length > 0 Then oRequest.setSecurePrimaryAccountNumber(SPAN)

                ' AccountToken comes from the matched dataset row ('' if none matched); pResponse
                ' is typed Object, so the getter calls below are resolved at run time.
                Dim pResponse As Object = oClient.doTransaction(oRequest, AccountToken)

                ' Cleared so that only an approved token request adds a sixth field; for other
                ' requests the identifier sent to the gateway is not echoed back.
                PayerIdentifier = ""
                ' Response code '1' counts as approved, '100' as not approved, and any other code
                ' as cancelled.
                If pResponse.getResponseCode() = "1" Then

                    ' If GetToken, Get PayerIdentifier (CardSave)
                    If TransactionCode = 20 Then
                        ' The returned identifier becomes the reply's sixth field, and the 1.00
                        ' authorization that produced it is voided next with a new request under
                        ' the same TransID and token.
                        PayerIdentifier = pResponse.getPayerIdentifier()
                        ResultCode = "approved"

                        ' Void Authorization immediately
                        Dim oRequest2 As New Paygateway.CreditCardRequest
                        oRequest2.setCartridgeType("Northwind 7.4")
                        oRequest2.setChargeType("VOID")
                        oRequest2.setOrderId(TransID)
                        ' This void's response is not read, so the reply stays 'approved' whatever
                        ' it returns; an exception here still goes to the Catch and replaces the
                        ' whole reply.
                        Paygateway.TransactionClient.doTransaction(oRequest2, AccountToken)

                    ElseIf StrComp(PPITransactionType, "VOID") = 0 Then
                        ' Void Verification Request
                        oRequest.setChargeType("QUERY_PAYMENT")
                        ' After the first VOID returned code '1', the same request is resent as
                        ' QUERY_PAYMENT; only if the state is PAYMENT_APPROVED is it sent as VOID
                        ' once more and reported approved, otherwise it is reported not approved.
                        pResponse = oClient.doTransaction(oRequest, AccountToken)
                        If StrComp(pResponse.getState(), "PAYMENT_APPROVED") = 0 Then
                            ' Was the transaction ever batched to the Gateway?
                            oRequest.setChargeType("VOID")
                            pResponse = oClient.doTransaction(oRequest, AccountToken)
                            ResultCode = "approved"
                        Else
                            ResultCode = "not approved"
                        End If
                    Else
                        ResultCode = "approved"
                    End If
                ElseIf pResponse.getResponseCode() = "100" Then
                    ResultCode = "not approved"
                Else
                    ResultCode = "cancelled"
                End If
                ' These values come from whichever response arrived last, so after the void check
                ' they describe the query or the second void, not the first call.
                RefNumber = pResponse.getBankApprovalCode()
                OrderID = pResponse.getOrderID()
                ResultMsg = pResponse.getResponseCodeText()
                AVSResult = pResponse.getAvsCode()
                CVVResult = pResponse.getCreditCardVerificationResponse()
                ' Longer approval codes keep their first 16 characters; Len treats Nothing as 0,
                ' so a missing code passes through.
                If Len(RefNumber) > 16 Then RefNumber = RefNumber.Substring(0, 16)
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult + "~"
                ResultStr = ResultStr + CVVResult
                ' An approved token request therefore returns six fields, the last being the payer
                ' identifier; every other card reply has five.
                If PayerIdentifier.Length > 0 Then ResultStr = ResultStr + "~" + PayerIdentifier

                ' Logs the decrypted message and the reply, joined to the gateway's response text,
                ' only when LogStatus is true.
                If LogStatus = True Then WriteLog(MessageStr, ResultStr + ":" + ResultMsg)
            Catch ex As Exception
                ' Any exception while building, sending or reading the request ends here; the
                ' reply is the four-field 'cancelled~~error~' with no CVV field.
                ResultCode = "cancelled"
                RefNumber = ""
                OrderID = "error"
                ResultMsg = "Communication Error"
                AVSResult = ""
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult
                ' Writes the decrypted message, the reply and the exception text to debug.log in
                ' the application base directory, whatever LogStatus is.
                Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "debug.log")
                    w.WriteLine("Exception: " + MessageStr)
                    w.WriteLine(ResultStr)
                    w.WriteLine(ex.ToString())
                    w.Flush()
                    w.Close()
                End Using
            End Try
        Else
            ' Handle any ACH Request
            Try
                ' ACH requests use TransID as order ID and invoice number, and as reference ID for
                ' every charge type except VOID and QUERY.
                Dim oRequest As New Paygateway.AchRequest
                Dim oClient As New Paygateway.TransactionClient

                oRequest.setCartridgeType("Northwind 7.4")
                oRequest.setChargeType(PPITransactionType)
                oRequest.setChargeTotal(Amount)
                oRequest.setOrderId(TransID)
                oRequest.setBillAddressOne(Address)
                oRequest.setBillPostalCode(Zip)
                oRequest.setBillLastName(LastName)
                oRequest.setAccountNumber(AccountNumber)
                ' ExpirationMonth carries the account class here: exactly 'Y' (any case) is
                ' personal and splits the name at its first space, so 'First Middle Last' sends
                ' first name 'First' and last name 'Middle Last'; any other value is corporate,
                ' with the whole name as company.
                If StrComp(ExpirationMonth, "Y") = 0 Then
                    oRequest.setAccountClass(Paygateway.AchRequest.ACCOUNT_CLASS_PERSONAL)
                    SpacePosition = InStr(LastName, " ")
                    If SpacePosition > 0 Then
                        oRequest.setBillFirstName(Mid(LastName, 1, SpacePosition - 1))
                        oRequest.setBillLastName(Mid(LastName, SpacePosition + 1, LastName.Length))
                    Else
                        oRequest.setBillLastName(LastName)
                    End If
                Else
                    oRequest.setAccountClass(Paygateway.AchRequest.ACCOUNT_CLASS_CORPORATE)
                    oRequest.setBillCompany(LastName)
                End If
                WebTransaction = False

                ' BankCode may carry a second character: 'M' marks a web transaction and is then
                ' dropped, so 'SM' is savings over the web, while 'C' or 'CX' is checking with the
                ' prearranged condition code.
                If BankCode.Length > 1 Then
                    LastCharStr = Mid(BankCode, 2, 1)
                    If StrComp(LastCharStr, "M") = 0 Then
                        WebTransaction = True
                    End If
                    BankCode = Mid(BankCode, 1, 1)
                End If

                ' Set checking account type
                If StrComp(BankCode, "S") = 0 Then
                    oRequest.setAccountType(Paygateway.AchRequest.ACCOUNT_TYPE_SAVINGS)
                Else
                    oRequest.setAccountType(Paygateway.AchRequest.ACCOUNT_TYPE_CHECKING)
                End If

                oRequest.setCurrency("USD")
                oRequest.setOrderId(TransID)
                ' ReferenceNo was cleared if non-numeric and cut to eight characters, so a VOID or
                ' QUERY with a bad reference sends an empty one.
                If StrComp(PPITransactionType, "VOID") = 0 Then
                    oRequest.setReferenceId(ReferenceNo)
                Else
                    If StrComp(PPITransactionType, "QUERY") = 0 Then
                        oRequest.setReferenceId(ReferenceNo)
                    Else
                        oRequest.setReferenceId(TransID)
                    End If
                End If

                oRequest.setInvoiceNumber(TransID)
                ' Field 7, track data on card requests, holds the routing number on ACH requests.
                oRequest.setRoutingNumber(Track2)

                If WebTransaction = False Then
                    oRequest.setTransactionConditionCode(Paygateway.AchRequest.TCC_ACH_PREARRANGED_PAYMENT_AND_DEPOSIT)
                Else
                    oRequest.setTransactionConditionCode(Paygateway.AchRequest.TCC_ACH_WEB)
                End If
                Dim pResponse As Object = oClient.doTransaction(oRequest, AccountToken)
                ' Same code mapping as the card path, with no void check and no payer identifier
                ' on ACH replies.
                If pResponse.getResponseCode() = "1" Then
                    ' SolnoRen51 Initiate Transfer
                    ResultCode = "approved"
                ElseIf pResponse.getResponseCode() = "100" Then
                    ResultCode = "not approved"
                Else
                    ResultCode = "cancelled"
                End If
                ' On ACH replies the reference field is the gateway reference ID, capped at 16
                ' characters below; AVS and CVV stay empty but delimited, keeping five fields.
                RefNumber = pResponse.getReferenceId()
                OrderID = pResponse.getOrderID()
                ResultMsg = pResponse.getResponseCodeText()
                AVSResult = ""
                CVVResult = ""

                If Len(RefNumber) > 16 Then RefNumber = RefNumber.Substring(0, 16)
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult + "~"
                ResultStr = ResultStr + CVVResult
                If LogStatus = True Then WriteLog(MessageStr, ResultStr + ":" + ResultMsg)

            Catch ex As Exception
                ' Same four-field error reply and debug.log entry as the card path.
                ResultCode = "cancelled"
                RefNumber = ""
                OrderID = "error"
                ResultMsg = "Communication Error"
                AVSResult = ""
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult
                Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "debug.log")
                    w.WriteLine("Exception: " + MessageStr)
                    w.WriteLine(ResultStr)
                    w.WriteLine(ex.ToString())
                    w.Flush()
                    w.Close()
                End Using
            End Try
        End If

        ProcessPPIPayMover = ResultStr

    End Function


    ''' <summary>
    ''' Reads the same positional message as ProcessPPIPayMover plus field 16, but exchanges JSON
    ''' with the PIURL service: codes 1 and 2 charge or refund a card, other codes under 21 request
    ''' a hosted payment page, and 21 and above send ACH requests. Replies use the same tilde
    ''' layout, with a sixth field holding a token or hosted-page URL when one is returned.
    ''' </summary>
    Function ProcessPiConnect(ByVal MessageStr As String, ByVal LogStatus As Boolean) As String
        Dim DPAction, AccountNumber, ExpirationMonth, ExpirationYear, TransactionType As String
        Dim Amount, Zip, Track2, MagSwipe, Address, LastName, AuthCode, ReferenceNo As String
        Dim BankCode, WSCardCode As String
        Dim ImportCardData As String
        Dim AccountKey, SerialNumber As String
        Dim i As Integer
        Dim TransactionCode As Integer
        Dim AppConfig As New SolnoRen.AppConfig
        Dim ImportCardFields() As String = New String(20) {}
        Dim PiTransactionType As String
        Dim PiResult As String
        Dim ResultStr, ResultCode, RefNumber, OrderID, AVSResult, CVVResult As String
        Dim SpacePosition As Integer
        Dim ConfirmationNumber As String
        Dim TransID As String
        Dim SPAN As String

        ' Get Transaction information
        DPAction = DPGetResult(MessageStr, 0)
        AccountNumber = DPGetResult(MessageStr, 1)
        ExpirationMonth = DPGetResult(MessageStr, 2)
        TransactionType = DPGetResult(MessageStr, 3)
        ExpirationYear = DPGetResult(MessageStr, 4)
        Amount = DPGetResult(MessageStr, 5)
        ReferenceNo = DPGetResult(MessageStr, 6)
        Track2 = DPGetResult(MessageStr, 7)
        Zip = DPGetResult(MessageStr, 8)
        Address = DPGetResult(MessageStr, 9)
        LastName = DPGetResult(MessageStr, 10)
        AuthCode = DPGetResult(MessageStr, 11)
        MagSwipe = DPGetResult(MessageStr, 12)
        BankCode = DPGetResult(MessageStr, 13)
        WSCardCode = DPGetResult(MessageStr, 14)
        ImportCardData = DPGetResult(MessageStr, 15)
        ' Only this handler reads field 16; when it is non-empty after trimming, it replaces the
        ' serial number from the dataset.
        ConfirmationNumber = DPGetResult(MessageStr, 16)

        ' Trim all fields
        DPAction = TrimField(DPAction)
        AccountNumber = TrimField(AccountNumber)
        ExpirationMonth = TrimField(ExpirationMonth)
        TransactionType = TrimField(TransactionType)
        Amount = TrimField(Amount)
        ReferenceNo = TrimField(ReferenceNo)
        Track2 = TrimField(Track2)
        Zip = TrimField(Zip)
        Address = TrimField(Address)
        LastName = TrimField(LastName)
        AuthCode = TrimField(AuthCode)
        BankCode = TrimField(BankCode)

        If IsNumeric(ReferenceNo) = False Then
            ' If extracted field is non-numeric, set to empty string
            ReferenceNo = ""
        End If
        ' If extracted field is longer than 8 digits, shorten it to 8
        If ReferenceNo.Length > 8 Then ReferenceNo = ReferenceNo.Substring(0, 8)

        If ImportCardData.Length > 0 Then ImportCardFields = ImportCardData.Split("|"c)
        ' Trimmed here, before its only use in the serial-number override below.
        ConfirmationNumber = TrimField(ConfirmationNumber)
        ' Process PiConnect Transactions
        ' Search for AccountKey and SerialNumber based on the action name
        AccountKey = ""
        SerialNumber = ""
        TransID = "10000"
        ' Same scan and counter rule as the PayMover lookup, but the counter is column 3 and
        ' columns 1 and 2 give the account key and serial number; a blank counter cell sends and
        ' stores '10001'.
        AppConfig.GetPiConnectDataSet(PiConnectDataSet)
        For i = 0 To PiConnectDataSet.Tables(0).Rows.Count - 1
            If StrComp(DPAction, PiConnectDataSet.Tables(0).Rows(i).Item(0).TrimEnd, CompareMethod.Text) = 0 Then
                AccountKey = PiConnectDataSet.Tables(0).Rows(i).Item(1)
                SerialNumber = PiConnectDataSet.Tables(0).Rows(i).Item(2)
                TransID = PiConnectDataSet.Tables(0).Rows(i).Item(3)
                ' When searching by TransID, 
                ' Set TransID to "10000" if previously blank and increment, like PPI
                If TransID.Length = 0 Then TransID = "10000"
                TransID = Convert.ToString(Convert.ToInt32(TransID) + 1)
                PiConnectDataSet.Tables(0).Rows(i).Item(3) = TransID
                AppConfig.SavePiConnectDataSet(PiConnectDataSet)

            End If
        Next
        ' The override wins over any matched row, and it also applies when no row matched.
        If ConfirmationNumber.Length > 0 Then SerialNumber = ConfirmationNumber

        Dim ManagePayerData As Boolean = False
        Dim PayerIdentifier As String = ""
        ' Translate and set transaction type
        TransactionCode = Convert.ToInt32(TransactionType)
        ' The names below are sent as the JSON 'method' value; unmapped codes get 'achcredit',
        ' which goes to the hosted-page request for codes under 21 and to the ACH request for
        ' codes above 24.
        Select Case TransactionCode
            Case 1
                PiTransactionType = "creditsale"
            Case 2
                PiTransactionType = "creditreturn"
            Case 3
                PiTransactionType = "creditvoid"
            Case 4
                PiTransactionType = "creditauth"
            Case 5
                PiTransactionType = "FORCE_SALE"

                ' SolnoRen51 CardSave Get Token Transaction
            Case 20
                ' Code 20 is routed to the hosted-page branch, which adds the field-15 value as
                ' 'token' when it is non-empty.
                PiTransactionType = "gettoken"
                ManagePayerData = True
                PayerIdentifier = ImportCardData
                ImportCardData = ""
                Amount = "1.00"

                ' SolnoRen51 Rebate (ACH Credit)
            Case 21
                ' Same numeric comparison as in ProcessPPIPayMover: a negative amount becomes
                ' 'achreturn' with the minus sign removed, so '-40' sends '40'.
                If Amount >= 0 Then
                    PiTransactionType = "achsale"
                Else
                    PiTransactionType = "achreturn"
                    Amount = Replace(Amount, "-", "")
                End If

                ' SolnoRen51 ACH Return (ACH Credit)
            Case 22
                PiTransactionType = "achcredit"

                ' SolnoRen51 ACH Void (Void ACH Transaction)
            Case 23
                PiTransactionType = "achvoid"

                ' SolnoRen51 Query Account (Get pre-approval status)
            Case 24
                PiTransactionType = "fetch"

            Case Else
                PiTransactionType = "achcredit"
        End Select

        ' If account data is SPAN, set flag and extract its last digits
        If StrComp(Mid(AccountNumber, 1, 9), "ENCRYPTED") = 0 Then
            ' Setting ManagePayerData here decides which of the card request shapes below is used
            ' for codes 1 and 2.
            ManagePayerData = True
            PayerIdentifier = ImportCardData
            SPAN = Mid(AccountNumber, 10, 4)
            ImportCardData = ""
            AccountNumber = ""
        End If
        ' Handle any CreditCard request
        If TransactionCode = 1 Or TransactionCode = 2 Then
            Try
                Dim JSONRequest As String
                Dim JSONResult As String
                JSONRequest = "{" + DQ + "method" + DQ + ":" + DQ + PiTransactionType + DQ + ","
                JSONRequest = JSONRequest + DQ + "account" + DQ + ":" + DQ + AccountKey + DQ + ","
                JSONRequest = JSONRequest + DQ + "sn" + DQ + ":" + DQ + SerialNumber + DQ + ","

                ' Three shapes: a keyed card number is sent as 'token' with expiry and CVV to
                ' transaction/request; no card number and no stored token asks ptkrequest.php for
                ' a hosted page; a stored token from the ENCRYPTED prefix is sent with its expiry
                ' to transaction/request.
                If ManagePayerData = False Then
                    If AccountNumber.Length > 0 Then
                        JSONRequest = JSONRequest + DQ + "token" + DQ + ":" + DQ + AccountNumber + DQ + ","
                        ' Expiry goes out as the month followed by a four-digit year: the MMYY
                        ' field's first two characters, then '20', then its last two.
                        JSONRequest = JSONRequest + DQ + "expirationdate" + DQ + ":" + DQ + Mid(ExpirationMonth, 1, 2) + "20" + Mid(ExpirationMonth, 3, 2) + DQ + ","
                        JSONRequest = JSONRequest + DQ + "cvv" + DQ + ":" + DQ + BankCode + DQ + ","

                    Else
                        ' 'omni' is 'no' when the serial number is empty or 'NA' (any case) and
                        ' 'yes' otherwise; PayerIdentifier is still '' on this path, because only
                        ' the token request or the ENCRYPTED prefix fills it, and both set
                        ' ManagePayerData.
                        If SerialNumber.Length = 0 Or StrComp(SerialNumber, "NA") = 0 Then
                            JSONRequest = JSONRequest + DQ + "omni" + DQ + ":" + DQ + "no" + DQ + ","
                        Else
                            JSONRequest = JSONRequest + DQ + "omni" + DQ + ":" + DQ + "yes" + DQ + ","
                        End If
                        JSONRequest = JSONRequest + DQ + "token" + DQ + ":" + DQ + PayerIdentifier + DQ + ","
                    End If
                Else
                    JSONRequest = JSONRequest + DQ + "token" + DQ + ":" + DQ + PayerIdentifier + DQ + ","
                    JSONRequest = JSONRequest + DQ + "expirationdate" + DQ + ":" + DQ + Mid(ExpirationMonth, 1, 2) + "20" + Mid(ExpirationMonth, 3, 2) + DQ + ","

                End If
                ' Fixed values for paysource, userid, ccardlevel and receipt follow the variable
                ' fields, and the closing brace comes with 'receipt', so that key must stay last.
                JSONRequest = JSONRequest + DQ + "paysource" + DQ + ":" + DQ + "PHONE" + DQ + ","
                JSONRequest = JSONRequest + DQ + "amount" + DQ + ":" + DQ + Amount + DQ + ","
                JSONRequest = JSONRequest + DQ + "ticketid" + DQ + ":" + DQ + TransID + DQ + ","
                JSONRequest = JSONRequest + DQ + "userid" + DQ + ":" + DQ + "Northwind" + DQ + ","
                JSONRequest = JSONRequest + DQ + "address" + DQ + ":" + DQ + Address + DQ + ","
                JSONRequest = JSONRequest + DQ + "zip" + DQ + ":" + DQ + Zip + DQ + ","
                JSONRequest = JSONRequest + DQ + "lastname" + DQ + ":" + DQ + LastName + DQ + ","
                JSONRequest = JSONRequest + DQ + "ccardlevel" + DQ + ":" + DQ + "LEVEL2" + DQ + ","
                JSONRequest = JSONRequest + DQ + "receipt" + DQ + ":" + DQ + "no" + DQ + "}"

                ' Get Token or Request Payment
                If ManagePayerData = False Then
                    If AccountNumber.Length > 0 Then
                        ' A JSON boolean 'TransactionResult' comes back from GetJSONResult as
                        ' 'True', which the case-insensitive StrComp matches with 'true'; any
                        ' other value, or a missing key (''), gives 'not approved'.
                        JSONResult = SendJSONRequest(PIURL + "transaction/request", JSONRequest)
                        PiResult = GetJSONResult(JSONResult, "TransactionResult")
                        If StrComp(PiResult, "true") = 0 Then
                            ResultCode = "approved"
                        Else
                            ResultCode = "not approved"
                        End If
                        RefNumber = GetJSONResult(JSONResult, "AuthCode")
                        OrderID = GetJSONResult(JSONResult, "TransactionID")
                        AVSResult = GetJSONResult(JSONResult, "AvsResponse")
                        CVVResult = ""
                        ' A returned token becomes the reply's sixth field.
                        PayerIdentifier = GetJSONResult(JSONResult, "Token")
                        ' The log shows the card number's last four digits and no CVV.
                        WriteLog(Replace(Replace(JSONRequest, AccountNumber, "XXXXXXXXXXXX" + Right(AccountNumber, 4)), DQ + "cvv" + DQ + ":" + DQ + BankCode, DQ + "cvv" + DQ + ":" + DQ), JSONResult)
                    Else

                        ' Hosted-page request: 'Status' decides approval, the returned PTK becomes
                        ' the reference field, and the sixth field is PIURL + 'hpf/hpf.php?ptk=' +
                        ' that PTK.
                        JSONResult = SendJSONRequest(PIURL + "hpf/ptkrequest.php", JSONRequest)
                        PiResult = GetJSONResult(JSONResult, "Status")

                        If StrComp(PiResult, "true") = 0 Then
                            ResultCode = "approved"
                        Else
                            ResultCode = "not approved"
                        End If
                        RefNumber = GetJSONResult(JSONResult, "PTK")
                        OrderID = ""
                        AVSResult = ""
                        CVVResult = ""
                        PayerIdentifier = PIURL + "hpf/hpf.php?ptk=" + RefNumber
                        ' This call and the other card-path WriteLog calls run whatever LogStatus
                        ' is; only the ACH branch checks it.
                        WriteLog(JSONRequest, JSONResult)
                    End If
                Else

                    ' Stored-token request: same endpoint and result fields as the keyed case,
                    ' logged unmasked because the body holds no card number or CVV.
                    JSONResult = SendJSONRequest(PIURL + "transaction/request", JSONRequest)
                    PiResult = GetJSONResult(JSONResult, "TransactionResult")
                    If StrComp(PiResult, "true") = 0 Then
                        ResultCode = "approved"
                    Else
                        ResultCode = "not approved"
                    End If
                    RefNumber = GetJSONResult(JSONResult, "AuthCode")
                    OrderID = GetJSONResult(JSONResult, "TransactionID")
                    AVSResult = GetJSONResult(JSONResult, "AvsResponse")
                    CVVResult = ""
                    PayerIdentifier = GetJSONResult(JSONResult, "Token")
                    WriteLog(JSONRequest, JSONResult)
                End If

                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult + "~"
                ResultStr = ResultStr + CVVResult
                ' GetJSONResult returns Nothing for a JSON null token, so Nothing is ruled out
                ' before Length is read.
                If Not PayerIdentifier Is Nothing Then
                    If PayerIdentifier.Length > 0 Then ResultStr = ResultStr + "~" + PayerIdentifier
                End If

            Catch ex As Exception
                ' Four-field error reply plus a debug.log entry; HTTP error statuses raise
                ' WebException from GetResponse and also end here.
                ResultCode = "cancelled"
                RefNumber = ""
                OrderID = "error"
                AVSResult = ""
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult
                Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "debug.log")
                    w.WriteLine("Exception: " + MessageStr)
                    w.WriteLine(ResultStr)
                    w.WriteLine(ex.ToString())
                    w.Flush()
                    w.Close()
                End Using
            End Try
        ElseIf TransactionCode < 21 Then
            ' Card Authorize, Preauth Capture, CashAdvance, Preauth, Accept Card, ReAuthorize, Verify AVS https://pipay.io/hpf/hpf.php?ptk=PTK
            Try
                ' Codes 3, 4, 5, 20 and any other code under 21 except 1 and 2 request a hosted
                ' page with the amount fixed at '0.00' and omni 'no'.
                Dim JSONRequest As String
                Dim JSONResult As String

                JSONRequest = "{" + DQ + "method" + DQ + ":" + DQ + PiTransactionType + DQ + ","
                JSONRequest = JSONRequest + DQ + "account" + DQ + ":" + DQ + AccountKey + DQ + ","
                JSONRequest = JSONRequest + DQ + "sn" + DQ + ":" + DQ + SerialNumber + DQ + ","
                JSONRequest = JSONRequest + DQ + "omni" + DQ + ":" + DQ + "no" + DQ + ","
                JSONRequest = JSONRequest + DQ + "paysource" + DQ + ":" + DQ + "PHONE" + DQ + ","
                JSONRequest = JSONRequest + DQ + "amount" + DQ + ":" + DQ + "0.00" + DQ + ","
                JSONRequest = JSONRequest + DQ + "ticketid" + DQ + ":" + DQ + TransID + DQ + ","
                JSONRequest = JSONRequest + DQ + "userid" + DQ + ":" + DQ + "Northwind" + DQ + ","
                JSONRequest = JSONRequest + DQ + "address" + DQ + ":" + DQ + Address + DQ + ","
                JSONRequest = JSONRequest + DQ + "zip" + DQ + ":" + DQ + Zip + DQ + ","
                JSONRequest = JSONRequest + DQ + "lastname" + DQ + ":" + DQ + LastName + DQ + ","
                JSONRequest = JSONRequest + DQ + "ccardlevel" + DQ + ":" + DQ + "LEVEL2" + DQ + ","
                ' The token key is added only for a non-empty identifier, so requests without one
                ' leave the key out rather than sending an empty value.
                If Not PayerIdentifier Is Nothing Then
                    If PayerIdentifier.Length > 0 Then JSONRequest = JSONRequest + DQ + "token" + DQ + ":" + DQ + PayerIdentifier + DQ + ","
                End If
                JSONRequest = JSONRequest + DQ + "receipt" + DQ + ":" + DQ + "no" + DQ + "}"

                JSONResult = SendJSONRequest(PIURL + "hpf/ptkrequest.php", JSONRequest)
                PiResult = GetJSONResult(JSONResult, "Status")

                If StrComp(PiResult, "true") = 0 Then
                    ResultCode = "approved"
                Else
                    ResultCode = "not approved"
                End If
                ' The PTK is both the reference field and the end of the sixth-field URL; if the
                ' key is missing the reference is '', but the URL is still added, ending in
                ' '?ptk='.
                RefNumber = GetJSONResult(JSONResult, "PTK")
                OrderID = ""
                AVSResult = ""
                CVVResult = ""
                PayerIdentifier = PIURL + "hpf/hpf.php?ptk=" + RefNumber
                WriteLog(JSONRequest, JSONResult)

                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult + "~"
                ResultStr = ResultStr + CVVResult
                If Not PayerIdentifier Is Nothing Then
                    If PayerIdentifier.Length > 0 Then ResultStr = ResultStr + "~" + PayerIdentifier
                End If

            Catch ex As Exception
                ResultCode = "cancelled"
                RefNumber = ""
                OrderID = "error"
                AVSResult = ""
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult
                Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "debug.log")
                    w.WriteLine("Exception: " + MessageStr)
                    w.WriteLine(ResultStr)
                    w.WriteLine(ex.ToString())
                    w.Flush()
                    w.Close()
                End Using
            End Try
        Else
            ' Handle any ACH Request 
            Try
                ' Account and routing numbers come from fields 1 and 7 and the check number is
                ' always empty; BankCode is not shortened here, so only exactly 'S' (any case)
                ' selects Savings, and 'SM' or any other value selects Checking.
                Dim JSONRequest As String
                Dim JSONResult As String
                JSONRequest = "{" + DQ + "method" + DQ + ":" + DQ + PiTransactionType + DQ + ","
                JSONRequest = JSONRequest + DQ + "account" + DQ + ":" + DQ + AccountKey + DQ + ","
                JSONRequest = JSONRequest + DQ + "checkaccount" + DQ + ":" + DQ + AccountNumber + DQ + ","
                JSONRequest = JSONRequest + DQ + "checkrouting" + DQ + ":" + DQ + Track2 + DQ + ","
                JSONRequest = JSONRequest + DQ + "checknumber" + DQ + ":" + DQ + DQ + ","
                If StrComp(BankCode, "S") = 0 Then
                    JSONRequest = JSONRequest + DQ + "checktype" + DQ + ":" + DQ + "Savings" + DQ + ","
                Else
                    JSONRequest = JSONRequest + DQ + "checktype" + DQ + ":" + DQ + "Checking" + DQ + ","
                End If
                JSONRequest = JSONRequest + DQ + "amount" + DQ + ":" + DQ + Amount + DQ + ","
                JSONRequest = JSONRequest + DQ + "ticketid" + DQ + ":" + DQ + TransID + DQ + ","
                JSONRequest = JSONRequest + DQ + "paysource" + DQ + ":" + DQ + "PPD" + DQ + ","
                ' The name is always split at its first space here, with no personal or corporate
                ' flag: 'First Middle Last' sends firstname 'First' and lastname 'Middle Last'.
                SpacePosition = InStr(LastName, " ")
                If SpacePosition > 0 Then
                    JSONRequest = JSONRequest + DQ + "firstname" + DQ + ":" + DQ + Mid(LastName, 1, SpacePosition - 1) + DQ + ","
                    JSONRequest = JSONRequest + DQ + "lastname" + DQ + ":" + DQ + Mid(LastName, SpacePosition + 1, LastName.Length) + DQ + ","
                Else
                    JSONRequest = JSONRequest + DQ + "lastname" + DQ + ":" + DQ + LastName + DQ + ","
                End If
                JSONRequest = JSONRequest + DQ + "address" + DQ + ":" + DQ + Address + DQ + ","
                JSONRequest = JSONRequest + DQ + "zip" + DQ + ":" + DQ + Zip + DQ + ","
                ' 'userid' carries the closing brace, so any new key must be added before it.
                JSONRequest = JSONRequest + DQ + "userid" + DQ + ":" + DQ + "Northwind" + DQ + "}"

                JSONResult = SendJSONRequest(PIURL + "ach/request.php", JSONRequest)
                ' On approval an empty AuthCode falls back to TransID, for example '10042', and
                ' OrderID comes from 'UniqueID'; on refusal both stay ''.
                PiResult = GetJSONResult(JSONResult, "TransactionResult")
                If StrComp(PiResult, "true") = 0 Then
                    ResultCode = "approved"
                    RefNumber = GetJSONResult(JSONResult, "AuthCode")
                    If Len(RefNumber) = 0 Then RefNumber = TransID
                    OrderID = GetJSONResult(JSONResult, "UniqueID")
                Else
                    ResultCode = "not approved"
                    RefNumber = ""
                    OrderID = ""
                End If
                AVSResult = ""
                CVVResult = ""

                If Len(RefNumber) > 16 Then RefNumber = RefNumber.Substring(0, 16)
                ' Only this branch of ProcessPiConnect honours LogStatus before writing the
                ' request and response.
                If LogStatus = True Then WriteLog(JSONRequest, JSONResult)
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult + "~"
                ResultStr = ResultStr + CVVResult
            Catch ex As Exception
                ' Same four-field error reply and debug.log entry as the other branches.
                ResultCode = "cancelled"
                RefNumber = ""
                OrderID = "error"
                AVSResult = ""
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult
                Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "debug.log")
                    w.WriteLine("Exception: " + MessageStr)
                    w.WriteLine(ResultStr)
                    w.WriteLine(ex.ToString())
                    w.Flush()
                    w.Close()
                End Using
            End Try
        End If

        ProcessPiConnect = ResultStr
    End Function


    ''' <summary>
    ''' Sends a GET to the status action for one PTK and returns the response body unchanged, or
    ''' 'cancelled' if the request throws; the pair is logged whatever LogStatus is, and
    ''' ProcessClient frames the body as it stands.
    ''' </summary>
    Function GetEMVStatus(ByVal PTK As String, ByVal LogStatus As Boolean) As String
        Dim ResponseStr As String
        Dim RequestStr As String
        ' The PTK goes into the query string exactly as received in field 1, without encoding.
        RequestStr = PIURL + "hpf/actions?action=status&ptk=" + PTK
        Try
            ResponseStr = SendJSONGet(RequestStr)
        Catch ex As Exception
            ResponseStr = "cancelled"
        End Try
        WriteLog(RequestStr, ResponseStr)

        GetEMVStatus = ResponseStr

    End Function

    ''' <summary>
    ''' Fetches a hosted-page transaction by PTK and returns ten tilde fields: result, auth code,
    ''' transaction ID, AVS, empty CVV, token, masked account, MMYY expiry, card holder and card
    ''' type. Any exception, including a failed fetch or a body that isn't a JSON object, gives
    ''' 'cancelled' with the other nine fields empty.
    ''' </summary>
    Function GetEMVResult(ByVal PTK As String, ByVal LogStatus As Boolean) As String
        Dim PiResult As String
        Dim ResultStr, ResultCode, RefNumber, OrderID, AVSResult, CVVResult As String
        Dim TokenNum, AccountNum, ExpirationDate, CardHolder, CardType As String
        Dim RequestStr As String
        Dim ResponseStr As String
        RequestStr = PIURL + "hpf/actions?action=fetch&ptk=" + PTK
        Try
            ResponseStr = SendJSONGet(RequestStr)
            PiResult = GetJSONResult(ResponseStr, "TransactionResult")
            If StrComp(PiResult, "true") = 0 Then
                ResultCode = "approved"
            Else
                ResultCode = "not approved"
            End If
            RefNumber = GetJSONResult(ResponseStr, "AuthCode")
            OrderID = GetJSONResult(ResponseStr, "TransactionID")
            AVSResult = GetJSONResult(ResponseStr, "AvsResponse")
            CVVResult = ""
            TokenNum = GetJSONResult(ResponseStr, "Token")
            AccountNum = GetJSONResult(ResponseStr, "AccountNum")
            ' Only a four-character value is padded: '1234' becomes twelve X characters followed
            ' by '1234'; any other length passes through unchanged.
            If AccountNum.Length = 4 Then AccountNum = "XXXXXXXXXXXX" + AccountNum
            ExpirationDate = GetJSONResult(ResponseStr, "ExpirationDate")
            ' Keeps the first two and last two characters, so 'MM/YY' and 'MMYYYY' both become
            ' 'MMYY'; Mid and Right return shorter strings on short input rather than throwing.
            ExpirationDate = Mid(ExpirationDate, 1, 2) + Right(ExpirationDate, 2)
            CardHolder = GetJSONResult(ResponseStr, "CardHolder")
            CardType = GetJSONResult(ResponseStr, "CardType")
        Catch ex As Exception
            ResponseStr = "cancelled"
            ResultCode = "cancelled"
            RefNumber = ""
            OrderID = ""
            AVSResult = ""
            CVVResult = ""
            TokenNum = ""
            AccountNum = ""
            ExpirationDate = ""
            CardHolder = ""
            CardType = ""
        End Try
        ResultStr = ResultCode + "~"
        ResultStr = ResultStr + RefNumber + "~"
        ResultStr = ResultStr + OrderID + "~"
        ResultStr = ResultStr + AVSResult + "~"
        ResultStr = ResultStr + CVVResult + "~"
        ResultStr = ResultStr + TokenNum + "~"
        ResultStr = ResultStr + AccountNum + "~"
        ResultStr = ResultStr + ExpirationDate + "~"
        ResultStr = ResultStr + CardHolder + "~"
        ResultStr = ResultStr + CardType
        ' Logs the request URL with the raw response, or 'cancelled' after a failure, on every
        ' call.
        WriteLog(RequestStr, ResponseStr)

        GetEMVResult = ResultStr

    End Function


    ''' <summary>
    ''' Posts a UTF-8 JSON body and returns the whole response text; error statuses and network
    ''' failures surface as exceptions from GetResponse, and every caller makes this call inside a
    ''' Try.
    ''' </summary>
    Function SendJSONRequest(ByVal URL As String, ByVal RequestStr As String) As String

        Dim encoding As New System.Text.UTF8Encoding()
        Dim byteData As Byte() = encoding.GetBytes(RequestStr)

        Dim postReq As HttpWebRequest = HttpWebRequest.Create(URL)
        postReq.Method = "POST"
        postReq.KeepAlive = True
        postReq.ContentType = "application/json"
        ' ContentLength is the UTF-8 byte count, not the character count, so non-ASCII names and
        ' addresses still match the bytes written.
        postReq.ContentLength = byteData.Length

        ' The body has to be written and its stream closed before GetResponse is called.
        Dim postreqstream As Stream = postReq.GetRequestStream()
        postreqstream.Write(byteData, 0, byteData.Length)
        postreqstream.Close()

        Dim postresponse As HttpWebResponse
        postresponse = postReq.GetResponse()
        Dim postreqreader As StreamReader = New StreamReader(postresponse.GetResponseStream())
        SendJSONRequest = postreqreader.ReadToEnd
        postreqreader.Close()
        ' The reader and response are closed only when reading succeeds; otherwise the exception
        ' goes to the caller.
        postresponse.Close()
    End Function

    Function SendJSONGet(ByVal URL As String) As String
        Dim postresponse As HttpWebResponse

        ' A plain GET with no body: the URL, query string included, is the whole request.
        Dim postReq As HttpWebRequest = HttpWebRequest.Create(URL)
        postReq.Method = "GET"
        postReq.KeepAlive = True
        postReq.ContentType = "application/json"

        postresponse = postReq.GetResponse()
        Dim postreqreader As StreamReader = New StreamReader(postresponse.GetResponseStream())
        SendJSONGet = postreqreader.ReadToEnd
        postreqreader.Close()
        postresponse.Close()
    End Function


    ''' <summary>
    ''' Parses a flat JSON object and returns one top-level value as a string: booleans become
    ''' 'True' or 'False', numbers their text, a missing key '' and a JSON null Nothing. Parsing
    ''' sits outside the Try, so a body that isn't a JSON object throws to the caller.
    ''' </summary>
    Function GetJSONResult(ByVal ResultStr As String, ByVal ResultField As String) As String
        Dim ResultStruct As Object = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(ResultStr)
        Try
            GetJSONResult = ResultStruct.Item(ResultField)
        Catch ex As Exception
            GetJSONResult = ""
        End Try

    End Function


    ''' <summary>
    ''' Appends two lines, the request and then the response, each stamped with the local time, to
    ''' SolnoRen.log in the application base directory; File.AppendText creates the file if it is
    ''' missing.
    ''' </summary>
    Sub WriteLog(ByVal RequestStr As String, ByVal ResponseStr As String)
        ' The using statement automatically flushes AND CLOSES the stream and calls 
        ' IDisposable.Dispose on the stream object.
        ' NOTE: do not use FileStream for logging since it will 
        '       lock the file and not let you read it while the app is still running!
        Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "SolnoRen.log")
            Dim CurrentDateTime As Date = DateTime.Now
            Dim DateString As String
            ' The 'G' format follows the current culture, so the stamp layout depends on the
            ' machine's regional settings.
            DateString = CurrentDateTime.ToString("G")
            w.WriteLine(DateString + ": " + RequestStr)
            w.WriteLine(DateString + ": " + ResponseStr)
            w.Flush()
            w.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors ProcessPPIPayMover step for step, with the same Paygateway requests, code mapping,
    ''' error handling and reply layout; its success log lines are written inline, in the same
    ''' format WriteLog produces.
    ''' </summary>
    Function ProcessChargeItPro(ByVal MessageStr As String, ByVal LogStatus As Boolean) As String
        Dim DPAction, AccountNumber, ExpirationMonth, ExpirationYear, TransactionType As String
        Dim Amount, Zip, Track2, MagSwipe, Address, LastName, AuthCode, ReferenceNo As String
        Dim BankCode, WSCardCode As String
        Dim ImportCardData As String
        Dim i As Integer
        Dim TransactionCode As Integer
        Dim AppConfig As New SolnoRen.AppConfig
        Dim AccountToken As String
        Dim ImportCardFields() As String = New String(20) {}
        Dim PPITransactionType As String
        Dim ResultStr, ResultCode, RefNumber, OrderID, ResultMsg, AVSResult, CVVResult As String
        Dim SpacePosition As Integer
        Dim LastCharStr As String
        Dim WebTransaction As Boolean
        Dim TransID As String

        ' Get Transaction information
        DPAction = DPGetResult(MessageStr, 0)
        AccountNumber = DPGetResult(MessageStr, 1)
        ExpirationMonth = DPGetResult(MessageStr, 2)
        TransactionType = DPGetResult(MessageStr, 3)
        ExpirationYear = DPGetResult(MessageStr, 4)
        Amount = DPGetResult(MessageStr, 5)
        ReferenceNo = DPGetResult(MessageStr, 6)
        Track2 = DPGetResult(MessageStr, 7)
        Zip = DPGetResult(MessageStr, 8)
        Address = DPGetResult(MessageStr, 9)
        LastName = DPGetResult(MessageStr, 10)
        AuthCode = DPGetResult(MessageStr, 11)
        MagSwipe = DPGetResult(MessageStr, 12)
        BankCode = DPGetResult(MessageStr, 13)
        WSCardCode = DPGetResult(MessageStr, 14)
        ImportCardData = DPGetResult(MessageStr, 15)

        ' Trim all fields
        DPAction = TrimField(DPAction)
        AccountNumber = TrimField(AccountNumber)
        ExpirationMonth = TrimField(ExpirationMonth)
        TransactionType = TrimField(TransactionType)
        Amount = TrimField(Amount)
        ReferenceNo = TrimField(ReferenceNo)
        Track2 = TrimField(Track2)
        Zip = TrimField(Zip)
        Address = TrimField(Address)
        LastName = TrimField(LastName)
        AuthCode = TrimField(AuthCode)
        BankCode = TrimField(BankCode)

        If IsNumeric(ReferenceNo) = False Then
            ' If extracted field is non-numeric, set to empty string
            ReferenceNo = ""
        End If
        ' If extracted field is longer than 8 digits, shorten it to 8
        If ReferenceNo.Length > 8 Then ReferenceNo = ReferenceNo.Substring(0, 8)

        If ImportCardData.Length > 0 Then ImportCardFields = ImportCardData.Split("|"c)

        ' Process ChargeItPro PayMover Transactions
        ' Search for TransID based on credit card type
        AccountToken = ""
        TransID = "10000"
        ' Uses the same PPIDataSet columns and AppConfig calls as ProcessPPIPayMover, so both
        ' handlers advance the TransID stored for a given action name.
        AppConfig.GetPPIDataSet(PPIDataSet)
        For i = 0 To PPIDataSet.Tables(0).Rows.Count - 1
            If StrComp(DPAction, PPIDataSet.Tables(0).Rows(i).Item(0).TrimEnd, CompareMethod.Text) = 0 Then
                AccountToken = PPIDataSet.Tables(0).Rows(i).Item(1)
                ' When searching, Set to 10000 if blank
                TransID = PPIDataSet.Tables(0).Rows(i).Item(2)
                If TransID.Length = 0 Then TransID = "10000"
                ' Increment TransID
                TransID = Convert.ToString(Convert.ToInt32(TransID) + 1)
                ' Saved before the request is built, so a later failure still uses up the number;
                ' a non-integer cell throws above, outside any Try.
                PPIDataSet.Tables(0).Rows(i).Item(2) = TransID
                AppConfig.SavePPIDataSet(PPIDataSet)
            End If
        Next

        Dim ManagePayerData As Boolean = False
        Dim PayerIdentifier As String = ""
        Dim SPAN As String = ""
        ' Translate and set transaction type
        TransactionCode = Convert.ToInt32(TransactionType)
        Select Case TransactionCode
            Case 1
                PPITransactionType = "SALE"
            Case 2
                PPITransactionType = "CREDIT"
            Case 3
                PPITransactionType = "VOID"
            Case 4
                PPITransactionType = "AUTH"
            Case 5
                PPITransactionType = "FORCE_SALE"

                ' SolnoRen51 CardSave Get Token Transaction
            Case 20
                PPITransactionType = "AUTH"
                ManagePayerData = True
                PayerIdentifier = ImportCardData
                ImportCardData = ""
                Amount = "1.00"

                ' SolnoRen51 Rebate (ACH Credit)
            Case 21
                ' Compared as a number: '-8.75' gives CREDIT for '8.75', and zero or positive
                ' gives DEBIT.
                If Amount >= 0 Then
                    PPITransactionType = "DEBIT"
                Else
                    PPITransactionType = "CREDIT"
                    Amount = Replace(Amount, "-", "")
                End If

                ' SolnoRen51 ACH Return (ACH Credit)
            Case 22
                PPITransactionType = "CREDIT"

                ' SolnoRen51 ACH Void (Void ACH Transaction)
            Case 23
                PPITransactionType = "VOID"

                ' SolnoRen51 Query Account (Get pre-approval status)
            Case 24
                PPITransactionType = "QUERY"

            Case Else
                PPITransactionType = "SALE"
        End Select

        ' If account data is SPAN, set flag and extract its last digits
        If StrComp(Mid(AccountNumber, 1, 9), "ENCRYPTED") = 0 Then
            ' The prefix check ignores case; 'ENCRYPTED9876' keeps '9876' as SPAN and sends the
            ' field-15 token in place of a card number.
            ManagePayerData = True
            PayerIdentifier = ImportCardData
            SPAN = Mid(AccountNumber, 10, 4)
            ImportCardData = ""
            AccountNumber = ""

        End If
        ' Same split as in the PayMover handler: below 21 is a card request, 21 and up an ACH
        ' request.
        If TransactionCode < 21 Then

            ' Handle any CreditCard request
            Try
                Dim oRequest As New Paygateway.CreditCardRequest
                Dim oClient As New Paygateway.TransactionClient

                oRequest.setCartridgeType("Northwind 7.4")
                oRequest.setChargeType(PPITransactionType)
                oRequest.setChargeTotal(Amount)
                oRequest.setExpireMonth(Mid(ExpirationMonth, 1, 2))
                oRequest.setExpireYear("20" + Mid(ExpirationMonth, 3, 2))
                ' Set unique TransID based on credit card type
                oRequest.setOrderId(TransID)
                oRequest.setBillAddressOne(Address)
                oRequest.setBillPostalCode(Zip)
                oRequest.setBillLastName(LastName)
                oRequest.setCreditCardVerificationNumber(BankCode)
                ' Condition codes follow the same table: swiped 7; WSCardCode '1' gives 9 and '2'
                ' gives 5; a stored token without a card number gives 6; anything else 2.
                If Track2.Length > 0 Then
                    If ImportCardData.Length = 0 Then
                        ' If previous CardSave request, set track1 data
                        oRequest.setTrack1(Track2)
                    Else
                        ' Needs at least nine pipe-separated parts; a shorter value throws into
                        ' the Catch below.
                        oRequest.setTrack1(ImportCardFields(1))
                        oRequest.setTrack2(ImportCardFields(2))
                        ' Set Unencrypted Data
                        oRequest.setMagneticSignatureStatus(ImportCardFields(4))
                        oRequest.setMagneticSignature(ImportCardFields(5))
                        oRequest.setMSRKeySerialNumber(ImportCardFields(8))
                        oRequest.setMSRDeviceSerialNumber(ImportCardFields(6))
                        oRequest.setMSREncryptionType("MAGENSA_V5")
                    End If
                    oRequest.setIndustry("RETAIL")
                    oRequest.setTransactionConditionCode(7)
                Else
                    If AccountNumber.Length > 0 Then oRequest.setCreditCardNumber(AccountNumber)
                    If WSCardCode = "1" Then
                        oRequest.setIndustry("RETAIL")
                        oRequest.setTransactionConditionCode(9)
                    Else
                        oRequest.setIndustry("DIRECT_MARKETING")
                        If WSCardCode = "2" Then
                            oRequest.setTransactionConditionCode(5)
                        Else
                            If AccountNumber.Length = 0 And ManagePayerData = True Then
                                oRequest.setTransactionConditionCode(6)
                            Else
                                oRequest.setTransactionConditionCode(2)
                            End If
                        End If
                    End If
                End If

                oRequest.setManagePayerData(ManagePayerData)
                If PayerIdentifier.Length > 0 Then oRequest.setPayerIdentifier(PayerIdentifier)
                If SPAN.Length > 0 Then oRequest.setSecurePrimaryAccountNumber(SPAN)

                ' Response code '1' is approved, '100' not approved, anything else cancelled.
                Dim pResponse As Object = oClient.doTransaction(oRequest, AccountToken)

                PayerIdentifier = ""
                If pResponse.getResponseCode() = "1" Then

                    ' If GetToken, Get PayerIdentifier (CardSave)
                    If TransactionCode = 20 Then
                        ' Keeps the returned identifier, then voids the 1.00 authorization under
                        ' the same TransID without reading that void's response.
                        PayerIdentifier = pResponse.getPayerIdentifier()
                        ResultCode = "approved"

                        ' Void Authorization immediately
                        Dim oRequest2 As New Paygateway.CreditCardRequest
                        oRequest2.setCartridgeType("Northwind 7.4")
                        oRequest2.setChargeType("VOID")
                        oRequest2.setOrderId(TransID)
                        Paygateway.TransactionClient.doTransaction(oRequest2, AccountToken)

                    ElseIf StrComp(PPITransactionType, "VOID") = 0 Then
                        ' Void Verification Request
                        oRequest.setChargeType("QUERY_PAYMENT")
                        ' The VOID is confirmed with QUERY_PAYMENT and repeated only when the
                        ' state is PAYMENT_APPROVED.
                        pResponse = oClient.doTransaction(oRequest, AccountToken)
                        If StrComp(pResponse.getState(), "PAYMENT_APPROVED") = 0 Then
                            ' Was the transaction ever batched to the Gateway?
                            oRequest.setChargeType("VOID")
                            pResponse = oClient.doTransaction(oRequest, AccountToken)
                            ResultCode = "approved"
                        Else
                            ResultCode = "not approved"
                        End If
                    Else
                        ResultCode = "approved"
                    End If
                ElseIf pResponse.getResponseCode() = "100" Then
                    ResultCode = "not approved"
                Else
                    ResultCode = "cancelled"
                End If
                RefNumber = pResponse.getBankApprovalCode()
                OrderID = pResponse.getOrderID()
                ResultMsg = pResponse.getResponseCodeText()
                AVSResult = pResponse.getAvsCode()
                CVVResult = pResponse.getCreditCardVerificationResponse()
                ' A longer approval code keeps its first 16 characters.
                If Len(RefNumber) > 16 Then RefNumber = RefNumber.Substring(0, 16)
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult + "~"
                ResultStr = ResultStr + CVVResult
                If PayerIdentifier.Length > 0 Then ResultStr = ResultStr + "~" + PayerIdentifier

                ' Two time-stamped lines, the message and then the reply joined to the gateway
                ' text by ':', written only when LogStatus is true.
                If LogStatus = True Then
                    Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "SolnoRen.log")
                        Dim CurrentDateTime As Date = DateTime.Now
                        Dim DateString As String
                        DateString = CurrentDateTime.ToString("G")
                        w.WriteLine(DateString + ": " + MessageStr)
                        w.WriteLine(DateString + ": " + ResultStr + ":" + ResultMsg)
                        w.Flush()
                        w.Close()
                    End Using
                End If
            Catch ex As Exception
                ' The four-field 'cancelled~~error~' reply and a debug.log entry, whatever
                ' LogStatus is.
                ResultCode = "cancelled"
                RefNumber = ""
                OrderID = "error"
                ResultMsg = "Communication Error"
                AVSResult = ""
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult
                Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "debug.log")
                    w.WriteLine("Exception: " + MessageStr)
                    w.WriteLine(ResultStr)
                    w.WriteLine(ex.ToString())
                    w.Flush()
                    w.Close()
                End Using
            End Try
        Else
            ' Handle any ACH Request
            Try
                Dim oRequest As New Paygateway.AchRequest
                Dim oClient As New Paygateway.TransactionClient

                oRequest.setCartridgeType("Northwind 7.4")
                oRequest.setChargeType(PPITransactionType)
                oRequest.setChargeTotal(Amount)
                oRequest.setOrderId(TransID)
                oRequest.setBillAddressOne(Address)
                oRequest.setBillPostalCode(Zip)
                oRequest.setBillLastName(LastName)
                oRequest.setAccountNumber(AccountNumber)
                ' 'Y' marks a personal account and splits the name at its first space; any other
                ' value sends the whole name as a corporate company name.
                If StrComp(ExpirationMonth, "Y") = 0 Then
                    oRequest.setAccountClass(Paygateway.AchRequest.ACCOUNT_CLASS_PERSONAL)
                    SpacePosition = InStr(LastName, " ")
                    If SpacePosition > 0 Then
                        oRequest.setBillFirstName(Mid(LastName, 1, SpacePosition - 1))
                        oRequest.setBillLastName(Mid(LastName, SpacePosition + 1, LastName.Length))
                    Else
                        oRequest.setBillLastName(LastName)
                    End If
                Else
                    oRequest.setAccountClass(Paygateway.AchRequest.ACCOUNT_CLASS_CORPORATE)
                    oRequest.setBillCompany(LastName)
                End If
                WebTransaction = False

                ' A second character 'M' selects the web condition code and is dropped before the
                ' savings check, so 'SM' means savings over the web.
                If BankCode.Length > 1 Then
                    LastCharStr = Mid(BankCode, 2, 1)
                    If StrComp(LastCharStr, "M") = 0 Then
                        WebTransaction = True
                    End If
                    BankCode = Mid(BankCode, 1, 1)
                End If

                ' Set checking account type
                If StrComp(BankCode, "S") = 0 Then
                    oRequest.setAccountType(Paygateway.AchRequest.ACCOUNT_TYPE_SAVINGS)
                Else
                    oRequest.setAccountType(Paygateway.AchRequest.ACCOUNT_TYPE_CHECKING)
                End If

                oRequest.setCurrency("USD")
                oRequest.setOrderId(TransID)
                ' VOID and QUERY send the normalized field-6 reference; other ACH requests reuse
                ' TransID.
                If StrComp(PPITransactionType, "VOID") = 0 Then
                    oRequest.setReferenceId(ReferenceNo)
                Else
                    If StrComp(PPITransactionType, "QUERY") = 0 Then
                        oRequest.setReferenceId(ReferenceNo)
                    Else
                        oRequest.setReferenceId(TransID)
                    End If
                End If

                oRequest.setInvoiceNumber(TransID)
                oRequest.setRoutingNumber(Track2)

                If WebTransaction = False Then
                    oRequest.setTransactionConditionCode(Paygateway.AchRequest.TCC_ACH_PREARRANGED_PAYMENT_AND_DEPOSIT)
                Else
                    oRequest.setTransactionConditionCode(Paygateway.AchRequest.TCC_ACH_WEB)
                End If
                Dim pResponse As Object = oClient.doTransaction(oRequest, AccountToken)
                If pResponse.getResponseCode() = "1" Then
                    ' SolnoRen51 Initiate Transfer
                    ResultCode = "approved"
                ElseIf pResponse.getResponseCode() = "100" Then
                    ResultCode = "not approved"
                Else
                    ResultCode = "cancelled"
                End If
                ' ACH replies carry the gateway reference ID, capped at 16 characters, with empty
                ' AVS and CVV fields.
                RefNumber = pResponse.getReferenceId()
                OrderID = pResponse.getOrderID()
                ResultMsg = pResponse.getResponseCodeText()
                AVSResult = ""
                CVVResult = ""

                If Len(RefNumber) > 16 Then RefNumber = RefNumber.Substring(0, 16)
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult + "~"
                ResultStr = ResultStr + CVVResult
                ' Success log, written only when LogStatus is true.
                If LogStatus = True Then
                    Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "SolnoRen.log")
                        Dim CurrentDateTime As Date = DateTime.Now
                        Dim DateString As String
                        DateString = CurrentDateTime.ToString("G")
                        w.WriteLine(DateString + ": " + MessageStr)
                        w.WriteLine(DateString + ": " + ResultStr + ":" + ResultMsg)
                        w.Flush()
                        w.Close()
                    End Using
                End If
            Catch ex As Exception
                ' Same error reply and debug.log entry as the card branch.
                ResultCode = "cancelled"
                RefNumber = ""
                OrderID = "error"
                ResultMsg = "Communication Error"
                AVSResult = ""
                ResultStr = ResultCode + "~"
                ResultStr = ResultStr + RefNumber + "~"
                ResultStr = ResultStr + OrderID + "~"
                ResultStr = ResultStr + AVSResult
                Using w As StreamWriter = File.AppendText(AppDomain.CurrentDomain.BaseDirectory + "debug.log")
                    w.WriteLine("Exception: " + MessageStr)
                    w.WriteLine(ResultStr)
                    w.WriteLine(ex.ToString())
                    w.Flush()
                    w.Close()
                End Using
            End Try
        End If

        ProcessChargeItPro = ResultStr

    End Function


    ''' <summary>
    ''' Cuts a field at its first NUL character, then drops trailing white space: 'AB' followed by a
    ''' NUL and leftover bytes gives 'AB', and 'AB  ' gives 'AB'; leading spaces are kept.
    ''' </summary>
    Function TrimField(ByVal MessageField As String) As String
        Dim i As Integer
        TrimField = MessageField
        For i = 0 To TrimField.Length - 1
            ' if the char is chr(0), cut the field off there
            If Convert.ToInt32(TrimField.Chars(i)) = 0 Then
                ' Leaving the loop here matters: the For bound was fixed at the original length,
                ' so continuing would index past the shortened string.
                TrimField = TrimField.Substring(0, i)
                ' Do not check remaining characters
                Exit For
            End If

        Next
        ' Remove trailing white space
        TrimField = TrimField.TrimEnd()
    End Function

    ''' <summary>
    ''' Used in place of the VB IsNumeric inside this class: Nothing and '' are not numeric, and any
    ''' text Double.TryParse accepts with NumberStyles.Any and en-US formats is, such as ' 1,234.50
    ''' ' or '(5)'.
    ''' </summary>
    Function IsNumeric(ByVal anyString As String) As Boolean
        If anyString Is Nothing Then
            anyString = ""
        End If
        If anyString.Length > 0 Then
            Dim dummyNum As Double = 0
            ' The en-US culture is named explicitly; the True argument lets user overrides apply
            ' when en-US is also the current culture.
            Dim cultureInfo As New System.Globalization.CultureInfo("en-US", True)
            Return Double.TryParse(anyString, Globalization.NumberStyles.Any, cultureInfo.NumberFormat, dummyNum)
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns field ParamNum (zero-based) of a tilde-separated string, or '' when there are too
    ''' few fields; for 'A~~C', 0 gives 'A', 1 gives '' and 3 gives ''. The whole string is split
    ''' again on every call.
    ''' </summary>
    Function DPGetResult(ByVal ResponseStr As String, ByVal ParamNum As Integer) As String

        Dim Fields() As String
        Fields = ResponseStr.Split("~"c)
        If ParamNum <= (Fields.Length - 1) Then
            DPGetResult = Fields(ParamNum)
        Else
            DPGetResult = ""
        End If

    End Function

    ''' <summary>
    ''' Raises each character code by one, so 'no' becomes 'op'; DPDecrypt reverses it, and the
    ''' length never changes, which is why ProcessClient can measure the reply before shifting it.
    ''' </summary>
    Function DPCrypt(ByVal MessageStr As String) As String
        Dim i As Integer
        Dim X As Integer
        For i = 1 To MessageStr.Length
            X = Asc(Mid(MessageStr, i, 1)) + 1
            ' The Mid statement replaces one character in this ByVal copy, leaving the caller's
            ' variable unchanged.
            Mid(MessageStr, i, 1) = Chr(X)
        Next
        DPCrypt = MessageStr
    End Function

    ''' <summary>
    ''' Lowers each character code by one, the inverse of DPCrypt; ProcessClient applies it after
    ''' dropping the header.
    ''' </summary>
    Function DPDecrypt(ByVal MessageStr As String) As String
        Dim i As Integer
        Dim X As Integer
        For i = 1 To MessageStr.Length
            X = Asc(Mid(MessageStr, i, 1)) - 1
            Mid(MessageStr, i, 1) = Chr(X)
        Next
        DPDecrypt = MessageStr
    End Function

End Class
