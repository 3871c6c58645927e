''' <summary>
''' 文字链接。FormAiCrash 只用它在标题左侧显示一个几乎透明的图标字形，不带跳转。
''' </summary>
Public Class Hyperlink
    Inherits TextBlock
End Class
