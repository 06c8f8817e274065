Imports Vista.Payments.Web
Imports Vista.Payments.Web.ClientContracts

' Pays for an order and refunds part of it: Example.exe SERVICE_URL AMOUNT_IN_CENTS
Module Example
    Sub Main(ByVal args As String())
        ' args(0) is the service URL and args(1) the amount; fewer than two arguments throw
        ' IndexOutOfRangeException, and a non-integer amount makes Long.Parse throw
        ' FormatException.
        Dim client As New WebVPMServiceClient() With {.ServiceUrl = args(0)}
        Dim amountInCents = Long.Parse(args(1))
        ' The returned token names this transaction in every later call.
        Dim info = client.StoreTransData(New TransactionPaymentData() With {.AmountInCents = amountInCents})
        Console.WriteLine("Token: " & info.Token)
        client.StoreOrderContentXml(info.Token, "<order><item>Example item</item></order>")
        ' The customer's part: submitting the payment page's form.
        Console.WriteLine("Payment page: " & New WebRequestUtil().PostForm("pay=1", info.RedirectUrl))
        Dim result = client.GetPaymentResult(info.Token)
        Console.WriteLine("IsPaid: " & result.IsPaid & ", AmountInCents: " & result.AmountInCents)
        ' Integer division refunds half, rounded down: an amount of 1001 gives a refund of 500.
        Dim refund = client.RefundPayment(info.Token, "Partial refund", amountInCents \ 2)
        Console.WriteLine("Refund IsSuccess: " & refund.IsSuccess & ", RefundedAmountInCents: " & refund.RefundedAmountInCents)
    End Sub
End Module
