Imports System.Windows.Input

''' <summary>
''' 列表项：标题与一行说明，可作为可点击项或单选项。
''' </summary>
Public Class MyListItem
    Inherits Border

    ''' <summary>
    ''' Clickable items only raise Click. RadioBox items also become checked on click and uncheck
    ''' their radio siblings.
    ''' </summary>
    Public Enum CheckType
        Clickable
        RadioBox
    End Enum

    Public Event Click(sender As Object, e As MouseButtonEventArgs)
    ''' <summary>
    ''' 变为选中时引发。
    ''' </summary>
    Public Event Check(sender As Object, e As ModBase.RouteEventArgs)

    Public Property Type As CheckType = CheckType.Clickable
    ''' <summary>
    ''' 按下时是否略微缩小。
    ''' </summary>
    Public Property IsScaleAnimationEnabled As Boolean = True

    Private ReadOnly LabTitle As New TextBlock With {.FontSize = 14, .TextTrimming = TextTrimming.CharacterEllipsis}
    Private ReadOnly LabInfo As New TextBlock With {.FontSize = 12, .Opacity = 0.6, .Margin = New Thickness(0, 3, 0, 0), .TextTrimming = TextTrimming.CharacterEllipsis}
    ''' <summary>
    ''' A left press on this item sets this, and a release or the mouse leaving clears it, so a
    ''' press that slides out and back in produces no click.
    ''' </summary>
    Private IsPressed As Boolean = False

    Public Sub New()
        Background = Brushes.Transparent
        Padding = New Thickness(12, 0, 12, 0)
        CornerRadius = New CornerRadius(5)
        Cursor = Cursors.Hand
        RenderTransformOrigin = New Point(0.5, 0.5)
        Dim Stack As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
        Stack.Children.Add(LabTitle)
        Stack.Children.Add(LabInfo)
        Child = Stack
    End Sub

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            LabTitle.Text = value
        End Set
    End Property

    Public Property Info As String
        Get
            Return LabInfo.Text
        End Get
        Set(value As String)
            LabInfo.Text = value
        End Set
    End Property

    Private _Checked As Boolean = False
    Public Property Checked As Boolean
        Get
            Return _Checked
        End Get
        Set(value As Boolean)
            ' Returning when the value is unchanged stops the mutual unchecking below from
            ' recursing and keeps Check from firing twice.
            If value = _Checked Then Return
            _Checked = value
            RefreshBackground()
            ' Unchecking only refreshes the background, and Check is raised only on a change to
            ' checked.
            If Not value Then Return
            ' A checked radio item unchecks the other radio items of its panel.
            If Type = CheckType.RadioBox Then
                ' The radio group is every MyListItem among the parent's Children, so radio items
                ' are expected to sit directly in a Panel. Clickable siblings are left alone.
                For Each Item In CType(Parent, Panel).Children.OfType(Of MyListItem)()
                    If Item IsNot Me AndAlso Item.Type = CheckType.RadioBox Then Item.Checked = False
                Next
            End If
            RaiseEvent Check(Me, New ModBase.RouteEventArgs)
        End Set
    End Property

    Private Sub RefreshBackground()
        ' Checked wins over hover, so a selected item keeps its selected brush while under the
        ' mouse.
        If Checked Then
            SetResourceReference(BackgroundProperty, "ColorBrushSelected")
        ElseIf IsMouseOver Then
            SetResourceReference(BackgroundProperty, "ColorBrushHover")
        Else
            Background = Brushes.Transparent
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
        MyBase.OnMouseEnter(e)
        RefreshBackground()
    End Sub
    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        IsPressed = False
        RenderTransform = Nothing
        RefreshBackground()
    End Sub
    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        IsPressed = True
        ' A scale of 0.98 shrinks the item by 2% about its centre, because New sets
        ' RenderTransformOrigin to (0.5, 0.5).
        If IsScaleAnimationEnabled Then RenderTransform = New ScaleTransform(0.98, 0.98)
    End Sub
    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        ' Only a press that started on this item counts as a click.
        If Not IsPressed Then Return
        IsPressed = False
        RenderTransform = Nothing
        ' Click is raised before the radio check, so Click handlers run before Check handlers. An
        ' already-checked RadioBox item raises Click but not Check.
        RaiseEvent Click(Me, e)
        If Type = CheckType.RadioBox Then Checked = True
    End Sub

End Class
