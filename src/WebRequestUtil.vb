''' <summary>
''' Sends an HTTP POST and returns the response body decoded as UTF-8 text. Both string overloads
''' encode their text as UTF-8 and hand the bytes to the byte-array Post. That method sets the
''' method, the content type, the exact byte length and the instance Timeout in milliseconds (60000
''' by default), writes the body, then reads the whole reply.
''' </summary>
Public Class WebRequestUtil
    Private _Timeout As Integer = 60000
    Public Property Timeout() As Integer
        Get
            Return _Timeout
        End Get
        Set(ByVal value As Integer)
            _Timeout = value
        End Set
    End Property

    Public Function PostForm(ByVal FormPostData As String, ByVal Url As String) As String
        Return Post(System.Text.Encoding.UTF8.GetBytes(FormPostData), Url, WebRequestUtil.ContentTypes.FORM)
    End Function

    Public Function Post(ByVal PostData As String, ByVal Url As String, ByVal ContentType As String) As String
        Return Post(System.Text.Encoding.UTF8.GetBytes(PostData), Url, ContentType)
    End Function

    Public Function Post(ByVal PostData As Byte(), ByVal Url As String, ByVal ContentType As String) As String
        Dim _HttpWebRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(Url), System.Net.HttpWebRequest)
        _HttpWebRequest.Method = "POST"
        _HttpWebRequest.ContentType = ContentType
        ' Set from the byte count, not the character count, so multi-byte text is declared
        ' correctly; "é" is one character but two UTF-8 bytes.
        _HttpWebRequest.ContentLength = PostData.Length
        _HttpWebRequest.Timeout = Timeout


        Dim _Stream As System.IO.Stream = _HttpWebRequest.GetRequestStream()
        _Stream.Write(PostData, 0, PostData.Length)
        _Stream.Close()

        ' A non-success HTTP status surfaces as a WebException here rather than as a returned
        ' string.
        Dim _WebResponse As System.Net.WebResponse = _HttpWebRequest.GetResponse()
        Using responseReader As New System.IO.StreamReader(_WebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
            Post = responseReader.ReadToEnd
        End Using


    End Function

    Public Class ContentTypes
        Public Const FORM As String = "application/x-www-form-urlencoded"
        Public Const JSON As String = "application/json"
    End Class
End Class
