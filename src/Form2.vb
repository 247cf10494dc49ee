Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Drawing.Imaging

Public Class Form2
    ''' <summary>
    ''' Set by the caller before the form is shown, because Load reads it. Each inner list holds the
    ''' piece lengths cut from one stock bar, and their sum is printed as that bar's used length.
    ''' </summary>
    Public bars As New List(Of List(Of Single))   ' 外部传入的排版结果数据
    Public profileSpec As String = ""              ' 型钢规格（用于标题和文件名）
    ''' <summary>
    ''' Stock bar length. Each bar's leftover is this minus the sum of its pieces, so 6000 with
    ''' pieces 2500, 2500 and 900 prints 总长 5900.0 and 余料 100.0.
    ''' </summary>
    Public stockLength As Single = 0               ' 原始长度（单位：mm）
    ''' <summary>
    ''' Holds one entry per page, each a list of bars. The bars are the same list objects as in
    ''' the bars field, not copies.
    ''' </summary>
    Public pagedData As New List(Of List(Of List(Of Single)))  ' 分页后的数据
    Private curLineNo As Integer = 1               ' 预览时的当前行号
    Private curLineNo_Render As Integer = 1        ' PDF生成时的当前行号
    ''' <summary>
    ''' Index into pagedData. The page buttons keep it between 0 and pagedData.Count - 1.
    ''' </summary>
    Public currentPage As Integer = 0          ' 当前显示的页码（从0开始）
    ''' <summary>
    ''' Filled alongside pagedData with one entry per page, so the page buttons can index it with
    ''' currentPage.
    ''' </summary>
    Private pageStartLineNo As New List(Of Integer)                       ' 记录分页时的行号

    ' 构造函数：初始化窗体
    Public Sub New()
        InitializeComponent()
        ' Set after InitializeComponent, so it replaces the Font scaling mode the designer
        ' assigns.
        Me.AutoScaleMode = AutoScaleMode.Dpi
    End Sub

    ' 窗体加载时执行：生成所有页面并显示第一页
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Must run before the button check below, because it fills pagedData and draws page 0.
        Call GenerateAllPages()
        ' 根据实际页数决定是否显示翻页按钮
        If pagedData.Count > 1 Then
            ' The paging buttons appear only when there is more than one page. With zero or one
            ' page they stay hidden.
            Button2.Show()
            Button3.Show()
        Else
            Button2.Hide()
            Button3.Hide()
        End If
    End Sub

    ''' <summary>
    ''' 预处理所有数据，按行拆分并分页，填充 pagedData 列表
    ''' </summary>
    Private Sub GenerateAllPages()
        ' Resets all paging state, so a repeated call starts from an empty layout.
        pagedData.Clear()
        currentPage = 0
        curLineNo = 1
        curLineNo_Render = 1
        pageStartLineNo.Clear()

        If bars Is Nothing OrElse bars.Count = 0 Then
            ' pagedData is empty at this point, so DrawPage returns at its range check and no
            ' image is drawn.
            DrawPage(0)
            Exit Sub
        End If

        ' 分页逻辑：每页最多22行
        Dim usedLines As Integer = 0
        Dim currentPageLines As New List(Of List(Of Single))

        ' The 1x1 bitmap only supplies a Graphics for MeasureString. Pagination uses the same 宋体
        ' 11 font as the drawing code, so measured widths match what is drawn.
        Using bmp As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(bmp)
                Using bodyFont As Font = New Font("宋体", 11)
                    For Each innerlist As List(Of Single) In bars
                        Dim titleLines As Integer = 1  ' 标题占用的行数
                        Dim valueLines As Integer = 0 ' 计算文本占用的行数
                        Dim xoffset As Integer = 15 + 8
                        For j As Integer = 0 To innerlist.Count - 1
                            ' Measures and wraps each value exactly as DrawPage draws it (with its
                            ' trailing ", ", a new row once x would pass 1075), so the rows counted
                            ' here are the rows drawn. An empty bar costs only its title row.
                            Dim val As String = innerlist(j).ToString("0.0")
                            If j < innerlist.Count - 1 Then
                                val += ", "
                            End If
                            Dim valWidth As Integer = CInt(g.MeasureString(val, bodyFont).Width)
                            If j = 0 OrElse xoffset + valWidth > 1095 - 20 Then
                                valueLines += 1
                                xoffset = 15 + 8
                            End If
                            xoffset += valWidth
                        Next
                        Dim totalLines As Integer = titleLines + valueLines     ' 标题行数 + 数值行数

                        ' 判断是否需要分页：当前页无法容纳该段落
                        If usedLines + totalLines > 22 Then
                            ' 保存当前页并清空缓冲区
                            If currentPageLines.Count > 0 Then
                                ' The Count check stops an empty page from being added when the
                                ' first bar alone exceeds 22 rows; that bar then starts a page by
                                ' itself. For example, 20 rows used plus a 3-row bar gives 23 >
                                ' 22, so the current page is closed and the bar opens the next
                                ' one.
                                pagedData.Add(currentPageLines)
                                pageStartLineNo.Add(curLineNo)
                            End If
                            currentPageLines = New List(Of List(Of Single))
                            usedLines = 0
                        End If

                        ' The bar is always placed, so no bar is dropped even if it alone needs
                        ' more than 22 rows. DrawPage then clips whatever does not fit.
                        currentPageLines.Add(innerlist)
                        usedLines += totalLines
                        curLineNo += 1
                    Next
                End Using
            End Using
        End Using

        ' 添加最后一页
        If currentPageLines.Count > 0 Then
            ' Flushes the bars still buffered after the loop. Without this the last page would be
            ' lost.
            pagedData.Add(currentPageLines)
            pageStartLineNo.Add(curLineNo)
        End If

        ' 初始化为首页
        curLineNo = 1
        ' Shows the first page. currentPage was reset to 0 above, so the page buttons start in
        ' step with the picture.
        DrawPage(0)
    End Sub

    ''' <summary>
    ''' 在窗体中绘制指定页码的内容（作为预览）
    ''' </summary>
    ''' <param name="pageIndex">页码，从0开始</param>
    Private Sub DrawPage(pageIndex As Integer)
        ' An out-of-range index, including any index when there are no pages, leaves the current
        ' picture unchanged.
        If pageIndex < 0 OrElse pageIndex >= pagedData.Count Then
            Exit Sub
        End If

        ' Same pixel size as PictureBox1. With AutoSize the box takes the image's size, and
        ' panelPreview scrolls if needed.
        Using bmp As New Bitmap(1095, 774)  ' 单位：像素
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.SmoothingMode = SmoothingMode.AntiAlias

                ' ========== 绘制标题 ==========
                Using titleFont As New Font("宋体", 20, FontStyle.Bold)
                    g.DrawString($"{profileSpec} * {stockLength}", titleFont, Brushes.Black, 15, 10)
                End Using

                ' ========== 绘制正文内容 ==========
                Using bodyFont As New Font("宋体", 11)
                    Dim leftMargin As Integer = 15
                    Dim y As Integer = 50  '起始行高
                    Dim lineHeight As Integer = 24
                    Dim currentLineNo As Integer = 1

                    ' 计算当前页起始序号
                    For pageNum As Integer = 0 To pageIndex - 1
                        ' Numbering continues across pages by adding the bar counts of all earlier
                        ' pages. With 11 and 9 bars on pages 0 and 1, page 2 starts at 21.
                        currentLineNo += pagedData(pageNum).Count
                    Next

                    For i As Integer = 0 To pagedData(pageIndex).Count - 1
                        Dim innerlist = pagedData(pageIndex)(i)
                        ' Bars are drawn top-down from y = 50. A bar, and every bar after it, is
                        ' skipped once its title row plus one value row would pass 696 (774 - 78),
                        ' which keeps the bottom band free for the page number.
                        Dim lineNo As Integer = currentLineNo + i

                        ' 超出页面高度则停止绘制
                        If y + lineHeight * 2 > 774 - 78 Then
                            ' 预留页面底部的行，防止内容与页码重叠
                            Exit For
                        End If
                        Dim lineSum = innerlist.Sum()
                        ' 生成标题文本：序号、总长、余料
                        Dim titleText As String = $"{lineNo}：总长：{lineSum.ToString("0.0")}  余料：{(stockLength - lineSum).ToString("0.0")}"
                        ' The title row sits at the left margin. The value rows below it are
                        ' indented a further 8 px.
                        g.DrawString(titleText, bodyFont, Brushes.Black, leftMargin, y)
                        Dim xoffset = leftMargin + 8 ' x 偏移
                        y += lineHeight

                        ' 绘制数值内容，按宽度自动换行
                        For j As Integer = 0 To innerlist.Count - 1
                            ' Values that would fall into the bottom band are dropped rather than
                            ' drawn over the page number.
                            If y + lineHeight > 774 - 78 Then Exit For

                            Dim val As String = innerlist(j).ToString("0.0")
                            If j < innerlist.Count - 1 Then
                                val += ", "
                            End If

                            ' Each value is measured together with its trailing ", ", so
                            ' consecutive DrawString calls sit end to end. CInt rounds the width
                            ' to whole pixels.
                            Dim valWidth As Integer = CInt(g.MeasureString(val, bodyFont).Width)
                            ' Wraps to a new row when the value would pass x 1075 (1095 - 20). The
                            ' new row is checked against the bottom band again before anything is
                            ' drawn on it.
                            If xoffset + valWidth > 1095 - 20 Then
                                y += lineHeight
                                xoffset = leftMargin + 8
                                If y + lineHeight > 774 - 78 Then Exit For
                            End If

                            g.DrawString(val, bodyFont, Brushes.Black, xoffset, y)
                            xoffset += valWidth
                        Next

                        ' Moves past the last value row plus a 6 px gap, so a one-row bar takes 24
                        ' + 24 + 6 = 54 px.
                        y += lineHeight + 6 ' 一行空一行
                    Next
                End Using

                ' ========== 绘制页码 ==========
                Using pageFont As New Font("宋体", 10)
                    ' Uses the total page count, so the text reads like 第 2 页 / 共 3 页.
                    Dim pageText As String = $"第 {pageIndex + 1} 页 / 共 {pagedData.Count} 页"
                    Dim pageTextSize As SizeF = g.MeasureString(pageText, pageFont)
                    ' Placed 10 px from the right edge and lifted 58 px above the bottom, inside
                    ' the band the body leaves free.
                    g.DrawString(pageText, pageFont, Brushes.Black, 1095 - pageTextSize.Width - 10, 774 - pageTextSize.Height - 58)
                End Using
            End Using

            ' 更新 PictureBox 显示内容
            If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
            ' The clone outlives the Using that disposes bmp. The previous image is disposed
            ' first, so turning pages does not keep old bitmaps alive.
            PictureBox1.Image = CType(bmp.Clone(), Image)
        End Using
    End Sub

    ' 上一页按钮事件
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Guarded so nothing happens on the first page. Button2 below does the same on the last
        ' page.
        If currentPage > 0 Then
            currentPage -= 1
            curLineNo = pageStartLineNo(currentPage)
            Call DrawPage(currentPage)
        End If
    End Sub

    ' 下一页按钮事件
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If currentPage < pagedData.Count - 1 Then
            currentPage += 1
            curLineNo = pageStartLineNo(currentPage)
            Call DrawPage(currentPage)
        End If
    End Sub

    ''' <summary>
    ''' 保存当前内容为多页PDF文件（每页一张高清图片）
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' With no pages, the handler returns before the dialog and before the Close at the end, so
        ' the form stays open.
        If pagedData.Count = 0 Then
            MessageBox.Show("没有可保存的页面数据！")
            Exit Sub
        End If

        Using sfd As New SaveFileDialog()
            sfd.Filter = "PDF 文件 (*.pdf)|*.pdf"
            sfd.Title = "保存多页PDF"
            ' The length is joined straight after the spec with no separator, followed by a
            ' timestamp that uses hyphens in the time part, since colons cannot appear in Windows
            ' file names.
            sfd.FileName = profileSpec & stockLength & DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss")

            If sfd.ShowDialog() = DialogResult.OK Then
                Try
                    ' 设置 PDF 页面大小（单位：磅）
                    Dim pdfWidth As Single = 821.25
                    Dim pdfHeight As Single = 580.5

                    Using fs As New FileStream(sfd.FileName, FileMode.Create)
                        Dim pdfDoc As New iTextSharp.text.Document(New iTextSharp.text.Rectangle(pdfWidth, pdfHeight), 0, 0, 0, 0) ' 非标准页面大小
                        ' Binds a writer to the document and the stream, so content added after
                        ' Open is written to fs.
                        iTextSharp.text.pdf.PdfWriter.GetInstance(pdfDoc, fs)
                        pdfDoc.Open()

                        ' 遍历每一页，将其渲染为高清图片并插入PDF
                        For i As Integer = 0 To pagedData.Count - 1
                            ' Renders at the same 1095 x 774 as the preview. The caller owns the
                            ' returned bitmap and disposes it once its PNG bytes are taken.
                            Dim highResBitmap As Bitmap = RenderPageToBitmap(i)

                            Using ms As New MemoryStream()
                                ' 将高清图片保存到内存流中
                                highResBitmap.Save(ms, ImageFormat.Png) ' 保存为高清 PNG 格式

                                ' 使用内存流创建 iTextSharp Image 对象
                                Dim pdfImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(ms.ToArray()) ' 将内存流转换为字节数组

                                ' 设置图片的缩放比例（PDF的页面大小）
                                pdfImage.ScaleAbsolute(pdfDoc.PageSize.Width, pdfDoc.PageSize.Height)

                                ' The image has already been scaled to the full page size and the
                                ' document has no margins, so it covers the whole page.
                                pdfImage.Alignment = iTextSharp.text.Element.ALIGN_CENTER


                                ' 将图片添加到 PDF 文档
                                pdfDoc.Add(pdfImage)

                                ' 添加分页，确保每页独立
                                If i < pagedData.Count - 1 Then
                                    ' A new page is started only between pages, so the PDF never
                                    ' ends with a blank page.
                                    pdfDoc.NewPage() ' 增加新页
                                End If
                            End Using

                            ' 释放资源
                            highResBitmap.Dispose()
                        Next

                        ' 关闭文档
                        pdfDoc.Close()
                    End Using

                    ' Reached only after pdfDoc.Close and the stream's Using have finished, so the
                    ' file is complete when it is reported.
                    MessageBox.Show("PDF 保存成功！路径：" & sfd.FileName)
                Catch ex As Exception
                    ' Any failure during writing is shown here, and the form still closes below.
                    MessageBox.Show("保存失败：" & ex.Message)
                End Try
            End If
        End Using
        ' Runs after a successful save, a failed save or a cancelled dialog alike, so the window
        ' always closes once the dialog has been shown.
        Me.Close()
    End Sub

    ''' <summary>
    ''' 渲染指定页码内容为Bitmap（用于PDF生成）
    ''' </summary>
    Private Function RenderPageToBitmap(pageIndex As Integer) As Bitmap
        ' Repeats DrawPage's drawing step for step, so each PDF page matches its preview.
        Using bmp As New Bitmap(1095, 774)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.SmoothingMode = SmoothingMode.AntiAlias

                ' ========== 绘制标题 ==========
                Using titleFont As New Font("宋体", 20, FontStyle.Bold)
                    g.DrawString($"{profileSpec} * {stockLength}", titleFont, Brushes.Black, 15, 10)
                End Using

                ' ========== 绘制正文内容 ==========
                Using bodyFont As New Font("宋体", 11)
                    Dim leftMargin As Integer = 15
                    Dim y As Integer = 50  '起始行高
                    Dim lineHeight As Integer = 24
                    Dim currentLineNo As Integer = 1

                    ' 计算当前页起始序号
                    For pageNum As Integer = 0 To pageIndex - 1
                        ' Same numbering rule as the preview: the sum of bar counts on earlier
                        ' pages plus 1.
                        currentLineNo += pagedData(pageNum).Count
                    Next

                    For i As Integer = 0 To pagedData(pageIndex).Count - 1
                        Dim innerlist = pagedData(pageIndex)(i)
                        Dim lineNo As Integer = currentLineNo + i

                        ' 超出页面高度则停止绘制
                        If y + lineHeight * 2 > 774 - 78 Then
                            ' 预留页面底部的行，防止内容与页码重叠
                            Exit For
                        End If

                        Dim lineSum = innerlist.Sum()
                        ' 生成标题文本：序号、总长、余料
                        Dim titleText As String = $"{lineNo}：总长：{lineSum.ToString("0.0")}  余料：{(stockLength - lineSum).ToString("0.0")}"
                        g.DrawString(titleText, bodyFont, Brushes.Black, leftMargin, y)
                        Dim xoffset = leftMargin + 8 ' x 偏移
                        y += lineHeight

                        ' 绘制数值内容，按宽度自动换行
                        For j As Integer = 0 To innerlist.Count - 1
                            ' Same bottom-band limit as the preview, so values past y 696 are also
                            ' left out of the PDF page.
                            If y + lineHeight > 774 - 78 Then Exit For

                            Dim val As String = innerlist(j).ToString("0.0")
                            If j < innerlist.Count - 1 Then
                                val += ", "
                            End If

                            Dim valWidth As Integer = CInt(g.MeasureString(val, bodyFont).Width)
                            If xoffset + valWidth > 1095 - 20 Then
                                y += lineHeight
                                xoffset = leftMargin + 8
                                If y + lineHeight > 774 - 78 Then Exit For
                            End If

                            g.DrawString(val, bodyFont, Brushes.Black, xoffset, y)
                            xoffset += valWidth
                        Next

                        y += lineHeight + 6 ' 一行空一行
                    Next
                End Using

                ' ========== 绘制页码 ==========
                Using pageFont As New Font("宋体", 10)
                    Dim pageText As String = $"第 {pageIndex + 1} 页 / 共 {pagedData.Count} 页"
                    Dim pageTextSize As SizeF = g.MeasureString(pageText, pageFont)
                    g.DrawString(pageText, pageFont, Brushes.Black, 1095 - pageTextSize.Width - 10, 774 - pageTextSize.Height - 58)
                End Using
            End Using
            ' bmp is disposed when the Using ends, so a clone is returned instead.
            Return CType(bmp.Clone(), Bitmap)
        End Using
    End Function

End Class
