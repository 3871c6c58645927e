''' <summary>
''' 滚动区域。ScrollToHome 为 True 时，每次加载都回到顶部。
''' </summary>
Public Class MyScrollViewer
    Inherits ScrollViewer

    'XAML 写 ScrollToHome="True"，代码又调用 ScrollViewer 的 ScrollToHome() 方法；
    '同名的实例属性会与该方法冲突，所以它是附加属性。
    Public Shared ReadOnly ScrollToHomeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ScrollToHome", GetType(Boolean), GetType(MyScrollViewer), New PropertyMetadata(False))
    Public Shared Function GetScrollToHome(Element As DependencyObject) As Boolean
        Return Element.GetValue(ScrollToHomeProperty)
    End Function
    Public Shared Sub SetScrollToHome(Element As DependencyObject, Value As Boolean)
        Element.SetValue(ScrollToHomeProperty, Value)
    End Sub

    Public Sub New()
        VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        ' The check runs on every Loaded event, so with the attached value True the view jumps
        ' back to the top each time it is loaded again, reading the value set on this instance.
        AddHandler Loaded, Sub() If GetScrollToHome(Me) Then ScrollToHome()
    End Sub

End Class
