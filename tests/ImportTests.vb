' Checks the main form's import button: it first shows a format reminder, then a file dialog, and
' then fills the grid's length and quantity from a workbook. WriteCutList builds the same small
' sheet as .xlsx or .xls with NPOI. Import clicks the button while a timer answers the reminder,
' picks the file and records message boxes. Before each test the sample picture is copied next to
' the test host, and afterwards it is removed only if the test put it there.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

''' <summary>作业 3 与 10：格式提醒，再从表格导入下料清单。</summary>
Public Class ImportTests
    Implements IDisposable

    ''' <summary>Form4 在程序的文件夹里找示例图；测试里程序的文件夹是测试宿主的文件夹，图先放过去。</summary>
    Private ReadOnly picture As String = IO.Path.Combine(Application.StartupPath, "表格示例.png")
    ''' <summary>
    ''' This is read when the instance is created, before the constructor copies the file, so a
    ''' picture that already existed is neither overwritten nor deleted.
    ''' </summary>
    Private ReadOnly placed As Boolean = Not IO.File.Exists(picture)

    Public Sub New()
        FreshRegistry()
        If placed Then IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "表格示例.png"), picture)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseAll()
        If placed Then IO.File.Delete(picture)
    End Sub

    ''' <summary>一张表：A1 单独一格标题，下面是 序号 | 长度 | 数量 的表头与三行数据（一个数量是公式 2*2）。</summary>
    Private Shared Function WriteCutList(workbook As IWorkbook, extension As String) As String
        Dim sheet = workbook.CreateSheet("清单")
        sheet.CreateRow(0).CreateCell(0).SetCellValue("下料清单")
        ' The header goes on the second row, under a lone title cell.
        Dim rows = {({"序号", "长度", "数量"}), ({"1", "3000", "2"}), ({"2", "1500", "=2*2"}), ({"3", "820.5", "1"})}
        For r = 0 To rows.Length - 1
            Dim row = sheet.CreateRow(r + 1)
            For c = 0 To 2
                Dim number As Double
                ' SetCellFormula takes the formula without its leading "=", so "=2*2" is stored as
                ' 2*2.
                If rows(r)(c).StartsWith("=") Then
                    row.CreateCell(c).SetCellFormula(rows(r)(c).Substring(1))
                ElseIf Double.TryParse(rows(r)(c), number) Then
                    row.CreateCell(c).SetCellValue(number)
                Else
                    row.CreateCell(c).SetCellValue(rows(r)(c))
                End If
            Next
        Next
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
        Using file As New IO.FileStream(path, IO.FileMode.Create)
            workbook.Write(file)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' 点“导入表格数据”：Form4 点“知道了”，文件对话框里选 path，消息框记下正文到 messages 后点 OK。
    ''' 返回依次弹出的对话框的标题。
    ''' </summary>
    Private Shared Function Import(main As Form1, path As String, messages As List(Of String)) As List(Of String)
        ' Collects each dialog's title in the order the timer meets the dialogs.
        Dim shown As New List(Of String)
        Using Answering(Sub(dialog)
                            shown.Add(dialog.Text)
                            If TypeOf dialog Is Form4 Then
                                CType(dialog, Form4).Button1.PerformClick()
                            Else
                                ChooseFileOrNoteMessage(dialog, path, messages)
                            End If
                        End Sub)
            main.Button3.PerformClick()
        End Using
        Return shown
    End Function

    <Theory>
    <InlineData(".xlsx")>
    <InlineData(".xls")>
    Public Sub ImportFillsTheGridFromTheHeadersColumns(extension As String)
        Dim path = WriteCutList(If(extension = ".xls", CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook()), extension)
        Dim main = ShowMainForm()
        Dim shown = Import(main, path, New List(Of String))
        IO.File.Delete(path)
        ' A third dialog with an empty title is expected; ChooseFileOrNoteMessage answers it.
        Assert.Equal({"导入表格格式提醒", "Open", ""}, shown)
        ' The two cells are joined with &, so each row reads as its values print. The formula is
        ' expected as 4, and 820.5 keeps its decimals.
        Dim cells = main.DataGridView1.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells(0).Value & "×" & r.Cells(1).Value)
        Assert.Equal({"3000×2", "1500×4", "820.5×1"}, cells)
    End Sub

    <Fact>
    Public Sub ADamagedWorkbookIsReportedAndTheProgramStays()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        ' Plain text saved under an .xlsx name cannot be opened as a workbook.
        IO.File.WriteAllText(path, "不是表格")
        Dim main = ShowMainForm()
        Dim messages As New List(Of String)
        Import(main, path, messages)
        IO.File.Delete(path)
        ' Exactly one message is expected, and the main form must still be showing afterwards.
        Assert.StartsWith("错误：", messages.Single())
        Assert.True(main.Visible)
    End Sub

    <Fact>
    Public Sub TheFormatReminderShowsTheSampleAndClosesOnKnowIt()
        Dim reminder = 线材下料排版.My.MyProject.Forms.Form4
        Dim picture As Image = Nothing
        Using Answering(Sub(dialog)
                            ' The image is read while the reminder is still open. The button click
                            ' then closes it, which lets ShowDialog return.
                            picture = reminder.PictureBox1.Image
                            reminder.Button1.PerformClick()
                        End Sub)
            reminder.ShowDialog()
        End Using
        Assert.Equal(New Size(485, 376), picture.Size)
        Assert.False(reminder.Visible)
    End Sub
End Class
