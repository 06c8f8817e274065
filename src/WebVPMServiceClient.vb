' Calls a remote payments service by posting JSON to ServiceUrl with an "op" query value naming
' the operation, then deserialises the JSON reply into contract types. Each public operation
' builds a request object, serialises it with Json.NET and sends it through a new WebRequestUtil
' using its default timeout. ServiceUrl must be set before any call, and it is joined to "?op="
' exactly as given.
Imports Newtonsoft.Json
Imports Vista.Payments.Web.ClientContracts

Public Class WebVPMServiceClient
    ''' <summary>
    ''' Values sent in the op query parameter, one for each public operation.
    ''' </summary>
    Private Const STORE_TRANS_DATA As String = "StoreTransData"
    Private Const STORE_ORDER_CONTENT As String = "StoreOrderContent"
    Private Const GET_PAYMENT_RESULT As String = "GetPaymentResult"
    Private Const REFUND_PAYMENT As String = "RefundPayment"

    Public Property ServiceUrl() As String

    Public Function StoreTransData(ByVal TransData As TransactionPaymentData) As RequestPageRedirectionInfo
        Dim text As String = WebVPMServiceClient.GetJsonString(TransData)
        ' For example, a ServiceUrl of "svc" gives the target "svc?op=StoreTransData".
        Dim rawResult = New WebRequestUtil().Post(text, ServiceUrl & "?op=" & STORE_TRANS_DATA, WebRequestUtil.ContentTypes.JSON)
        Return WebVPMServiceClient.GetObjectFromJson(Of RequestPageRedirectionInfo)(rawResult)
    End Function

    Public Sub StoreOrderContentXml(ByVal paymentToken As String, ByVal orderContentXml As String)
        ' The order XML is sent unchanged, labelled with the JSON content type, and the token
        ' travels in the query string; the reply is read and discarded.
        Call New WebRequestUtil().Post(orderContentXml, String.Format("{0}?op={1}&token={2}", Me.ServiceUrl, WebVPMServiceClient.STORE_ORDER_CONTENT, paymentToken), WebRequestUtil.ContentTypes.JSON)
    End Sub

    Public Function GetPaymentResult(ByVal Token As String, Optional ByVal IsFailsafeNotificationResponse As Boolean = False) As PaymentResult
        Dim resultRequest As New GetPaymentResultRequest()

        resultRequest.Token = Token
        ' Callers can derive this flag from IsRequestFailsafeNotification for the incoming
        ' request.
        resultRequest.IsFailsafeNotification = IsFailsafeNotificationResponse

        Dim text As String = WebVPMServiceClient.GetJsonString(resultRequest)
        Dim rawResult = New WebRequestUtil().Post(text, ServiceUrl & "?op=" & GET_PAYMENT_RESULT, WebRequestUtil.ContentTypes.JSON)
        Return WebVPMServiceClient.GetObjectFromJson(Of PaymentResult)(rawResult)
    End Function

    Public Function RefundPayment(ByVal token As String, Optional ByVal refundNotes As String = Nothing, Optional ByVal refundAmountInCents As Long? = Nothing) As ClientContracts.Refunds.RefundPaymentResponse
        Dim req = New ClientContracts.Refunds.RefundPaymentRequest()
        req.Token = token
        req.RefundNotes = refundNotes
        ' With Json.NET's default settings, omitted notes or amount are serialised as JSON null.
        req.RefundAmountInCents = refundAmountInCents
        Dim json = WebVPMServiceClient.GetJsonString(req)
        Dim rawResult = New WebRequestUtil().Post(json, Me.ServiceUrl & "?op=" & REFUND_PAYMENT, WebRequestUtil.ContentTypes.JSON)
        Return WebVPMServiceClient.GetObjectFromJson(Of ClientContracts.Refunds.RefundPaymentResponse)(rawResult)
    End Function

    Public Shared Function IsRequestFailsafeNotification(ByVal request As System.Web.HttpRequest) As Boolean
        ' True only for an exact "FSN" User-Agent; a missing header yields Nothing, which compares
        ' unequal to "FSN", so the result is False.
        Return request.UserAgent = "FSN"
    End Function

    Private Shared Function GetJsonString(ByVal objectToSerialise As Object) As String
        Return JsonConvert.SerializeObject(objectToSerialise)
    End Function

    ''' <summary>
    ''' Malformed reply text makes Json.NET throw instead of returning a value.
    ''' </summary>
    Private Shared Function GetObjectFromJson(Of T)(ByVal jsonToDeserialise As String) As T
        Return JsonConvert.DeserializeObject(Of T)(jsonToDeserialise)
    End Function
End Class
