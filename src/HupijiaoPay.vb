' Creates an order on the payment gateway and then polls the gateway in the background until that
' order is paid. CreatePayment stores the order id that StartPollForPayment later queries, so it
' must be called first. Both calls go through Post, which adds a timestamp, a nonce and an MD5
' signature, then submits the fields as a form. The gateway URL, appid and secret are read from
' configuration when the object is built.
Imports System.Configuration
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' 虎皮椒支付网关的客户端：下单，并轮询订单是否已付款。网关地址、appid 与密钥取自 App.config 的 appSettings。
''' </summary>
Public Class HupijiaoPay
    Private ReadOnly _gateway As String = ConfigurationManager.AppSettings("HupijiaoGateway")
    Private ReadOnly _appId As String = ConfigurationManager.AppSettings("HupijiaoAppId")
    Private ReadOnly _appSecret As String = ConfigurationManager.AppSettings("HupijiaoAppSecret")
    ''' <summary>
    ''' Each query in the poll loop reads this field again, so it always uses the id from the latest
    ''' CreatePayment call.
    ''' </summary>
    Private _tradeOrderId As String
    Private _poll As CancellationTokenSource
    ''' <summary>
    ''' This is written on the polling thread just before onPaid runs.
    ''' </summary>
    Public LastOpenOrderId As String

    ''' <summary>下单，返回网关的 JSON 应答（errcode、errmsg、url）。</summary>
    Public Function CreatePayment(totalFee As String, title As String, tradeOrderId As String, notifyUrl As String) As JObject
        _tradeOrderId = tradeOrderId
        Return Post("/payment/do.html", New Dictionary(Of String, String) From {
            {"version", "1.1"}, {"appid", _appId}, {"trade_order_id", tradeOrderId},
            {"total_fee", totalFee}, {"title", title}, {"notify_url", notifyUrl}})
    End Function

    ''' <summary>每 3 秒在后台查询一次订单；付款后记下 open_order_id，停止轮询并调用一次 onPaid。</summary>
    Public Sub StartPollForPayment(onPaid As Action)
        ' This cancels any earlier poll. The new loop holds its own source in poll, so a later
        ' call that replaces _poll does not stop it.
        StopPoll()
        Dim poll As New CancellationTokenSource()
        _poll = poll
        Tasks.Task.Run(Sub()
                           ' WaitOne returns True as soon as the source is cancelled, which ends
                           ' the loop. Otherwise it waits 3 seconds, so the first query goes out 3
                           ' seconds after the start.
                           While Not poll.Token.WaitHandle.WaitOne(3000)
                               Try
                                   Dim data = Post("/payment/query.html", New Dictionary(Of String, String) From {
                                       {"appid", _appId}, {"out_trade_order", _tradeOrderId}})("data")
                                   ' Checking cancellation again drops a paid result that arrives
                                   ' after StopPoll was called.
                                   If data IsNot Nothing AndAlso data.Value(Of String)("status") = "OD" AndAlso Not poll.IsCancellationRequested Then
                                       LastOpenOrderId = data.Value(Of String)("open_order_id")
                                       ' Cancelling before onPaid makes the next WaitOne return at
                                       ' once and end the loop. onPaid runs on a thread-pool
                                       ' thread, and the Catch below swallows any exception it
                                       ' throws.
                                       poll.Cancel()
                                       onPaid()
                                   End If
                               Catch
                                   ' 网关不通或应答有误时，下一轮再查
                               End Try
                           End While
                       End Sub)
    End Sub

    Public Sub StopPoll()
        _poll?.Cancel()
    End Sub

    ''' <summary>补上 time、nonce_str 与签名 hash，以表单提交，返回解析后的 JSON。</summary>
    Private Function Post(path As String, fields As Dictionary(Of String, String)) As JObject
        ' These keys are added to the caller's dictionary itself.
        fields("time") = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString()
        fields("nonce_str") = Guid.NewGuid().ToString("N")
        ' 签名：非空字段按名称排序，拼成 k=v&k=v，直接接上密钥，取小写 MD5
        Dim signed = String.Join("&", fields.Where(Function(f) f.Value <> "").OrderBy(Function(f) f.Key, StringComparer.Ordinal).Select(Function(f) f.Key & "=" & f.Value))
        Using md5 As MD5 = MD5.Create()
            fields("hash") = String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(signed & _appSecret)).Select(Function(b) b.ToString("x2")))
        End Using
        Dim form As New Specialized.NameValueCollection()
        For Each f In fields
            form(f.Key) = f.Value
        Next
        Using client As New WebClient()
            ' UploadValues sends a form-encoded POST. A network error, or a reply that is not a
            ' JSON object, throws to the caller.
            Return JObject.Parse(Encoding.UTF8.GetString(client.UploadValues(_gateway & path, form)))
        End Using
    End Function
End Class
