<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Form1))
        Button1 = New Button()
        DataGridView1 = New DataGridView()
        Label1 = New Label()
        Label2 = New Label()
        ComboBox1 = New ComboBox()
        ComboBox2 = New ComboBox()
        Label3 = New Label()
        ComboBox3 = New ComboBox()
        Button3 = New Button()
        OpenFileDialog1 = New OpenFileDialog()
        Button2 = New Button()
        Label4 = New Label()
        TextBox1 = New TextBox()
        Label5 = New Label()
        CType(DataGridView1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Button1
        ' 
        Button1.Location = New Point(1071, 554)
        Button1.Name = "Button1"
        Button1.Size = New Size(177, 36)
        Button1.TabIndex = 0
        Button1.Text = "计算绘制"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' DataGridView1
        ' 
        DataGridView1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridView1.Location = New Point(12, 146)
        DataGridView1.Name = "DataGridView1"
        DataGridView1.RowHeadersWidth = 62
        DataGridView1.Size = New Size(1011, 484)
        DataGridView1.TabIndex = 1
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(24, 6)
        Label1.Name = "Label1"
        Label1.Size = New Size(82, 24)
        Label1.TabIndex = 3
        Label1.Text = "型材类型"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(385, 6)
        Label2.Name = "Label2"
        Label2.Size = New Size(82, 24)
        Label2.TabIndex = 5
        Label2.Text = "型材型号"
        ' 
        ' ComboBox1
        ' 
        ComboBox1.FormattingEnabled = True
        ComboBox1.Items.AddRange(New Object() {"槽钢", "矩形管", "工字钢", "H钢", "C型钢", "圆管", "圆钢"})
        ComboBox1.Location = New Point(112, 6)
        ComboBox1.Name = "ComboBox1"
        ComboBox1.Size = New Size(211, 32)
        ComboBox1.TabIndex = 6
        ComboBox1.Text = "槽钢"
        ' 
        ' ComboBox2
        ' 
        ComboBox2.FormattingEnabled = True
        ComboBox2.Location = New Point(491, 6)
        ComboBox2.Name = "ComboBox2"
        ComboBox2.Size = New Size(210, 32)
        ComboBox2.TabIndex = 7
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(732, 8)
        Label3.Name = "Label3"
        Label3.Size = New Size(82, 24)
        Label3.TabIndex = 8
        Label3.Text = "型材长度"
        ' 
        ' ComboBox3
        ' 
        ComboBox3.FormattingEnabled = True
        ComboBox3.Location = New Point(838, 8)
        ComboBox3.Name = "ComboBox3"
        ComboBox3.Size = New Size(185, 32)
        ComboBox3.TabIndex = 9
        ' 
        ' Button3
        ' 
        Button3.Location = New Point(1072, 508)
        Button3.Name = "Button3"
        Button3.Size = New Size(177, 36)
        Button3.TabIndex = 10
        Button3.Text = "导入表格数据…"
        Button3.UseVisualStyleBackColor = True
        ' 
        ' OpenFileDialog1
        ' 
        OpenFileDialog1.FileName = "OpenFileDialog1"
        ' 
        ' Button2
        ' 
        Button2.Location = New Point(1071, 601)
        Button2.Name = "Button2"
        Button2.Size = New Size(177, 36)
        Button2.TabIndex = 11
        Button2.Text = "清空表格数据"
        Button2.UseVisualStyleBackColor = True
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(1059, 14)
        Label4.Name = "Label4"
        Label4.Size = New Size(82, 24)
        Label4.TabIndex = 12
        Label4.Text = "切缝宽度"
        ' 
        ' TextBox1
        ' 
        TextBox1.Location = New Point(1144, 9)
        TextBox1.Name = "TextBox1"
        TextBox1.Size = New Size(88, 30)
        TextBox1.TabIndex = 13
        TextBox1.Text = "0"
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(1239, 20)
        Label5.Name = "Label5"
        Label5.Size = New Size(44, 24)
        Label5.TabIndex = 14
        Label5.Text = "mm"
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(11F, 24F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1331, 642)
        Controls.Add(Label5)
        Controls.Add(TextBox1)
        Controls.Add(Label4)
        Controls.Add(Button2)
        Controls.Add(Button3)
        Controls.Add(ComboBox3)
        Controls.Add(Label3)
        Controls.Add(ComboBox2)
        Controls.Add(ComboBox1)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Controls.Add(DataGridView1)
        Controls.Add(Button1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "Form1"
        Text = "线材切割排版软件"
        CType(DataGridView1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents Button1 As Button
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents ComboBox2 As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents ComboBox3 As ComboBox
    Friend WithEvents Button3 As Button
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents Button2 As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Label5 As Label

End Class
