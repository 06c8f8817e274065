Namespace ClientContracts
    ''' <summary>
    ''' Sent to StoreTransData, which answers with a RequestPageRedirectionInfo whose Token keys
    ''' every later call and whose RedirectUrl is the page to pay on.
    ''' </summary>
    Public Class TransactionPaymentData
        Public Property AmountInCents() As Long
    End Class

    Public Class RequestPageRedirectionInfo
        Public Property Token() As String
        Public Property RedirectUrl() As String
    End Class

    Public Class GetPaymentResultRequest
        Public Property Token() As String
        Public Property IsFailsafeNotification() As Boolean
    End Class

    Public Class PaymentResult
        Public Property IsPaid() As Boolean
        Public Property AmountInCents() As Long
    End Class
End Namespace
