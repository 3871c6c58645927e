''' <summary>
''' 逐帧动画：每个 Aa* 在 Delay 毫秒后的 Time 毫秒内，把 Value 这一相对变化量按缓动分摊到各帧。
''' 一组动画以名称启动，可按名称停止。
''' </summary>
Public Module ModAnimation

    Public Enum AniEasePower
        ''' <summary>
        ''' The value is used directly as the exponent in AniEaseOutFluent.
        ''' </summary>
        Weak = 2
        Middle = 3
    End Enum

    ''' <summary>
    ''' 缓出：进度 t 变为 1 - (1 - t) ^ 幂次，先快后慢。
    ''' </summary>
    Public Class AniEaseOutFluent
        Private ReadOnly Power As AniEasePower
        Public Sub New(Optional Power As AniEasePower = AniEasePower.Middle)
            Me.Power = Power
        End Sub
        Public Function GetValue(Progress As Double) As Double
            ' For example, Middle at t 0.5 gives 1 - 0.5^3 = 0.875. Both powers give 0 at t 0 and
            ' 1 at t 1.
            Return 1 - Math.Pow(1 - Progress, Power)
        End Function
    End Class

    ''' <summary>
    ''' 一个动画。Apply 收到的是本帧的变化量。
    ''' </summary>
    Public Class AniData
        ''' <summary>
        ''' Apply gets a change, not a target value, so several animations on one property add
        ''' together.
        ''' </summary>
        Public Apply As Action(Of Double)
        Public Value As Double
        Public Time As Integer
        Public Delay As Integer
        Public Ease As AniEaseOutFluent
        ''' <summary>
        ''' 已经分摊出去的缓动后进度（0 到 1）。
        ''' </summary>
        Public Done As Double = 0
        Public Finished As Boolean = False
    End Class

    Private Class AniGroup
        Public Anis As List(Of AniData)
        ''' <summary>
        ''' 开始的时刻（Clock 的毫秒数），-1 表示在下一帧开始。
        ''' </summary>
        Public Start As Long
    End Class

    ''' <summary>
    ''' One clock since the module loaded, and every group is timed against it.
    ''' </summary>
    Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
    ''' <summary>
    ''' Keyed by group name. AniTick is attached to Rendering exactly while this holds at least one
    ''' group.
    ''' </summary>
    Private ReadOnly Groups As New Dictionary(Of String, AniGroup)

    Public Function AaOpacity(Obj As UIElement, Value As Double, Optional Time As Integer = 400, Optional Delay As Integer = 0, Optional Ease As AniEaseOutFluent = Nothing) As AniData
        Return AaDouble(Sub(Delta) Obj.Opacity += Delta, Value, Time, Delay, Ease)
    End Function
    ''' <summary>
    ''' 改变 RenderTransform（需为 TranslateTransform）的 Y。
    ''' </summary>
    Public Function AaTranslateY(Obj As UIElement, Value As Double, Optional Time As Integer = 400, Optional Delay As Integer = 0, Optional Ease As AniEaseOutFluent = Nothing) As AniData
        Return AaDouble(Sub(Delta) CType(Obj.RenderTransform, TranslateTransform).Y += Delta, Value, Time, Delay, Ease)
    End Function
    Public Function AaDouble(Lambda As Action(Of Double), Value As Double, Optional Time As Integer = 400, Optional Delay As Integer = 0, Optional Ease As AniEaseOutFluent = Nothing) As AniData
        Return New AniData With {.Apply = Lambda, .Value = Value, .Time = Time, .Delay = Delay, .Ease = Ease}
    End Function
    ''' <summary>
    ''' 在 Delay 毫秒后执行一次代码。
    ''' </summary>
    Public Function AaCode(Code As Action, Optional Delay As Integer = 0) As AniData
        ' With Time 0, progress is 1 on the first frame after Delay, so Code runs once and the
        ' animation finishes.
        Return AaDouble(Sub(Delta) Code(), 1, 0, Delay)
    End Function

    ''' <summary>
    ''' 启动一组动画；同名的组先被停止。
    ''' RefreshTime 为 True 时从下一帧起计时，这样 UI 线程此刻的繁忙不会吃掉动画的开头。
    ''' </summary>
    Public Sub AniStart(Anis As IEnumerable(Of AniData), Optional Name As String = "", Optional RefreshTime As Boolean = False)
        ' An unnamed group gets a unique name, so it never replaces another group.
        If Name = "" Then Name = "Unnamed " & GetUuid()
        ' Checked before the group is added, so the handler is attached only when going from no
        ' groups to one.
        If Groups.Count = 0 Then AddHandler CompositionTarget.Rendering, AddressOf AniTick
        ' Assigning by name replaces a running group of the same name, which stops it.
        Groups(Name) = New AniGroup With {.Anis = Anis.ToList(), .Start = If(RefreshTime, -1, Clock.ElapsedMilliseconds)}
    End Sub

    ''' <summary>
    ''' 停止一组动画，各值停在当前位置。
    ''' </summary>
    Public Sub AniStop(Name As String)
        Groups.Remove(Name)
        ' Detached once the last group is gone, so idle frames do no work. Removing an unknown
        ' name changes nothing.
        If Groups.Count = 0 Then RemoveHandler CompositionTarget.Rendering, AddressOf AniTick
    End Sub

    Private Sub AniTick(sender As Object, e As EventArgs)
        Dim Elapsed = Clock.ElapsedMilliseconds
        ' A copy, because an AaCode may start or stop groups.
        For Each Pair In Groups.ToList()
            Dim Group = Pair.Value
            ' A group started with RefreshTime begins on the first frame that sees it.
            If Group.Start = -1 Then Group.Start = Elapsed
            For Each Ani In Group.Anis
                ' Delay is counted from the group's start, not from the previous animation.
                If Ani.Finished OrElse Elapsed - Group.Start < Ani.Delay Then Continue For
                ' For example, Time 400 and Delay 100 at 300 ms after the start give progress (300
                ' - 100) / 400 = 0.5.
                Dim Progress = If(Ani.Time <= 0, 1, Math.Min(1, (Elapsed - Group.Start - Ani.Delay) / Ani.Time))
                Dim Eased = If(Ani.Ease Is Nothing, Progress, Ani.Ease.GetValue(Progress))
                ' Only the part not yet applied is passed on. With Value 1, going from Done 0.5 to
                ' Eased 0.875 applies 0.375. Because progress 1 eases to 1, the changes add up to
                ' exactly Value.
                Ani.Apply(Ani.Value * (Eased - Ani.Done))
                Ani.Done = Eased
                Ani.Finished = Progress >= 1
            Next
            ' The group is left alone if an AaCode replaced it under the same name.
            If Group.Anis.All(Function(Ani) Ani.Finished) AndAlso Groups.GetValueOrDefault(Pair.Key) Is Group Then AniStop(Pair.Key)
        Next
    End Sub

End Module
