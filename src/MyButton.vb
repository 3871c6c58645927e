Imports System.Windows.Data
Imports System.Windows.Shapes

''' <summary>
''' 按钮，可在文字前带一个图标。
''' </summary>
Public Class MyButton
    Inherits Button

    Public Enum ColorState
        Normal
        Highlight
    End Enum

    ''' <summary>
    ''' Text and icon sit in the horizontal stack built in New, and the icon stays collapsed until
    ''' Logo is set.
    ''' </summary>
    Private ReadOnly LabText As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly PathLogo As New Path With {.Width = 14, .Height = 14, .Stretch = Stretch.Uniform, .Margin = New Thickness(0, 0, 6, 0), .Visibility = Visibility.Collapsed}

    Public Sub New()
        Padding = New Thickness(12, 4, 12, 4)
        ' Binding the icon's fill to this button's own Foreground lets a ColorType change recolour
        ' the icon and the text together.
        PathLogo.SetBinding(Shape.FillProperty, New Binding("Foreground") With {.Source = Me})
        Dim Stack As New StackPanel With {.Orientation = Orientation.Horizontal}
        Stack.Children.Add(PathLogo)
        Stack.Children.Add(LabText)
        Content = Stack
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

    Private _Logo As MyIcon
    Public Property Logo As MyIcon
        Get
            Return _Logo
        End Get
        Set(value As MyIcon)
            _Logo = value
            ' The icon string is parsed as path markup on each set, and setting a logo also shows
            ' the icon, whose 6-unit right margin separates it from the text.
            PathLogo.Data = Geometry.Parse(value.Data)
            PathLogo.Visibility = Visibility.Visible
        End Set
    End Property

    ''' <summary>
    ''' Highlight 时文字与图标使用主题色。
    ''' </summary>
    Private _ColorType As ColorState
    Public Property ColorType As ColorState
        Get
            Return _ColorType
        End Get
        Set(value As ColorState)
            _ColorType = value
            If value = ColorState.Highlight Then
                ' A resource reference keeps following ColorBrush1 if that resource changes later.
                ' The Normal branch clears the local value, so Foreground falls back to its
                ' inherited or styled value.
                SetResourceReference(ForegroundProperty, "ColorBrush1")
            Else
                ClearValue(ForegroundProperty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' 边框底部渐变到的颜色。
    ''' </summary>
    Private _LightBottomColor As Color
    Public Property LightBottomColor As Color
        Get
            Return _LightBottomColor
        End Get
        Set(value As Color)
            _LightBottomColor = value
            ' Angle 90 runs the gradient from top to bottom, so the fixed grey at the top edge
            ' fades to the given colour at the bottom edge.
            BorderBrush = New LinearGradientBrush(Color.FromRgb(&H70, &H70, &H70), value, 90)
        End Set
    End Property

End Class
