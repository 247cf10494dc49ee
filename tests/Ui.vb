' Parallel test runs are turned off because every test shares the My.Forms default instances,
' Application.OpenForms, the current user's registry keys and the gateway address. A typical test
' calls FreshRegistry, shows forms, wraps each click that opens a dialog in Answering, and closes
' everything with CloseAll. MessageText tells message boxes apart from file dialogs by a private
' field.
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 测试的帮手：窗体像程序里那样取自 My.Forms，在测试线程上打开；模态的消息框、文件对话框由
''' WinForms 计时器像用户一样回答（计时器在模态循环里照样触发）。
''' </summary>
Module Ui
    ''' <summary>从全新的注册表开始：删去本程序的计数键与付款记录。</summary>
    Sub FreshRegistry()
        ' Passing False means a missing key raises no error, so this also works on a first run.
        Registry.CurrentUser.DeleteSubKeyTree("Software\YourAppName", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software\Wire Cutting", False)
    End Sub

    ''' <summary>程序的主窗体，与 My.Application 启动时一样取自 My.Forms。</summary>
    Function ShowMainForm() As Form1
        ' Once the previous Form1 has been closed and disposed, My.Forms creates a new one, so
        ' each test gets a fresh main form.
        Dim main = 线材下料排版.My.MyProject.Forms.Form1
        main.Show()
        ' This lets queued window messages run before the test reads the form.
        Application.DoEvents()
        Return main
    End Function

    ''' <summary>处理消息，直到条件成立；超时返回 False。</summary>
    Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Double = 30) As Boolean
        Dim clock = Stopwatch.StartNew()
        While Not condition()
            ' Callers here ignore the False result and go on to their assertions.
            If clock.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>每个弹出的模态对话框交给 answer 回答一次；用完 Dispose。</summary>
    Function Answering(answer As Action(Of Form)) As Timer
        ' Each dialog that has been answered is remembered, so one still open on the next tick is
        ' not handled again.
        Dim answered As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each dialog In Application.OpenForms.Cast(Of Form)().ToList()
                                       ' Only visible modal forms are answered, which leaves the
                                       ' main form and non-modal windows alone.
                                       If dialog.Modal AndAlso dialog.Visible AndAlso answered.Add(dialog) Then answer(dialog)
                                   Next
                               End Sub
        timer.Start()
        ' Disposing the returned timer stops it, and the Using blocks rely on that.
        Return timer
    End Function

    ''' <summary>消息框的正文（Mono 的消息框窗体把它存在 msgbox_text 里）；不是消息框时为 Nothing。</summary>
    Function MessageText(dialog As Form) As String
        ' GetField returns Nothing for other form types, and ?. passes that on as Nothing.
        Return TryCast(dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(dialog), String)
    End Function

    ''' <summary>点对话框上写着 text 的按钮。</summary>
    Sub Click(dialog As Form, text As String)
        ' First throws if no button carries that text.
        dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = text).PerformClick()
    End Sub

    ''' <summary>在文件对话框里填上文件名，再点 Open 或 Save。</summary>
    Sub ChooseFile(dialog As Form, path As String)
        Dim label = dialog.Controls.OfType(Of Label)().First(Function(l) l.Text = "File name:")
        ' The file-name box is taken to be the ComboBox vertically nearest the label.
        dialog.Controls.OfType(Of ComboBox)().OrderBy(Function(c) Math.Abs(c.Top - label.Top)).First().Text = path
        Click(dialog, If(dialog.Text = "Open", "Open", "Save"))
    End Sub

    ''' <summary>消息框：把正文记到 messages，再点 OK。</summary>
    Sub NoteMessage(box As Form, messages As List(Of String))
        messages.Add(MessageText(box))
        Click(box, "OK")
    End Sub

    ''' <summary>文件对话框填上 path 确认；消息框记下正文再点 OK。</summary>
    Sub ChooseFileOrNoteMessage(dialog As Form, path As String, messages As List(Of String))
        If MessageText(dialog) Is Nothing Then
            ChooseFile(dialog, path)
        Else
            NoteMessage(dialog, messages)
        End If
    End Sub

    ''' <summary>关掉测试打开的所有窗体。</summary>
    Sub CloseAll()
        ' ToList takes a snapshot first, since closing a form removes it from OpenForms.
        For Each open In Application.OpenForms.Cast(Of Form)().ToList()
            open.Close()
        Next
        Application.DoEvents()
    End Sub
End Module
