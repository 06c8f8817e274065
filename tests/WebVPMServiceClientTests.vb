Imports Vista.Payments.Web
Imports Vista.Payments.Web.ClientContracts
Imports Xunit
Imports VPMService

' Every test but the first talks to one stand-in service on 127.0.0.1, started in-process.
Public Class StandInServiceFixture
    Implements IDisposable
    ''' <summary>
    ''' HttpListener needs the trailing slash; if the port is taken, Start throws in the fixture
    ''' constructor and every test in the class fails.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:18085/vpm/"
    Private ReadOnly _Service As New PaymentServiceStandIn(Url)

    Public Sub New()
        _Service.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Service.Stop()
    End Sub
End Class

Public Class WebVPMServiceClientTests
    Implements IClassFixture(Of StandInServiceFixture)

    ''' <summary>
    ''' xUnit makes a new instance, and so a new client, for each test; only the fixture is shared.
    ''' </summary>
    Private ReadOnly _Client As New WebVPMServiceClient() With {.ServiceUrl = StandInServiceFixture.Url}

    ''' <summary>
    ''' Lets a bare HttpContext be built outside a web server, with only the User-Agent header
    ''' controlled.
    ''' </summary>
    Private Class UserAgentWorkerRequest
        Inherits System.Web.Hosting.SimpleWorkerRequest
        Private ReadOnly _UserAgent As String

        Public Sub New(ByVal userAgent As String)
            MyBase.New("/", "/tmp", "default.aspx", "", New IO.StringWriter())
            _UserAgent = userAgent
        End Sub

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            ' HeaderUserAgent is the HttpWorkerRequest index of User-Agent; every other header
            ' falls back to the base request.
            Return If(index = HeaderUserAgent, _UserAgent, MyBase.GetKnownRequestHeader(index))
        End Function
    End Class

    Private Shared Function FailsafeFor(ByVal userAgent As String) As Boolean
        Return WebVPMServiceClient.IsRequestFailsafeNotification(New System.Web.HttpContext(New UserAgentWorkerRequest(userAgent)).Request)
    End Function

    <Fact>
    Public Sub FailsafeNotificationIsKnownByItsExactUserAgent()
        ' The test expects an exact, case-sensitive match, and a request with no User-Agent at all
        ' to count as not failsafe.
        Assert.True(FailsafeFor("FSN"))
        Assert.False(FailsafeFor("fsn"))
        Assert.False(FailsafeFor(Nothing))
    End Sub

    Private Function StoreTransaction(ByVal amountInCents As Long) As RequestPageRedirectionInfo
        Return _Client.StoreTransData(New TransactionPaymentData() With {.AmountInCents = amountInCents})
    End Function

    <Fact>
    Public Sub StoreTransDataGivesEachTransactionItsOwnTokenAndPage()
        Dim first = StoreTransaction(100)
        Dim second = StoreTransaction(100)
        Assert.NotEqual(first.Token, second.Token)
        Assert.EndsWith("token=" & first.Token, first.RedirectUrl)
        Assert.EndsWith("token=" & second.Token, second.RedirectUrl)
    End Sub

    <Fact>
    Public Sub PaymentPageShowsTheOrderAndPayingIsReported()
        Dim info = StoreTransaction(1250)
        _Client.StoreOrderContentXml(info.Token, "<order><item>Tea</item></order>")
        ' Checked before the page is posted, so the later True shows that posting, not storing,
        ' marked it paid.
        Assert.False(_Client.GetPaymentResult(info.Token).IsPaid)
        Assert.Equal("<order><item>Tea</item></order>", New WebRequestUtil().PostForm("pay=1", info.RedirectUrl))
        Dim result = _Client.GetPaymentResult(info.Token, IsFailsafeNotificationResponse:=True)
        Assert.True(result.IsPaid)
        Assert.Equal(1250L, result.AmountInCents)
    End Sub

    <Fact>
    Public Sub RefundsTakeAPartThenTheRestAndNoMore()
        Dim info = StoreTransaction(1250)
        Call New WebRequestUtil().PostForm("pay=1", info.RedirectUrl)
        ' Worked numbers: 1250 paid, 500 refunded leaves 750; a refund with no amount takes those
        ' 750, after which even 1 cent fails.
        Dim firstRefund = _Client.RefundPayment(info.Token, "Broken cup", 500)
        Assert.True(firstRefund.IsSuccess)
        Assert.Equal(500L, firstRefund.RefundedAmountInCents)
        Dim rest = _Client.RefundPayment(info.Token)
        Assert.True(rest.IsSuccess)
        Assert.Equal(750L, rest.RefundedAmountInCents)
        Assert.False(_Client.RefundPayment(info.Token, Nothing, 1).IsSuccess)
        ' A transaction whose page was never posted is unpaid, so a refund of it fails even with
        ' nothing yet refunded.
        Assert.False(_Client.RefundPayment(StoreTransaction(300).Token).IsSuccess)
    End Sub

    <Fact>
    Public Sub UnknownTokenThrowsWebException()
        ' The service answers an unissued token with an error status, which the client is expected
        ' to raise as a WebException.
        Assert.Throws(Of Net.WebException)(Function() _Client.GetPaymentResult("unknown"))
    End Sub
End Class
