' A stand-in for the payment service that WebVPMServiceClient posts to, not the service itself.
' It keeps payments in memory and answers by the "op" query parameter, as the client sends it.
Imports Newtonsoft.Json
Imports Vista.Payments.Web.ClientContracts
Imports Vista.Payments.Web.ClientContracts.Refunds

''' <summary>
''' Serves HTTP on a background thread, keeping payments in memory under a generated token:
''' StoreTransData creates one and returns a Pay URL, StoreOrderContent saves the body that Pay
''' returns, a Pay POST marks it paid, GetPaymentResult reports it, and RefundPayment, once paid,
''' grants the requested or else the whole remaining amount when it fits what is left.
''' </summary>
Public Class PaymentServiceStandIn
    Private Class Payment
        Public AmountInCents As Long
        Public RefundedInCents As Long
        Public IsPaid As Boolean
        Public OrderContent As String = ""
    End Class

    Private ReadOnly _Listener As New Net.HttpListener()
    Private ReadOnly _Payments As New Dictionary(Of String, Payment)()
    Private ReadOnly _Prefix As String

    Public Sub New(ByVal Prefix As String)
        _Prefix = Prefix
        _Listener.Prefixes.Add(Prefix)
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Call New PaymentServiceStandIn(args(0)).Start()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        _Listener.Start()
        Call New Threading.Thread(AddressOf Listen) With {.IsBackground = True}.Start()
    End Sub

    Public Sub [Stop]()
        _Listener.Close()
    End Sub

    ' Requests are answered one at a time, so the payments need no lock.
    Private Sub Listen()
        While _Listener.IsListening
            Dim context As Net.HttpListenerContext
            Try
                context = _Listener.GetContext()
            Catch ex As Exception ' the listener was stopped
                Return
            End Try
            Dim body = New IO.StreamReader(context.Request.InputStream).ReadToEnd()
            Dim bytes = Text.Encoding.UTF8.GetBytes(Operate(context.Request, body, context.Response))
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Operate(ByVal request As Net.HttpListenerRequest, ByVal body As String, ByVal response As Net.HttpListenerResponse) As String
        Dim op = request.QueryString("op")
        Dim token = request.QueryString("token")
        Dim refund As RefundPaymentRequest = Nothing
        Select Case op
            Case "StoreTransData"
                token = Guid.NewGuid().ToString("N")
                _Payments(token) = New Payment With {.AmountInCents = JsonConvert.DeserializeObject(Of TransactionPaymentData)(body).AmountInCents}
                Return JsonConvert.SerializeObject(New RequestPageRedirectionInfo With {.Token = token, .RedirectUrl = _Prefix & "?op=Pay&token=" & token})
            Case "GetPaymentResult"
                token = JsonConvert.DeserializeObject(Of GetPaymentResultRequest)(body).Token
            Case "RefundPayment"
                refund = JsonConvert.DeserializeObject(Of RefundPaymentRequest)(body)
                token = refund.Token
            Case "StoreOrderContent", "Pay"
            Case Else
                response.StatusCode = 400
                Return ""
        End Select
        Dim payment As Payment = Nothing
        If token Is Nothing OrElse Not _Payments.TryGetValue(token, payment) Then
            response.StatusCode = 404
            Return ""
        End If
        Select Case op
            Case "StoreOrderContent"
                payment.OrderContent = body
            Case "Pay"
                If request.HttpMethod = "POST" Then payment.IsPaid = True
                Return payment.OrderContent
            Case "GetPaymentResult"
                Return JsonConvert.SerializeObject(New PaymentResult With {.IsPaid = payment.IsPaid, .AmountInCents = payment.AmountInCents})
            Case "RefundPayment"
                Dim left = payment.AmountInCents - payment.RefundedInCents
                Dim amount = If(refund.RefundAmountInCents, left)
                Dim isSuccess = payment.IsPaid AndAlso amount <= left
                If isSuccess Then payment.RefundedInCents += amount
                Return JsonConvert.SerializeObject(New RefundPaymentResponse With {.IsSuccess = isSuccess, .RefundedAmountInCents = If(isSuccess, amount, 0)})
        End Select
        Return ""
    End Function
End Class
