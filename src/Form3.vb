' Shows a payment prompt window: on load it starts a background request for a payment link and a
' two-step timer animation on the UI thread. The background task stores the link in _payUrl under
' _payUrlLock. The second animation step waits for that field, renders it as a QR code and starts
' polling through _pay. When polling reports success, the payment is recorded under the current
' user's registry hive and the form closes with an OK result. All waits go through DelaySafe,
' which pumps window messages, so events such as closing the form can run in the middle of a step.
#Disable Warning IDE1006, BC42016 ' 命名样式；数据类型推断
Imports System.Threading

Public Class Form3
    Private ReadOnly _pay As New HupijiaoPay()
    Private _currentOrderId As String
    Private _payUrl As String = Nothing
    Private _payUrlLock As New Object()

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds the composited extended window style (WS_EX_COMPOSITED), so the form and its
            ' child controls are painted double-buffered together, which cuts flicker while the
            ' label moves.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

#Region "动画状态"
    ''' <summary>
    ''' Counts timer ticks: step 1 plays the text scene, step 2 shows the QR code, and nothing runs
    ''' after that.
    ''' </summary>
    Private animStep As Integer = 0
    Private ReadOnly animDelay As Integer = 1200

    Private Sub Form3_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Me.Text = "付款提醒"
            Me.Size = New Size(600, 450)
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.DoubleBuffered = True
            With PictureBox1
                .Bounds = New Rectangle(60, 40, 400, 220)
                .SizeMode = PictureBoxSizeMode.Zoom
                .BackColor = Color.White
                .Image = Nothing
                .Hide()
            End With
            With lblPrice
                .Font = New Font("微软雅黑", 20, FontStyle.Bold)
                .ForeColor = Color.Black
                .TextAlign = ContentAlignment.MiddleCenter
                .Bounds = New Rectangle(60, 280, 400, 50)
                .Text = ""
            End With
            ' The first tick fires 1.2 s after load, and the payment request below runs in
            ' parallel, so it has until the QR step begins, about 4.6 s after load, before that
            ' step starts waiting.
            timerAnimation.Interval = animDelay
            timerAnimation.Start()
            Dim OrderTitle As String = "小额支付 0.99 元"
            ' The order id is "ORD" plus a 17-digit local timestamp down to milliseconds.
            _currentOrderId = "ORD" & DateTime.Now.ToString("yyyyMMddHHmmssfff")
            System.Threading.Tasks.Task.Run(Sub()
                                                Try
                                                    ' Runs off the UI thread so the request does not
                                                    ' block the animation, and any dialog is marshalled
                                                    ' back with Invoke.
                                                    Dim payResult = _pay.CreatePayment("0.99", OrderTitle, _currentOrderId, "")
                                                    If payResult("errcode").ToString() = "0" Then
                                                        Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(payResult)
                                                        ' Serializing the result back to JSON lets
                                                        ' GetPayUrlFromJson search its text for the link; an
                                                        ' empty string here leaves the QR step waiting as if
                                                        ' no link had arrived.
                                                        Dim payUrl = GetPayUrlFromJson(json)
                                                        SyncLock _payUrlLock
                                                            _payUrl = payUrl
                                                            Monitor.PulseAll(_payUrlLock)
                                                        End SyncLock
                                                    Else
                                                        ' On failure _payUrl stays Nothing, so after this
                                                        ' message the QR step waits its full ten seconds and
                                                        ' then reports a timeout.
                                                        Dim ErrorMessage = If(payResult.ContainsKey("errmsg"), payResult("errmsg").ToString(), "未知错误")
                                                        Me.Invoke(Sub() MessageBox.Show("支付订单创建失败：" & ErrorMessage, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error))
                                                    End If
                                                Catch [Error] As Exception
                                                    Me.Invoke(Sub() MessageBox.Show("后台申请支付链接失败：" & [Error].Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error))
                                                End Try
                                            End Sub)
        Catch ex As Exception
            MessageBox.Show("初始化异常：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub

    Private Sub timerAnimation_Tick(sender As Object, e As EventArgs) Handles timerAnimation.Tick
        ' Stopping first keeps the timer from firing again while a scene pumps messages in
        ' DelaySafe, which would re-enter this handler.
        timerAnimation.Stop()
        animStep += 1
        Select Case animStep
            Case 1
                AnimScene_All()
            Case 2
                AnimScene4_ShowPayQr()
        End Select
        ' Restarts only after step 1, so step 2 begins about 3.4 s after step 1 began: the scene's
        ' own 2.2 s of delays plus the 1.2 s interval.
        If animStep < 2 Then
            timerAnimation.Start()
        End If
    End Sub

    Private Sub AnimScene_All()
        PictureBox1.Hide()
        Try
            PictureBox1.Image = Nothing

            lblPrice.Text = "每节省一根20*20*3等边角钢" & vbCrLf & "就能节省约 25 元"
            lblPrice.ForeColor = Color.Black
            lblPrice.Font = New Font("微软雅黑", 18, FontStyle.Bold)
            ' Puts the label at (30, 40); the QR step moves it from here toward the picture's
            ' lower right.
            lblPrice.Left = 30
            lblPrice.Top = 40
            ' Refresh paints now, because DelaySafe holds this method until the delay ends.
            Me.Refresh()
            DelaySafe(1200)

            lblPrice.Text = "小编只需 0.99 元打赏"
            lblPrice.ForeColor = Color.DarkGreen
            lblPrice.Font = New Font("微软雅黑", 24, FontStyle.Bold)
            Me.Refresh()
            DelaySafe(1000)
        Catch ex As Exception
            MessageBox.Show("动画加载异常：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AnimScene4_ShowPayQr()
        PictureBox1.Show()
        Try
            Dim waitCount As Integer = 0
            ' 等待 _payUrl 被后台填充，最多等待约 ~10 秒（100ms * 100）；等待时照常处理窗口消息
            While String.IsNullOrEmpty(_payUrl) AndAlso waitCount < 100
                DelaySafe(100)
                waitCount += 1
            End While
            ' 等待时窗口可能已被关掉
            If IsDisposed Then Return
            ' Also reached when the background task failed or found no link.
            If String.IsNullOrEmpty(_payUrl) Then
                MessageBox.Show("等待支付链接超时，请检查网络或虎皮椒配置", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                timerAnimation.Stop()
                Return
            End If
            Using qrGen As New QRCoder.QRCodeGenerator()
                ' Uses medium error correction; GetGraphic(3, ...) draws 3 pixels per module with
                ' a quiet zone, and the Zoom mode set at load scales the image into the box.
                Dim qrData = qrGen.CreateQrCode(_payUrl, QRCoder.QRCodeGenerator.ECCLevel.M)
                Using qrCode As New QRCoder.QRCode(qrData)
                    PictureBox1.Image = qrCode.GetGraphic(3, Color.Black, Color.White, True)
                End Using
            End Using
            PictureBox1.Location = New Point(60, 40)

            lblPrice.Text = "0.99 元"
            lblPrice.Font = New Font("微软雅黑", 10, FontStyle.Bold)
            ' With the box at (60, 40, 400, 220), the target is (470, 230). From (30, 40) the
            ' label moves 2 px per frame of about 18 ms, reaching its Top after 95 frames and its
            ' Left after 220, about 4 s in all.
            Dim targetX As Integer = PictureBox1.Right + 10
            Dim targetY As Integer = PictureBox1.Bottom - 30
            While lblPrice.Left < targetX Or lblPrice.Top < targetY
                If lblPrice.Left < targetX Then lblPrice.Left += 2
                If lblPrice.Top < targetY Then lblPrice.Top += 2
                Me.Refresh()
                DelaySafe(18)
            End While
            ' Polling starts only once the QR code is visible.
            _pay.StartPollForPayment(AddressOf OnPaymentSuccess)
        Catch ex As Exception
            MessageBox.Show("生成二维码异常：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        timerAnimation.Stop()
    End Sub

    ''' <summary>支付轮询成功后，记录订单信息到注册表并关闭窗口</summary>
    Private Sub OnPaymentSuccess()
        ' Re-runs itself on the UI thread when called from another thread, because it shows a
        ' dialog and closes the form.
        If Me.InvokeRequired Then Me.Invoke(New Action(AddressOf OnPaymentSuccess)) : Return
        _pay.StopPoll()
        MessageBox.Show("支付成功！软件已解锁", "成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Try
            Dim regPath As String = "Software\Wire Cutting"
            Using regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regPath)
                If regKey IsNot Nothing Then
                    ' Stores the order id reported by _pay, if any, not _currentOrderId.
                    If Not String.IsNullOrEmpty(_pay.LastOpenOrderId) Then
                        regKey.SetValue("LastOpenOrderId", _pay.LastOpenOrderId)
                    End If
                    regKey.SetValue("LastPaymentDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' An Integer is written as a DWORD value.
                    regKey.SetValue("IsPaid", 1)
                    regKey.Close()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show($"订单信息写入注册表失败：{ex.Message}", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Setting OK returns that result to a ShowDialog caller; FormClosing then calls StopPoll a
        ' second time.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Function GetPayUrlFromJson(json As String) As String
        Try
            ' Takes the first "payurl" string value, or else the first "url" value. The capture
            ' stops at the first quote, and "" means neither key matched.
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(json, """payurl"":""([^""]+)""")
            If m.Success Then Return m.Groups(1).ToString()
            m = System.Text.RegularExpressions.Regex.Match(json, """url"":""([^""]+)""")
            If m.Success Then Return m.Groups(1).ToString()
            Return ""
        Catch
            Return ""
        End Try
    End Function

    Private Sub Form3_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stops polling however the form is closed, including when the user closes it in the
        ' middle of the animation.
        _pay.StopPoll()
    End Sub

    ''' <summary>
    ''' Waits ms milliseconds by looping on Application.DoEvents, which keeps the window repainting
    ''' and responsive on the UI thread. It also lets other handlers, such as form closing, run
    ''' inside the caller.
    ''' </summary>
    Private Sub DelaySafe(ms As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
        End While
    End Sub
#End Region
End Class
#Enable Warning IDE1006, BC42016 ' 命名样式；数据类型推断
