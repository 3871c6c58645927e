Imports System.Globalization
Imports System.Windows.Documents

''' <summary>
''' 输入框或下拉框为空时，在其上画出灰色的提示文本。
''' </summary>
Public Class HintAdorner
    Inherits Adorner

    Public Text As String
    ''' <summary>
    ''' Asked on every render, so the hint follows the control's content as of its last redraw.
    ''' </summary>
    Private ReadOnly IsEmpty As Func(Of Boolean)

    Public Sub New(Element As Control, IsEmpty As Func(Of Boolean))
        MyBase.New(Element)
        Me.IsEmpty = IsEmpty
        ' Not hit-testable, so clicks on the hint reach the control underneath.
        IsHitTestVisible = False
        ' The adorner layer belongs to the window, so the hint joins it while the control is shown.
        AddHandler Element.Loaded, Sub() If VisualParent Is Nothing Then AdornerLayer.GetAdornerLayer(Element)?.Add(Me)
        AddHandler Element.Unloaded, Sub() TryCast(VisualParent, AdornerLayer)?.Remove(Me)
    End Sub

    Protected Overrides Sub OnRender(Context As DrawingContext)
        If String.IsNullOrEmpty(Text) OrElse Not IsEmpty() Then Return
        Dim Element = CType(AdornedElement, Control)
        Dim Label As New FormattedText(Text, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight,
                                       New Typeface(Element.FontFamily, Element.FontStyle, Element.FontWeight, Element.FontStretch),
                                       Element.FontSize, Brushes.Gray, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        ' The text starts 4 pixels inside the left padding and is centred vertically: a 30-pixel
        ' control with 16-pixel text draws at y 7.
        Context.DrawText(Label, New Point(Element.Padding.Left + 4, (Element.ActualHeight - Label.Height) / 2))
    End Sub

End Class
