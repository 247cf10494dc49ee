' Tests the payment window against a gateway on the configured address. The gateway is either the
' program from stubs, run under mono with a chosen secret, or a listener inside the test that
' reports the order as paid. OpenPayment shows the window, records message boxes, and waits until
' a condition on the window holds. The paid case also checks the registry record and that a fourth
' calculation no longer asks for payment.
Imports System.Configuration
Imports System.Net
Imports Microsoft.Win32

''' <summary>作业 9：付款窗口向网关下单、显示付款码、轮询；付款后记入注册表。</summary>
Public Class PaymentTests
    Implements IDisposable

    ''' <summary>
    ''' HttpListener prefixes must end with "/", and the QR link check matches against this same
    ''' text.
    ''' </summary>
    Private ReadOnly address As String = ConfigurationManager.AppSettings("HupijiaoGateway") & "/"
    Private ReadOnly messages As New List(Of String)
    Private gateway As Process
    ''' <summary>
    ''' This is set only together with gateway, so Dispose deletes the folder only when a gateway
    ''' was started.
    ''' </summary>
    Private folder As String

    Public Sub New()
        FreshRegistry()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseAll()
        If gateway IsNot Nothing Then
            ' Killing the process and waiting for it frees the address for the next test.
            gateway.Kill()
            gateway.WaitForExit()
            IO.Directory.Delete(folder, True)
        End If
    End Sub

    ''' <summary>
    ''' 起网关替身（stubs/HupijiaoGateway），它的密钥是 secret，其余设置与程序相同；等它说在监听了再返回。
    ''' </summary>
    Private Sub StartStandIn(secret As String)
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        For Each name In {"HupijiaoGateway.exe", "Newtonsoft.Json.dll"}
            IO.File.Copy(IO.Path.Combine(here, name), IO.Path.Combine(folder, name))
        Next
        Dim config = IO.File.ReadAllText(IO.Path.Combine(here, "HupijiaoGateway.exe.config"))
        ' Every occurrence of the program's secret in the config text becomes secret. With a
        ' different value, the gateway checks signatures against that one.
        IO.File.WriteAllText(IO.Path.Combine(folder, "HupijiaoGateway.exe.config"), config.Replace(ConfigurationManager.AppSettings("HupijiaoAppSecret"), secret))
        gateway = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(folder, "HupijiaoGateway.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' The gateway prints one line once its listener has started, so reading that line keeps
        ' orders from arriving before anything listens.
        gateway.StandardOutput.ReadLine()
    End Sub

    ''' <summary>像程序那样打开付款窗口（My.Forms 的 Form3），消息框记下正文后点 OK，直到 done 成立。</summary>
    Private Function OpenPayment(done As Func(Of Form3, Boolean)) As Form3
        Dim payment = 线材下料排版.My.MyProject.Forms.Form3
        Using Answering(Sub(box) NoteMessage(box, messages))
            payment.Show()
            ' The result is ignored, so on a timeout the test goes on to its assertions and fails
            ' there.
            WaitUntil(Function() done(payment), 30)
        End Using
        Return payment
    End Function

    <Fact>
    Public Sub ThePaymentWindowShowsTheGatewaysPayLinkAsAQrCode()
        StartStandIn(ConfigurationManager.AppSettings("HupijiaoAppSecret"))
        Dim payment = OpenPayment(Function(f) f.PictureBox1.Image IsNot Nothing)
        ' This is Nothing when no code can be read, which then fails the Matches check.
        Dim link = New ZXing.BarcodeReader().Decode(CType(payment.PictureBox1.Image, Bitmap))?.Text
        ' The gateway builds the link from trade_order_id and total_fee. So this checks that the
        ' window sends an order id of ORD plus 17 digits and a fee of 0.99.
        Assert.Matches("^" & Text.RegularExpressions.Regex.Escape(address) & "pay/ORD\d{17}\?total_fee=0\.99$", link)
        Assert.Empty(messages)
        Assert.True(payment.Visible)
    End Sub

    <Fact>
    Public Sub AnOrderSignedWithAnotherSecretIsRefused()
        StartStandIn("the-gateways-other-secret")
        Dim payment = OpenPayment(Function(f) messages.Count > 0)
        ' The gateway's signature error comes back as errcode 10002, and the window shows its
        ' errmsg after its own prefix.
        Assert.Equal({"支付订单创建失败：hash 签名错误"}, messages)
        Assert.Null(payment.PictureBox1.Image)
    End Sub

    <Fact>
    Public Sub APaidOrderIsRecordedAndUnlocksTheFourthCalculation()
        ' 测试自己扮演一个答“已付款”的网关
        Dim paid As New HttpListener()
        paid.Prefixes.Add(address)
        paid.Start()
        Task.Run(Sub()
                     While paid.IsListening
                         Dim context = paid.GetContext()
                         ' The order request gets a pay link. Every other path is answered as a
                         ' paid query carrying an open_order_id.
                         Dim reply = If(context.Request.Url.AbsolutePath = "/payment/do.html",
                             "{""errcode"":0,""errmsg"":""success"",""url"":""" & address & "pay/1""}",
                             "{""errcode"":0,""data"":{""status"":""OD"",""open_order_id"":""OPEN-42""}}")
                         Dim body = Text.Encoding.UTF8.GetBytes(reply)
                         context.Response.OutputStream.Write(body, 0, body.Length)
                         context.Response.Close()
                     End While
                 End Sub)
        Try
            ' The window is expected to close itself once its poll sees the paid status.
            Assert.True(OpenPayment(Function(f) f.IsDisposed).IsDisposed)
        Finally
            ' Closing the listener in Finally frees the address even when the assertion fails.
            paid.Close()
        End Try
        Assert.Equal({"支付成功！软件已解锁"}, messages)
        Using key = Registry.CurrentUser.OpenSubKey("Software\Wire Cutting")
            Assert.Equal(1, key.GetValue("IsPaid"))
            Assert.Equal("OPEN-42", key.GetValue("LastOpenOrderId"))
            Assert.InRange(Date.Parse(CStr(key.GetValue("LastPaymentDate"))), Date.Now.AddMinutes(-2), Date.Now)
        End Using

        Dim main = ShowMainForm()
        main.DataGridView1.Rows.Add("3000", "1")
        ' With the payment recorded, all four clicks are expected to open a preview and none to
        ' open the payment window.
        For run = 1 To 4
            main.Button1.PerformClick()
        Next
        Assert.Equal(4, Application.OpenForms.OfType(Of Form2)().Count())
        Assert.Empty(Application.OpenForms.OfType(Of Form3)())
    End Sub
End Class
