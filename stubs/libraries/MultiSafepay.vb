' Stand-in for the MultiSafepay payment library (billing): it contacts no gateway, starts no transaction
' (StartTransaction returns "" with an error code), unless a test's own call sets TransactionUrl.
Public Class MultiSafepay
    ''' <summary>Only a test sets this: the payment page StartTransaction hands back.</summary>
    Public Shared TransactionUrl As String = ""

    Public Customer As New CustomerInfo
    Public Transaction As New TransactionInfo
    Public Merchant As New MerchantInfo
    Public ErrorCode As String = ""
    Public ErrorDescription As String = ""

    Public Function StartTransaction() As String
        If TransactionUrl = "" Then
            ErrorCode = "1000"
            ErrorDescription = "Transaction declined"
        End If
        Return TransactionUrl
    End Function

    Public Class CustomerInfo
        Public Locale, Firstname, Lastname, Address1, Address2, Housenumber, Zipcode, City, State, Country, Phone, Email As String
    End Class

    Public Class TransactionInfo
        Public Currency, ID, Amount, Description, Items As String
    End Class

    Public Class MerchantInfo
        Public TestAccount As Boolean
        Public AccountId, SiteId, SiteCode, NotificationUrl, ReturnUrl, CancelUrl As String
    End Class
End Class
