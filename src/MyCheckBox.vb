''' <summary>
''' 复选框。勾选状态改变时引发 Change，由玩家点击引起时 user 为 True。
''' </summary>
Public Class MyCheckBox
    Inherits CheckBox

    Public Event Change(sender As Object, user As Boolean)
    ''' <summary>
    ''' This is True only while OnClick runs, so a check change made inside the base click handling
    ''' is reported as a user change. Setting Checked from code reports False.
    ''' </summary>
    Private IsClicking As Boolean = False

    Public Property Text As String
        Get
            Return Content
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property

    Public Shadows Property Checked As Boolean
        Get
            Return IsChecked.Value
        End Get
        Set(value As Boolean)
            IsChecked = value
        End Set
    End Property

    Protected Overrides Sub OnClick()
        IsClicking = True
        MyBase.OnClick()
        IsClicking = False
    End Sub
    Protected Overrides Sub OnChecked(e As RoutedEventArgs)
        MyBase.OnChecked(e)
        ' Both directions raise the same Change event, and handlers read Checked to learn the new
        ' state.
        RaiseEvent Change(Me, IsClicking)
    End Sub
    Protected Overrides Sub OnUnchecked(e As RoutedEventArgs)
        MyBase.OnUnchecked(e)
        RaiseEvent Change(Me, IsClicking)
    End Sub

End Class
