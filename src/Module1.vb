' Holds globals shared across forms: a spec string, a stock length and nested Single lists.
#Disable Warning IDE1006 ' 命名样式
Module Module1
    Public profileSpec As String
    Public stockLength As Single
    Public bars As New List(Of List(Of Single))
    Public pagedData As New List(Of List(Of List(Of Single)))
End Module
#Enable Warning IDE1006 ' 命名样式
