''' <summary>
''' 输入框；为空时显示 Hint。
''' </summary>
Public Class MyTextBox
    Inherits TextBox

    Private ReadOnly HintLayer As HintAdorner

    Public Sub New()
        ' Only an exactly empty Text counts, so whitespace hides the hint.
        HintLayer = New HintAdorner(Me, Function() Text = "")
    End Sub

    Public Property Hint As String
        Get
            Return HintLayer.Text
        End Get
        Set(value As String)
            HintLayer.Text = value
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        ' Redrawing on every text change lets the hint follow typing.
        HintLayer.InvalidateVisual()
    End Sub

End Class
