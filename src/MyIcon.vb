''' <summary>
''' 图标资源：一段路径数据，由 MyButton.Logo 画出。
''' </summary>
Public Class MyIcon
    Public Property Data As String
End Class
