#Disable Warning IDE1006 ' 命名样式
Module Module1
    Public XingGLX As String
    Public XingCCD As Single
    Public JGFZ As New List(Of List(Of Single))
    Public pagedData As New List(Of List(Of List(Of Single)))
End Module
#Enable Warning IDE1006 ' 命名样式
