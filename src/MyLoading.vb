Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

''' <summary>
''' 加载指示：加载中是转动的圆弧，停止后是整圆，出错时变红。
''' </summary>
Public Class MyLoading
    Inherits Border

    Public Enum MyLoadingState
        Loading
        [Stop]
        [Error]
    End Enum

    ''' <summary>
    ''' State 的值。代码改它的 LoadingState；XAML 以 State="Loading" 这样的文字写出，由 StateConverter 转换。
    ''' </summary>
    <TypeConverter(GetType(StateConverter))>
    Public Class StateHolder
        ''' <summary>
        ''' The State setter fills this in, so a holder made by the converter can redraw its control
        ''' once attached. Until then, changing LoadingState only stores the value.
        ''' </summary>
        Friend Owner As MyLoading
        Private _LoadingState As MyLoadingState = MyLoadingState.Loading
        Public Property LoadingState As MyLoadingState
            Get
                Return _LoadingState
            End Get
            Set(value As MyLoadingState)
                _LoadingState = value
                Owner?.ShowState()
            End Set
        End Property
    End Class

    Public Class StateConverter
        Inherits TypeConverter
        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String)
        End Function
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            ' The XAML text must name an enum member, for example "Error" gives a holder in Error.
            ' Owner is still Nothing here, so nothing is drawn yet.
            Return New StateHolder With {.LoadingState = [Enum].Parse(Of MyLoadingState)(value)}
        End Function
    End Class

    Private ReadOnly Rotate As New RotateTransform
    Private ReadOnly Arc As New Path With {.StrokeThickness = 2, .Stretch = Stretch.Uniform, .RenderTransformOrigin = New Point(0.5, 0.5)}

    Public Sub New()
        Arc.RenderTransform = Rotate
        Child = Arc
        ' Each control starts with a holder in Loading, so State is not Nothing after construction
        ' and ShowState can read it.
        State = New StateHolder
    End Sub

    Private _State As StateHolder
    Public Property State As StateHolder
        Get
            Return _State
        End Get
        Set(value As StateHolder)
            _State = value
            ' The owner is attached before ShowState so that later changes to value.LoadingState
            ' redraw this control.
            value.Owner = Me
            ShowState()
        End Set
    End Property

    ''' <summary>
    ''' 正在等待的事，鼠标悬停时显示。
    ''' </summary>
    Public Property Text As String
        Get
            Return ToolTip
        End Get
        Set(value As String)
            ToolTip = value
        End Set
    End Property

    Private Sub ShowState()
        If State.LoadingState = MyLoadingState.Loading Then
            ' The arc runs clockwise from the top point to the left point, leaving a quarter of
            ' the circle open, and it spins once per second without end. Other states draw the
            ' closed circle of the same centre and radius, and passing Nothing stops the spin.
            Arc.Data = Geometry.Parse("M9,1 A8,8 0 1 1 1,9")
            Rotate.BeginAnimation(RotateTransform.AngleProperty, New DoubleAnimation(0, 360, TimeSpan.FromSeconds(1)) With {.RepeatBehavior = RepeatBehavior.Forever})
        Else
            Arc.Data = New EllipseGeometry(New Point(9, 9), 8, 8)
            Rotate.BeginAnimation(RotateTransform.AngleProperty, Nothing)
        End If
        If State.LoadingState = MyLoadingState.Error Then
            ' Only Error uses a fixed brush, while Loading and Stop follow the ColorBrush1
            ' resource.
            Arc.Stroke = New SolidColorBrush(Color.FromRgb(&HE0, &H6C, &H75))
        Else
            Arc.SetResourceReference(Shape.StrokeProperty, "ColorBrush1")
        End If
    End Sub

End Class
