' Tests the main form's calculate button and the preview window it opens: packing pieces into
' stock bars, fallbacks for bad input, the free-run limit, page turning and saving to PDF. Each
' test starts with a fresh registry and a shown main form. Calculate fills the grid and clicks the
' button while a timer records and answers message boxes. It then returns the preview window that
' this click opened.
Imports iTextSharp.text.pdf

''' <summary>作业 5 到 8：计算排版、免费次数、预览翻页、存为 PDF。</summary>
Public Class CalculateTests
    Implements IDisposable

    Private ReadOnly main As Form1
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        FreshRegistry()
        main = ShowMainForm()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseAll()
    End Sub

    ''' <summary>填好表格与切缝，点“计算绘制”；消息框记下正文后点 OK。返回新开的预览窗体（没有则为 Nothing）。</summary>
    Private Function Calculate(kerf As String, ParamArray rows As String()()) As Form2
        main.TextBox1.Text = kerf
        main.DataGridView1.Rows.Clear()
        For Each row In rows
            main.DataGridView1.Rows.Add(row)
        Next
        ' Previews that are already open are remembered, so only the one opened by this click is
        ' returned. SingleOrDefault throws if the click opened more than one.
        Dim before = Application.OpenForms.OfType(Of Form2)().ToList()
        Using Answering(Sub(box) NoteMessage(box, messages))
            main.Button1.PerformClick()
            ' PerformClick returns only after any modal box has been answered. The wait then gives
            ' late boxes up to 5 seconds, and its result is ignored.
            WaitUntil(Function() Application.OpenForms.OfType(Of Form).All(Function(f) Not f.Modal), 5)
        End Using
        Return Application.OpenForms.OfType(Of Form2)().Except(before).SingleOrDefault()
    End Function

    Private Shared Function Bars(preview As Form2) As String
        ' Each bar is listed as alternating piece and kerf entries, with bars separated by " | ".
        Return String.Join(" | ", preview.bars.Select(Function(bar) String.Join(",", bar)))
    End Function

    <Fact>
    Public Sub CalculationPacksPiecesPaddedByTheKerfIntoBars()
        ' Kerf 2 pads each piece: 3002 + 2502 = 5504. Adding 1002 would reach 6506 > 6000, so 1000
        ' goes to a second bar. Adding 402 brings the first bar to 5906, leaving 94.
        Dim preview = Calculate("2", {"3000", "1"}, {"2500", "1"}, {"1000", "1"}, {"400", "1"})
        Assert.Equal("3000,2,2500,2,400,2 | 1000,2", Bars(preview))
        Assert.Equal(5906.0F, preview.bars(0).Sum())
        Assert.Equal(94.0F, preview.stockLength - preview.bars(0).Sum())
        Assert.Equal("槽钢5", preview.profileSpec)
        ' With a single page, the next-page button stays hidden.
        Assert.False(preview.Button2.Visible)
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub QuantitiesRepeatPiecesAndUnreadableRowsOrKerfFallBack()
        ' The "abc" row and the zero-quantity row add no piece and raise no message.
        Dim preview = Calculate("x", {"2000", "3"}, {"abc", "2"}, {"1000", "0"}, {"7000", "1"})
        ' 7000 放不进 6000 的料，留在外面并有提醒；2000×3 各加 2 的切缝，两根放一根料
        Assert.Equal({"切缝值输入错误，已使用默认值 2", "有 1 段下料长度加切缝超过型材长度 6000，未排入！"}, messages)
        Assert.Equal("2000,2,2000,2 | 2000,2", Bars(preview))
    End Sub

    <Fact>
    Public Sub AnEmptyGridGivesAMessageAndNoPreview()
        Assert.Null(Calculate("2"))
        Assert.Equal({"没有有效数据！"}, messages)
    End Sub

    <Fact>
    Public Sub ThreeRunsAreFreeAndTheFourthAsksForPayment()
        For run = 1 To 3
            Assert.NotNull(Calculate("2", {"3000", "1"}))
        Next
        ' The run counter is kept under the registry key that FreshRegistry clears, so runs 1 to 3
        ' are the first ones. Those runs raised no box, so messages(0) below comes from the fourth
        ' run.
        Assert.Null(Calculate("2", {"3000", "1"}))
        ' 付款窗口在后台向网关下单（这里没有网关）；它报连接失败的消息框早晚不定，可能已在上面点掉
        Assert.Equal("已超过免费使用次数，犒劳小编一支烟，获取30天使用权！", messages(0))
        Assert.All(messages.Skip(1), Sub(text) Assert.StartsWith("后台申请支付链接失败", text))
        Dim payment = Application.OpenForms.OfType(Of Form3)().Single()
        Assert.True(payment.Visible)
        ' 关上它时，还没弹出的报错消息框也照样点掉
        Using Answering(Sub(box) Click(box, "OK"))
            payment.Close()
            ' A condition that is never true just pumps messages for the full second, so a late
            ' error box still gets answered.
            WaitUntil(Function() False, 1)
        End Using
    End Sub

    <Fact>
    Public Sub ThePreviewTurnsPages()
        ' With kerf 0, two 5000 pieces would need 10000, so each piece takes its own 6000 bar.
        ' That gives 30 bars, shown 11 per page.
        Dim rows = Enumerable.Repeat({"5000", "1"}, 30).ToArray()
        Dim preview = Calculate("0", rows)
        Assert.Equal({11, 11, 8}, preview.pagedData.Select(Function(page) page.Count))
        Assert.True(preview.Button2.Visible AndAlso preview.Button3.Visible)
        Dim first = preview.PictureBox1.Image
        preview.Button2.PerformClick()
        ' currentPage counts from 0.
        Assert.Equal(1, preview.currentPage)
        Assert.NotSame(first, preview.PictureBox1.Image)
        ' These two clicks reach page 2 and then stay there, since it is the last page.
        preview.Button2.PerformClick()
        preview.Button2.PerformClick()
        Assert.Equal(2, preview.currentPage)
        preview.Button3.PerformClick()
        Assert.Equal(1, preview.currentPage)
    End Sub

    <Fact>
    Public Sub SavingWritesOnePdfPagePerPreviewPageAndCloses()
        ' 12 bars make two preview pages, so the PDF is expected to have two pages.
        Dim preview = Calculate("0", Enumerable.Repeat({"5000", "1"}, 12).ToArray())
        Dim pdf = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        ' The save dialog gets the temp path, and the success box that follows is recorded.
        Using Answering(Sub(dialog) ChooseFileOrNoteMessage(dialog, pdf, messages))
            preview.Button1.PerformClick()
        End Using
        Assert.Equal({"PDF 保存成功！路径：" & pdf}, messages)
        Assert.True(preview.IsDisposed)
        Dim reader As New PdfReader(pdf)
        Assert.Equal(2, reader.NumberOfPages)
        For page = 1 To 2
            ' Sizes are in PDF points and are compared to two decimal places.
            Assert.Equal(821.25F, reader.GetPageSize(page).Width, 2)
            Assert.Equal(580.5F, reader.GetPageSize(page).Height, 2)
        Next
        reader.Close()
        IO.File.Delete(pdf)
    End Sub
End Class
