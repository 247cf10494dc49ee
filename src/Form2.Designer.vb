<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form2))
        Button1 = New Button()
        Button2 = New Button()
        Button3 = New Button()
        panelPreview = New Panel()
        PictureBox1 = New PictureBox()
        panelPreview.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Button1
        ' 
        Button1.BackColor = SystemColors.Control
        Button1.ForeColor = Color.Coral
        Button1.Location = New Point(1110, 721)
        Button1.Name = "Button1"
        Button1.Size = New Size(121, 59)
        Button1.TabIndex = 1
        Button1.Text = "保存并退出"
        Button1.UseVisualStyleBackColor = False
        ' 
        ' Button2
        ' 
        Button2.Location = New Point(1110, 656)
        Button2.Name = "Button2"
        Button2.Size = New Size(121, 59)
        Button2.TabIndex = 2
        Button2.Text = "下一页"
        Button2.UseVisualStyleBackColor = True
        ' 
        ' Button3
        ' 
        Button3.Location = New Point(1110, 590)
        Button3.Name = "Button3"
        Button3.Size = New Size(121, 59)
        Button3.TabIndex = 3
        Button3.Text = "上一页"
        Button3.UseVisualStyleBackColor = True
        ' 
        ' panelPreview
        ' 
        panelPreview.AutoScroll = True
        panelPreview.Controls.Add(PictureBox1)
        panelPreview.Location = New Point(12, 12)
        panelPreview.Name = "panelPreview"
        panelPreview.Size = New Size(1107, 780)
        panelPreview.TabIndex = 4
        ' 
        ' PictureBox1
        ' 
        PictureBox1.Location = New Point(6, 3)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(1095, 774)
        PictureBox1.SizeMode = PictureBoxSizeMode.AutoSize
        PictureBox1.TabIndex = 1
        PictureBox1.TabStop = False
        ' 
        ' Form2
        ' 
        AutoScaleDimensions = New SizeF(11F, 24F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1240, 795)
        Controls.Add(panelPreview)
        Controls.Add(Button3)
        Controls.Add(Button2)
        Controls.Add(Button1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "Form2"
        Text = "排版结果预览"
        panelPreview.ResumeLayout(False)
        panelPreview.PerformLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents panelPreview As Panel
    Friend WithEvents PictureBox1 As PictureBox
End Class
