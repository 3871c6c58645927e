''' <summary>
''' 下拉框；未选中任何项时显示 HintText。
''' </summary>
Public Class MyComboBox
    Inherits ComboBox

    Private ReadOnly HintLayer As HintAdorner

    Public Sub New()
        ' The hint condition is passed as a function, so it reads the current SelectedItem rather
        ' than a captured value.
        HintLayer = New HintAdorner(Me, Function() SelectedItem Is Nothing)
    End Sub

    Public Property HintText As String
        Get
            Return HintLayer.Text
        End Get
        Set(value As String)
            HintLayer.Text = value
        End Set
    End Property

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        ' Redrawing after each selection change lets the hint follow SelectedItem.
        HintLayer.InvalidateVisual()
    End Sub

End Class
