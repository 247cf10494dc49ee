' Shows a sample table image loaded from the application's startup folder, and closes when the
' button is clicked.
#Disable Warning IDE1006 ' 命名样式
Public Class Form4
    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PictureBox1.Image = Image.FromFile(IO.Path.Combine(Application.StartupPath, "表格示例.png"))
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
#Enable Warning IDE1006 ' 命名样式
