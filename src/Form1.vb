Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel

Public Class Form1

    Public profileSpec As String = ""
    Public stockLength As Single = 0
    Public bars As New List(Of List(Of Single))
    Public barTexts As New List(Of List(Of String))

    ''' <summary>
    ''' Shows Form4 modally before the file dialog, so the file picker only opens once Form4 is
    ''' closed. The chosen workbook's first sheet is scanned for the length and quantity headers,
    ''' and the cells below them are copied into the grid as plain text; numeric parsing happens
    ''' later, in Button1_Click.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Form4.ShowDialog()
        OpenFileDialog1.Filter = "表格文件(*.xls;*.xlsx)|*.xls;*.xlsx"
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                Dim filePath As String = OpenFileDialog1.FileName
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                    Dim workbook As IWorkbook
                    ' The extension picks the reader: ".xls" (any case) opens as a legacy HSSF
                    ' workbook, and anything else is treated as an .xlsx XSSF workbook.
                    If Path.GetExtension(filePath).ToLower() = ".xls" Then
                        workbook = New HSSFWorkbook(fs)
                    Else
                        workbook = New XSSFWorkbook(fs, False)
                    End If


                    ' Only the first worksheet is read; other sheets are ignored.
                    Dim sheet As ISheet = workbook.GetSheetAt(0)


                    ' A zero index means a header was not found. Each header's data starts one row
                    ' below it. If neither "长度" (length) nor "数量" (quantity) appears, both columns
                    ' stay at index 0 and rows are imported from row 0.
                    Dim startRowIndex As Integer = 0
                    Dim startColIndex As Integer = 0
                    Dim quantityRowIndex As Integer = 0
                    Dim quantityColIndex As Integer = 0

                    For rowIndex As Integer = 0 To sheet.LastRowNum
                        Dim row As IRow = sheet.GetRow(rowIndex)
                        If row IsNot Nothing Then
                            ' Every row is scanned up to its own LastCellNum. NPOI's LastCellNum is
                            ' one past the last cell index, so the final index usually returns Nothing
                            ' and is skipped.
                            For colIndex As Integer = 0 To row.LastCellNum
                                Dim cell As ICell = row.GetCell(colIndex)
                                If cell IsNot Nothing Then
                                    ' Both ASCII spaces and full-width spaces (U+3000) are removed, so
                                    ' a header typed as "长 度" still matches.
                                    Dim cellValue As String = cell.ToString().Trim().Replace(" ", "").Replace(ChrW(&H3000), "")
                                    ' A substring match is used, so a header such as "下料长度" also
                                    ' counts. A later match replaces an earlier one until both headers
                                    ' have been seen.
                                    If cellValue.Contains("长度") Then
                                        startRowIndex = rowIndex + 1
                                        startColIndex = colIndex
                                    End If
                                    If cellValue.Contains("数量") Then
                                        quantityRowIndex = rowIndex + 1
                                        quantityColIndex = colIndex
                                    End If

                                    If startRowIndex <> 0 And quantityRowIndex <> 0 Then
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Checked again here because the inner Exit For only leaves the column
                            ' loop.
                            If startRowIndex <> 0 And quantityRowIndex <> 0 Then
                                Exit For
                            End If
                        End If
                    Next


                    ' The grid is rebuilt with exactly two columns, so Button1_Click can rely on cell
                    ' 0 being length and cell 1 being quantity.
                    DataGridView1.Rows.Clear()
                    DataGridView1.Columns.Clear()
                    DataGridView1.Columns.Add("col1", "长度")
                    DataGridView1.Columns.Add("col2", "数量")


                    ' Import stops at the first row where either the length cell or the quantity cell
                    ' is missing. Rows that do not exist at all are skipped rather than ending the
                    ' import. A formula cell is evaluated in place, so its result is imported rather
                    ' than its formula text.
                    Dim evaluator As IFormulaEvaluator = workbook.GetCreationHelper().CreateFormulaEvaluator()
                    For i As Integer = startRowIndex To sheet.LastRowNum
                        Dim row As IRow = sheet.GetRow(i)
                        If row IsNot Nothing Then
                            Dim cell1 As ICell = row.GetCell(startColIndex)
                            Dim cell2 As ICell = row.GetCell(quantityColIndex)
                            If cell1 Is Nothing Or cell2 Is Nothing Then
                                Exit For
                            End If
                            DataGridView1.Rows.Add(evaluator.EvaluateInCell(cell1).ToString(), evaluator.EvaluateInCell(cell2).ToString())
                        End If
                    Next
                End Using

                MessageBox.Show("你选择的文件是：" & OpenFileDialog1.FileName)
            Catch ex As Exception
                ' A workbook that cannot be opened or read (locked by another program, damaged) is
                ' reported like Button1_Click's errors, and the program stays open.
                MessageBox.Show("错误：" & ex.Message & vbCrLf & "位置：Button3_Click")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole pipeline: usage gate, input checks, expansion of quantities into single
    ''' pieces, padding each piece by the kerf, greedy grouping into bars, and hand-off to a new
    ''' Form2.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            ' The count is incremented and saved before any validation, so a click that later
            ' fails validation still uses up a free run.
            Dim calcCount As Integer = GetCalcCountFromRegistry()
            calcCount += 1
            SaveCalcCountToRegistry(calcCount)
            ' Clicks 1 to 3 pass. On the fourth click calcCount becomes 4, and the run stops
            ' unless the paid check succeeds. "And" does not short-circuit, so the paid check runs
            ' on every click.
            If calcCount > 3 And Not IsUserPaidAndValid() Then
                MessageBox.Show("已超过免费使用次数，犒劳小编一支烟，获取30天使用权！", "付款提醒", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Form3.Show()
                Exit Sub
            End If


            profileSpec = ComboBox1.Text & ComboBox2.Text
            If String.IsNullOrWhiteSpace(profileSpec) Then
                MessageBox.Show("请选择型钢类型与型号大小")
                Exit Sub
            End If

            If stockLength <= 0 Then
                MessageBox.Show("请选择有效长度")
                Exit Sub
            End If

            If DataGridView1.Rows.Count = 0 Then
                MessageBox.Show("没有数据，请先导入Excel！")
                Exit Sub
            End If


            Dim rawLengths As New List(Of Single)
            Dim rawQuantities As New List(Of Integer)

            ' Rows whose text does not parse, or whose length or quantity is zero or negative, are
            ' silently dropped. rawLengths and rawQuantities stay index-aligned.
            For Each row As DataGridViewRow In DataGridView1.Rows
                If row.IsNewRow Then Continue For
                Dim strLen As String = If(row.Cells(0).Value?.ToString(), "").Trim()
                Dim strQty As String = If(row.Cells(1).Value?.ToString(), "").Trim()

                Dim len As Single
                Dim qty As Integer
                If Single.TryParse(strLen, len) AndAlso Integer.TryParse(strQty, qty) Then
                    If len > 0 AndAlso qty > 0 Then
                        rawLengths.Add(len)
                        rawQuantities.Add(qty)
                    End If
                End If
            Next

            If rawLengths.Count = 0 Then
                MessageBox.Show("没有有效数据！")
                Exit Sub
            End If


            ' Each length is repeated by its quantity. For example, length 1500 with quantity 3
            ' becomes 1500, 1500, 1500.
            Dim pieces As New List(Of Single)
            For i = 0 To rawLengths.Count - 1
                Dim len As Single = rawLengths(i)
                Dim qty As Integer = rawQuantities(i)
                For j = 1 To qty
                    pieces.Add(len)
                Next
            Next


            ' The default of 2 only applies when the kerf text is not a number. The designer's
            ' initial text "0" parses, which gives a kerf of 0.
            Dim cuttingOffset As Single = 2.0F
            Dim parsedOffset As Single
            If Single.TryParse(TextBox1.Text.Trim(), parsedOffset) Then
                cuttingOffset = parsedOffset
            Else
                MessageBox.Show("切缝值输入错误，已使用默认值 2")
            End If


            ' Each piece is padded by one kerf width, so it uses length plus kerf of a bar. With a
            ' kerf of 2, a 1500 piece becomes 1502.
            Dim paddedPieces As New List(Of Single)
            For Each piece In pieces
                paddedPieces.Add(piece + cuttingOffset)
            Next


            bars.Clear()
            barTexts.Clear()

            ' Each pass fills one bar from the remaining pieces and removes those pieces. The loop
            ' ends once a pass places nothing, which happens when every remaining padded piece is
            ' longer than the stock. Those pieces are left out of bars, and a message says how many.
            While paddedPieces.Count > 0
                Dim packed As List(Of Single) = PackOneBar(paddedPieces, stockLength)
                If packed Is Nothing OrElse packed.Count = 0 Then Exit While
                bars.Add(New List(Of Single)(packed))

                For Each val As Single In packed
                    For i As Integer = paddedPieces.Count - 1 To 0 Step -1
                        ' One matching element is removed per chosen value, using the same 0.001
                        ' tolerance, so duplicate lengths are consumed one per occurrence.
                        If Math.Abs(paddedPieces(i) - val) < 0.001 Then
                            paddedPieces.RemoveAt(i)
                            Exit For
                        End If
                    Next
                Next
            End While
            If paddedPieces.Count > 0 Then
                MessageBox.Show($"有 {paddedPieces.Count} 段下料长度加切缝超过型材长度 {stockLength}，未排入！")
            End If
            ' The kerf is subtracted back out, and each piece is stored as the text "length,kerf"
            ' in barTexts.
            For Each bar In bars
                Dim temp As New List(Of String)
                For Each val As Single In bar
                    Dim org As Single = val - cuttingOffset
                    temp.Add($"{org},{cuttingOffset}")
                Next
                barTexts.Add(temp)
            Next

            ' 转换为List(Of List(Of Single))，每组[原始值, 切缝值]
            bars.Clear()
            ' barTexts is flattened back into bars as alternating values [length, kerf, length,
            ' kerf, ...] for each bar. A text part that does not parse becomes 0.
            For Each bar In barTexts
                Dim singleList As New List(Of Single)
                For Each str As String In bar
                    Dim parts = str.Split(","c)
                    Dim orgVal As Single = 0
                    If parts.Length > 0 Then Single.TryParse(parts(0).Trim(), orgVal)
                    singleList.Add(orgVal)
                    singleList.Add(cuttingOffset)
                Next
                bars.Add(singleList)
            Next


            ' Each click opens a new Form2 and passes it the grouped bars, the profile text and
            ' the stock length.
            Dim f2 As New Form2()
            f2.bars = bars
            f2.profileSpec = profileSpec
            f2.stockLength = stockLength
            f2.Show()
        Catch ex As Exception
            ' Any exception in the pipeline is shown to the user together with the handler's name,
            ' and nothing is drawn.
            MessageBox.Show("错误：" & ex.Message & vbCrLf & "位置：Button1_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Packs one bar with a first-fit-decreasing pass. It sorts a copy in descending order and
    ''' takes each piece that still fits. The caller's list is not modified. Example: stock 6000
    ''' with pieces 3002, 2502, 1002 and 402 takes 3002 (5504 after 2502), skips 1002 (6506 would
    ''' exceed 6000), then takes 402 (5906), giving {3002, 2502, 402}.
    ''' </summary>
    Private Function PackOneBar(pieces As List(Of Single), barLength As Single) As List(Of Single)
        Dim sorted As New List(Of Single)(pieces)
        ' Sort followed by Reverse gives descending order, so the longest pieces are placed first.
        sorted.Sort()
        sorted.Reverse()
        Dim chosen As New List(Of Single)
        Dim usedLength As Single = 0
        For Each piece As Single In sorted
            ' The 0.001 tolerance lets pieces that add up to exactly the stock length fit despite
            ' Single rounding.
            If usedLength + piece <= barLength + 0.001 Then
                chosen.Add(piece)
                usedLength += piece
            End If
        Next
        Return chosen
    End Function


    ''' <summary>
    ''' CreateSubKey opens the key, or creates it if it is missing, under HKEY_CURRENT_USER. A
    ''' missing value reads as 0, and any error also returns 0.
    ''' </summary>
    Private Function GetCalcCountFromRegistry() As Integer
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\YourAppName\CalcCount")
                Return CInt(key.GetValue("Count", 0))
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Errors are swallowed, so if the write fails the stored count simply stays as it was.
    ''' </summary>
    Private Sub SaveCalcCountToRegistry(count As Integer)
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\YourAppName\CalcCount")
                key.SetValue("Count", count)
            End Using
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when IsPaid is 1 and LastPaymentDate parses as a date no more than 30
    ''' whole days ago. TimeSpan.Days truncates, so 30 days and 23 hours counts as 30 and still
    ''' passes. Every failure path returns False.
    ''' </summary>
    Private Function IsUserPaidAndValid() As Boolean
        Try
            Dim keyPath As String = "Software\Wire Cutting"
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath)
                If key Is Nothing Then Return False
                Dim isPaid As Integer = CInt(key.GetValue("IsPaid", 0))
                If isPaid <> 1 Then Return False
                Dim lastPaymentDateStr As String = key.GetValue("LastPaymentDate", "").ToString()
                If String.IsNullOrEmpty(lastPaymentDateStr) Then Return False
                Dim lastPaymentDate As DateTime
                If DateTime.TryParse(lastPaymentDateStr, lastPaymentDate) Then
                    Dim daysSincePayment As Integer = (DateTime.Now - lastPaymentDate).Days
                    Return daysSincePayment <= 30
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets profileSpec to the size text alone. Button1_Click rebuilds it from both combo boxes
    ''' before using it.
    ''' </summary>
    Private Sub ComboBox2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox2.SelectedIndexChanged
        profileSpec = ComboBox2.Text
    End Sub

    ''' <summary>
    ''' Keeps only digits and dots from the length text, so "6000mm" parses as 6000. If the text is
    ''' empty, the previous stockLength is kept. If nothing parses, stockLength becomes 0, which
    ''' makes Button1_Click refuse to run.
    ''' </summary>
    Private Sub ComboBox3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox3.SelectedIndexChanged
        If Not String.IsNullOrEmpty(ComboBox3.Text) Then
            Dim lengthText As String = ComboBox3.Text
            Dim pureNumberString As String = New String(lengthText.Where(Function(c) Char.IsDigit(c) OrElse c = "."c).ToArray())

            If Not Single.TryParse(pureNumberString, stockLength) Then
                MessageBox.Show("无法提取有效的数字，请检查输入格式。")
                stockLength = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets up the empty two-column grid and fills the profile-type list.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DataGridView1.Rows.Clear()
        DataGridView1.Columns.Clear()
        DataGridView1.Columns.Add("col1", "长度")
        DataGridView1.Columns.Add("col2", "数量")

        ComboBox1.Items.AddRange(New String() {
            "C型钢", "方管", "矩形管", "方钢", "圆钢",
            "扁钢", "六角钢", "工字钢", "等边角钢",
            "不等边角钢", "槽钢", "H钢", "八角钢",
            "焊管", "无缝管", "L型钢", "轨道钢"
        })
        ' Setting the index raises ComboBox1_SelectedIndexChanged, which fills the size and length
        ' lists and selects their first items. That in turn raises the ComboBox3 handler.
        ComboBox1.SelectedIndex = 0
        ' Runs after the cascade above, so the starting stock length is always 6000, whatever
        ' ComboBox3 handed back.
        stockLength = 6000
    End Sub

    ''' <summary>
    ''' Refills the size and stock-length lists for the chosen profile type. Any type text without a
    ''' matching Case leaves both lists empty, and then no item is selected.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ComboBox2.Items.Clear()
        ComboBox3.Items.Clear()
        Select Case ComboBox1.SelectedItem.ToString()
            Case "C型钢"
                ComboBox2.Items.AddRange(New String() {"C80×40×20×2.0", "C100×50×20×2.5", "C120×60×20×3.0", "C140×70×20×3.0", "C160×80×20×3.0", "C200×100×20×3.0"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "方管"
                ComboBox2.Items.AddRange(New String() {"10×10", "20×20", "30×30", "40×40", "50×50", "60×60", "80×80", "100×100", "150×150", "200×200"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "矩形管"
                ComboBox2.Items.AddRange(New String() {"10×20", "20×30", "30×40", "40×60", "50×80", "60×100", "80×120", "100×150", "150×250"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "方钢"
                ComboBox2.Items.AddRange(New String() {"5", "6", "8", "10", "12", "14", "16", "20", "25", "30", "40", "50", "80", "100"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000"})
            Case "圆钢"
                ComboBox2.Items.AddRange(New String() {"Φ5.5", "Φ6", "Φ8", "Φ10", "Φ12", "Φ14", "Φ16", "Φ20", "Φ25", "Φ30", "Φ40", "Φ50", "Φ80", "Φ100"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "扁钢"
                ComboBox2.Items.AddRange(New String() {"10×3", "12×4", "16×5", "20×5", "25×4", "30×4", "40×4", "50×5", "60×6", "80×8", "100×10"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000"})
            Case "六角钢"
                ComboBox2.Items.AddRange(New String() {"8", "10", "12", "14", "16", "18", "20", "25", "30", "35", "40", "50"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000"})
            Case "工字钢"
                ComboBox2.Items.AddRange(New String() {"10", "12", "14", "16", "18", "20a", "20b", "22a", "22b", "25a", "25b", "28a", "28b", "30a", "30b"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000", "19000"})
            Case "等边角钢"
                ComboBox2.Items.AddRange(New String() {"∠20×3", "∠25×3", "∠30×3", "∠40×4", "∠50×5", "∠63×6", "∠70×6", "∠75×8", "∠80×8", "∠90×8", "∠100×10"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "不等边角钢"
                ComboBox2.Items.AddRange(New String() {"∠25×16×3", "∠32×20×3", "∠40×25×3", "∠50×32×4", "∠63×40×5", "∠70×45×5", "∠80×50×6", "∠100×63×8"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "槽钢"
                ComboBox2.Items.AddRange(New String() {"5", "6.3", "8", "10", "12", "14a", "14b", "16a", "16b", "18a", "18b", "20a", "20b", "22a", "22b", "25a", "25b"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000", "19000"})
            Case "H钢"
                ComboBox2.Items.AddRange(New String() {"HW100×100", "HW200×200", "HW300×300", "HM200×150", "HM300×200", "HN100×50", "HN200×100", "HN300×150"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "八角钢"
                ComboBox2.Items.AddRange(New String() {"16", "18", "20", "22", "25", "30", "35", "40", "50"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000"})
            Case "焊管"
                ComboBox2.Items.AddRange(New String() {"DN15(φ21.3)", "DN20(φ26.9)", "DN25(φ33.7)", "DN32(φ42.4)", "DN40(φ48.3)", "DN50(φ60.3)", "DN65(φ76.1)", "DN80(φ88.9)", "DN100(φ114.3)"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000"})
            Case "无缝管"
                ComboBox2.Items.AddRange(New String() {"φ10×2", "φ18×3", "φ25×3", "φ32×3", "φ42×4", "φ57×4", "φ76×4", "φ89×4", "φ108×4", "φ133×5", "φ159×6", "φ219×6"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000", "12000"})
            Case "L型钢"
                ComboBox2.Items.AddRange(New String() {"L100×50×8", "L120×60×8", "L140×70×10", "L160×80×10", "L180×90×12", "L200×100×12"})
                ComboBox3.Items.AddRange(New String() {"6000", "9000"})
            Case "轨道钢"
                ComboBox2.Items.AddRange(New String() {"9kg/m", "12kg/m", "15kg/m", "22kg/m", "30kg/m", "38kg/m", "43kg/m", "50kg/m"})
                ComboBox3.Items.AddRange(New String() {"12500", "25000"})
        End Select
        ' Selecting the first entries raises the ComboBox2 and ComboBox3 handlers, which refresh
        ' profileSpec and stockLength.
        If ComboBox2.Items.Count > 0 Then ComboBox2.SelectedIndex = 0
        If ComboBox3.Items.Count > 0 Then ComboBox3.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Empties the grid and restores its two columns. Results already computed in bars are left
    ''' untouched.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        DataGridView1.Rows.Clear()
        DataGridView1.Columns.Clear()
        DataGridView1.Columns.Add("col1", "长度")
        DataGridView1.Columns.Add("col2", "数量")
    End Sub

    ''' <summary>
    ''' Checks only the IsPaid flag, without the 30-day window that IsUserPaidAndValid applies.
    ''' </summary>
    Private Function IsUserPaid() As Boolean
        Try
            Dim keyPath As String = "Software\Wire Cutting"
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath)
                If key Is Nothing Then
                    Return False
                End If
                Dim isPaid As Integer = CInt(key.GetValue("IsPaid", 0))
                Return (isPaid = 1)
            End Using
        Catch
        End Try
        Return False
    End Function


End Class
