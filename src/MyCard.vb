Imports System.Windows.Input
Imports System.Windows.Markup

''' <summary>
''' 带标题的卡片。IsSwapped 为 True 时收起内容；点击标题展开或收起。
''' </summary>
<ContentProperty("Content")>
Public Class MyCard
    Inherits Border

    Private ReadOnly LabTitle As New TextBlock With {.FontSize = 14, .FontWeight = FontWeights.SemiBold, .Cursor = Cursors.Hand, .Visibility = Visibility.Collapsed}
    Private ReadOnly PanContent As New Border

    Public Sub New()
        Padding = New Thickness(15, 12, 15, 15)
        CornerRadius = New CornerRadius(6)
        BorderThickness = New Thickness(1)
        SetResourceReference(BackgroundProperty, "RcBackground")
        SetResourceReference(BorderBrushProperty, "RcBorder")
        ' Only releasing the left button on the title text folds or unfolds the card, and the rest
        ' of the card does not react to clicks.
        AddHandler LabTitle.MouseLeftButtonUp, Sub() IsSwapped = Not IsSwapped
        Dim Stack As New StackPanel
        Stack.Children.Add(LabTitle)
        Stack.Children.Add(PanContent)
        Child = Stack
    End Sub

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            LabTitle.Text = value
            ' Null and empty titles both hide the title and drop the 25-unit gap, so a card
            ' without a title shows only its content.
            LabTitle.Visibility = If(String.IsNullOrEmpty(value), Visibility.Collapsed, Visibility.Visible)
            ' The gap under the title belongs to the content, so a folded card is only its title.
            PanContent.Margin = New Thickness(0, If(String.IsNullOrEmpty(value), 0, 25), 0, 0)
        End Set
    End Property

    Public Property IsSwapped As Boolean
        Get
            ' The folded state is not stored separately but read from the content holder's
            ' visibility, so the getter and the setter always agree.
            Return PanContent.Visibility = Visibility.Collapsed
        End Get
        Set(value As Boolean)
            PanContent.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    ''' <summary>
    ''' 卡片的内容，即 XAML 中写在卡片里的那个元素。
    ''' </summary>
    Public Property Content As UIElement
        Get
            Return PanContent.Child
        End Get
        Set(value As UIElement)
            ' The content sits inside PanContent rather than being the card's Child, which keeps
            ' the title above it and lets folding collapse it as one piece.
            PanContent.Child = value
        End Set
    End Property

End Class
