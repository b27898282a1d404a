' Stand-in for the Paygateway SDK, the payment gateway's client library that handleClient calls for
' PayMover and ChargeItPro. It has only the members handleClient calls. The gateway is not rebuilt:
' TransactionClient answers from the request alone.
Namespace Paygateway

    Public MustInherit Class TransactionRequest
        Friend ReadOnly Values As New Dictionary(Of String, String)

        Friend Function Value(ByVal Name As String) As String
            If Values.ContainsKey(Name) Then Return Values(Name)
            Return ""
        End Function

        Public Sub setCartridgeType(ByVal Text As String)
            Values("CartridgeType") = Text
        End Sub
        Public Sub setChargeType(ByVal Text As String)
            Values("ChargeType") = Text
        End Sub
        Public Sub setChargeTotal(ByVal Text As String)
            Values("ChargeTotal") = Text
        End Sub
        Public Sub setOrderId(ByVal Text As String)
            Values("OrderId") = Text
        End Sub
        Public Sub setBillAddressOne(ByVal Text As String)
            Values("BillAddressOne") = Text
        End Sub
        Public Sub setBillPostalCode(ByVal Text As String)
            Values("BillPostalCode") = Text
        End Sub
        Public Sub setBillLastName(ByVal Text As String)
            Values("BillLastName") = Text
        End Sub
        Public Sub setTransactionConditionCode(ByVal Code As Integer)
            Values("TransactionConditionCode") = Code
        End Sub
    End Class

    Public Class CreditCardRequest
        Inherits TransactionRequest

        Public Sub setExpireMonth(ByVal Text As String)
            Values("ExpireMonth") = Text
        End Sub
        Public Sub setExpireYear(ByVal Text As String)
            Values("ExpireYear") = Text
        End Sub
        Public Sub setCreditCardNumber(ByVal Text As String)
            Values("CreditCardNumber") = Text
        End Sub
        Public Sub setCreditCardVerificationNumber(ByVal Text As String)
            Values("CreditCardVerificationNumber") = Text
        End Sub
        Public Sub setTrack1(ByVal Text As String)
            Values("Track1") = Text
        End Sub
        Public Sub setTrack2(ByVal Text As String)
            Values("Track2") = Text
        End Sub
        Public Sub setMagneticSignatureStatus(ByVal Text As String)
            Values("MagneticSignatureStatus") = Text
        End Sub
        Public Sub setMagneticSignature(ByVal Text As String)
            Values("MagneticSignature") = Text
        End Sub
        Public Sub setMSRKeySerialNumber(ByVal Text As String)
            Values("MSRKeySerialNumber") = Text
        End Sub
        Public Sub setMSRDeviceSerialNumber(ByVal Text As String)
            Values("MSRDeviceSerialNumber") = Text
        End Sub
        Public Sub setMSREncryptionType(ByVal Text As String)
            Values("MSREncryptionType") = Text
        End Sub
        Public Sub setIndustry(ByVal Text As String)
            Values("Industry") = Text
        End Sub
        Public Sub setManagePayerData(ByVal Manage As Boolean)
            Values("ManagePayerData") = Manage.ToString()
        End Sub
        Public Sub setPayerIdentifier(ByVal Text As String)
            Values("PayerIdentifier") = Text
        End Sub
        Public Sub setSecurePrimaryAccountNumber(ByVal Text As String)
            Values("SecurePrimaryAccountNumber") = Text
        End Sub
    End Class

    Public Class AchRequest
        Inherits TransactionRequest

        Public Const ACCOUNT_CLASS_PERSONAL As Integer = 1
        Public Const ACCOUNT_CLASS_CORPORATE As Integer = 2
        Public Const ACCOUNT_TYPE_CHECKING As Integer = 1
        Public Const ACCOUNT_TYPE_SAVINGS As Integer = 2
        Public Const TCC_ACH_PREARRANGED_PAYMENT_AND_DEPOSIT As Integer = 50
        Public Const TCC_ACH_WEB As Integer = 51

        Public Sub setAccountNumber(ByVal Text As String)
            Values("AccountNumber") = Text
        End Sub
        Public Sub setRoutingNumber(ByVal Text As String)
            Values("RoutingNumber") = Text
        End Sub
        Public Sub setAccountClass(ByVal Code As Integer)
            Values("AccountClass") = Code
        End Sub
        Public Sub setAccountType(ByVal Code As Integer)
            Values("AccountType") = Code
        End Sub
        Public Sub setBillFirstName(ByVal Text As String)
            Values("BillFirstName") = Text
        End Sub
        Public Sub setBillCompany(ByVal Text As String)
            Values("BillCompany") = Text
        End Sub
        Public Sub setCurrency(ByVal Text As String)
            Values("Currency") = Text
        End Sub
        Public Sub setReferenceId(ByVal Text As String)
            Values("ReferenceId") = Text
        End Sub
        Public Sub setInvoiceNumber(ByVal Text As String)
            Values("InvoiceNumber") = Text
        End Sub
    End Class

    ''' <summary>
    ''' The gateway's answer; handleClient reads it late-bound.
    ''' </summary>
    Public Class TransactionResponse
        Friend ResponseCode, ResponseCodeText, BankApprovalCode, OrderID, AvsCode, CvvResponse As String
        Friend PayerIdentifier, State, ReferenceId As String

        Public Function getResponseCode() As String
            Return ResponseCode
        End Function
        Public Function getResponseCodeText() As String
            Return ResponseCodeText
        End Function
        Public Function getBankApprovalCode() As String
            Return BankApprovalCode
        End Function
        Public Function getOrderID() As String
            Return OrderID
        End Function
        Public Function getAvsCode() As String
            Return AvsCode
        End Function
        Public Function getCreditCardVerificationResponse() As String
            Return CvvResponse
        End Function
        Public Function getPayerIdentifier() As String
            Return PayerIdentifier
        End Function
        Public Function getState() As String
            Return State
        End Function
        Public Function getReferenceId() As String
            Return ReferenceId
        End Function
    End Class

    Public Class TransactionClient

        ''' <summary>
        ''' Answers 2 (cancelled) without an account token; else 1 (approved) for a void or query, or
        ''' for a charge above zero, and 100 (not approved) for a charge of zero or less.
        ''' </summary>
        Public Shared Function doTransaction(ByVal Request As TransactionRequest, ByVal AccountToken As String) As TransactionResponse
            Dim Answer As New TransactionResponse
            Dim ChargeType As String = Request.Value("ChargeType")
            Dim Total As Double
            Double.TryParse(Request.Value("ChargeTotal"), NumberStyles.Any, CultureInfo.InvariantCulture, Total)

            If AccountToken Is Nothing OrElse AccountToken.Length = 0 Then
                Answer.ResponseCode = "2"
                Answer.ResponseCodeText = "Unknown account token"
            ElseIf ChargeType = "VOID" OrElse ChargeType = "QUERY" OrElse ChargeType = "QUERY_PAYMENT" OrElse Total > 0 Then
                Answer.ResponseCode = "1"
                Answer.ResponseCodeText = "Approved"
            Else
                Answer.ResponseCode = "100"
                Answer.ResponseCodeText = "Declined: charge total must be above zero"
            End If
            If Answer.ResponseCode = "1" AndAlso ChargeType = "QUERY_PAYMENT" Then Answer.State = "PAYMENT_APPROVED" Else Answer.State = ""

            Answer.OrderID = Request.Value("OrderId")
            Answer.BankApprovalCode = If(Answer.ResponseCode = "1", "AP" & Answer.OrderID, "")
            Answer.ReferenceId = Request.Value("ReferenceId")
            Answer.AvsCode = If(Request.Value("BillPostalCode").Length > 0, "Y", "N")
            Answer.CvvResponse = If(Request.Value("CreditCardVerificationNumber").Length > 0, "M", "P")
            Answer.PayerIdentifier = ""
            If Request.Value("ManagePayerData") = True.ToString() Then
                Answer.PayerIdentifier = Request.Value("PayerIdentifier")
                Dim Card As String = Request.Value("CreditCardNumber")
                If Answer.PayerIdentifier.Length = 0 Then Answer.PayerIdentifier = "PAYER" & Card.Substring(Math.Max(0, Card.Length - 4))
            End If
            Return Answer
        End Function
    End Class

End Namespace
