' Stand-in for the Moneris eSELECTplus .NET API (a card payment gateway, billing): it sends nothing and
' declines every purchase with response code 481, unless a test's own call sets Approve.
Namespace Moneris

    Public Class Purchase
        Friend OrderId, Amount, Pan, ExpDate, CryptType As String

        Public Sub New(ByVal orderId As String, ByVal amount As String, ByVal pan As String, ByVal expDate As String, ByVal cryptType As String)
            Me.OrderId = orderId : Me.Amount = amount : Me.Pan = pan : Me.ExpDate = expDate : Me.CryptType = cryptType
        End Sub
    End Class

    Public Class HttpsPostRequest
        ''' <summary>Only a test sets this: the next purchases are approved.</summary>
        Public Shared Approve As Boolean = False
        Private ReadOnly m_receipt As Receipt

        Public Sub New(ByVal host As String, ByVal storeId As String, ByVal apiToken As String, ByVal transaction As Purchase, ByVal status As Boolean)
            m_receipt = New Receipt(transaction, Approve)
        End Sub

        Public Function GetReceipt() As Receipt
            Return m_receipt
        End Function
    End Class

    Public Class Receipt
        Private ReadOnly p As Purchase
        Private ReadOnly approved As Boolean
        Private ReadOnly stamp As Date = Date.Now
        Private ReadOnly txn As String = Guid.NewGuid().ToString("N").Substring(0, 12)

        Friend Sub New(ByVal purchase As Purchase, ByVal approve As Boolean)
            p = purchase : approved = approve
        End Sub

        Public Function GetResponseCode() As String
            Return If(approved, "027", "481")
        End Function
        Public Function GetMessage() As String
            Return If(approved, "APPROVED", "DECLINED")
        End Function
        Public Function GetTxnNumber() As String
            Return txn
        End Function
        Public Function GetCardType() As String
            Return If(p.Pan.StartsWith("4"), "V", "M")
        End Function
        Public Function GetTransAmount() As String
            Return p.Amount
        End Function
        Public Function GetReceiptId() As String
            Return p.OrderId
        End Function
        Public Function GetTransType() As String
            Return "00"
        End Function
        Public Function GetReferenceNum() As String
            Return txn
        End Function
        Public Function GetISO() As String
            Return If(approved, "01", "05")
        End Function
        Public Function GetBankTotals() As String
            Return "null"
        End Function
        Public Function GetAuthCode() As String
            Return If(approved, txn.Substring(0, 6), "")
        End Function
        Public Function GetComplete() As String
            Return If(approved, "true", "false")
        End Function
        Public Function GetTransDate() As String
            Return stamp.ToString("yyyy-MM-dd")
        End Function
        Public Function GetTransTime() As String
            Return stamp.ToString("HH:mm:ss")
        End Function
        Public Function GetTicket() As String
            Return "null"
        End Function
        Public Function GetTimedOut() As String
            Return "false"
        End Function
    End Class

End Namespace
