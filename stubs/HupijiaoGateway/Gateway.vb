' 虎皮椒支付网关的替身（stand-in），不是真的网关，也不收钱：一个只绑定本机 127.0.0.1 的小程序，
' 应答本程序的两个调用——下单 /payment/do.html 与查单 /payment/query.html。
' 它与本程序共用 src/App.config 的 appSettings：在 HupijiaoGateway 所指的地址上监听，
' 用同一个 appid 与密钥验签；下单成功时给出由订单拼成的付款链接，查单一律答“未付款”（WP）。
Imports System.Configuration
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every field except appid and hash goes only into the signature check, so notify_url is never
''' called. The real Hupijiao gateway posts a signed payment notice to notify_url once an order is
''' paid.
''' </summary>
Public Module Gateway
    Public Sub Main()
        Dim address = ConfigurationManager.AppSettings("HupijiaoGateway").TrimEnd("/"c) & "/"
        Dim appId = ConfigurationManager.AppSettings("HupijiaoAppId")
        Dim secret = ConfigurationManager.AppSettings("HupijiaoAppSecret")
        Dim listener As New HttpListener()
        listener.Prefixes.Add(address)
        listener.Start()
        Console.WriteLine("虎皮椒网关替身在 " & address & " 监听")
        Do
            Dim context = listener.GetContext()
            Dim form As Specialized.NameValueCollection
            Using reader As New IO.StreamReader(context.Request.InputStream, Encoding.UTF8)
                form = HttpUtility.ParseQueryString(reader.ReadToEnd(), Encoding.UTF8)
            End Using
            Dim body = Encoding.UTF8.GetBytes(Reply(context.Request.Url.AbsolutePath, form, address, appId, secret).ToString(Newtonsoft.Json.Formatting.None))
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Reply(path As String, form As Specialized.NameValueCollection, address As String, appId As String, secret As String) As JObject
        If form("appid") <> appId Then Return New JObject From {{"errcode", 10001}, {"errmsg", "appid 无效"}}
        If form("hash") <> Hash(form, secret) Then Return New JObject From {{"errcode", 10002}, {"errmsg", "hash 签名错误"}}
        Select Case path
            Case "/payment/do.html"
                Return New JObject From {{"errcode", 0}, {"errmsg", "success"},
                    {"url", address & "pay/" & Uri.EscapeDataString(form("trade_order_id")) & "?total_fee=" & form("total_fee")}}
            Case "/payment/query.html"
                Return New JObject From {{"errcode", 0}, {"errmsg", "success"},
                    {"data", New JObject From {{"status", "WP"}, {"out_trade_order", form("out_trade_order")}}}}
        End Select
        Return New JObject From {{"errcode", 404}, {"errmsg", "没有这个接口：" & path}}
    End Function

    ''' <summary>网关的签名：除 hash 外的非空字段按名称排序，拼成 k=v&amp;k=v，接上密钥，取小写 MD5。</summary>
    Private Function Hash(form As Specialized.NameValueCollection, secret As String) As String
        Dim signed = String.Join("&", form.AllKeys.Where(Function(k) k <> "hash" AndAlso form(k) <> "").OrderBy(Function(k) k, StringComparer.Ordinal).Select(Function(k) k & "=" & form(k)))
        Using md5 As MD5 = MD5.Create()
            Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(signed & secret)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Module
