''' <summary>作业 1、2、4：启动、选型材、清空表格。</summary>
Public Class MainWindowTests
    Implements IDisposable

    Public Sub New()
        ' This removes the free-run counter and the payment record before each test.
        FreshRegistry()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseAll()
    End Sub

    <Fact>
    Public Sub StartShowsTheGridAndTheFirstProfile()
        Dim main = ShowMainForm()
        ' Exactly these two columns are expected, in this order.
        Assert.Equal({"长度", "数量"}, main.DataGridView1.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
        Assert.Equal("槽钢", main.ComboBox1.Text)
        Assert.Equal("5", main.ComboBox2.Text)
        Assert.Equal("6000", main.ComboBox3.Text)
        ' stockLength holds the chosen length as a number: 6000 for the first profile.
        Assert.Equal(6000.0F, main.stockLength)
    End Sub

    <Fact>
    Public Sub ChoosingATypeSizeAndLengthSetsTheProfile()
        Dim main = ShowMainForm()
        main.ComboBox1.SelectedItem = "轨道钢"
        ' Choosing a type refills the size and length lists and selects the first length, so
        ' stockLength changes at once.
        Assert.Equal("9kg/m", main.ComboBox2.Items(0))
        Assert.Equal({"12500", "25000"}, main.ComboBox3.Items.Cast(Of String)())
        Assert.Equal(12500.0F, main.stockLength)
        main.ComboBox2.SelectedIndex = 2
        Assert.Equal("15kg/m", main.profileSpec)
        ' Picking another length updates stockLength without choosing the type again.
        main.ComboBox3.SelectedIndex = 1
        Assert.Equal(25000.0F, main.stockLength)
    End Sub

    <Fact>
    Public Sub ClearingTheTableKeepsItsTwoColumns()
        Dim main = ShowMainForm()
        main.DataGridView1.Rows.Add("3000", "2")
        main.DataGridView1.Rows.Add("1500", "1")
        ' Clearing removes the data rows but keeps the column setup.
        main.Button2.PerformClick()
        Assert.Empty(main.DataGridView1.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow))
        Assert.Equal({"长度", "数量"}, main.DataGridView1.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
    End Sub
End Class
