Namespace ClientContracts.Refunds
    Public Class RefundPaymentRequest
        Public Property Token() As String
        Public Property RefundNotes() As String
        ''' <summary>
        ''' Nullable, so an amount can be left unset; the tests expect a refund with no amount to
        ''' return the whole remainder.
        ''' </summary>
        Public Property RefundAmountInCents() As Long?
    End Class

    Public Class RefundPaymentResponse
        Public Property IsSuccess() As Boolean
        Public Property RefundedAmountInCents() As Long
    End Class
End Namespace
