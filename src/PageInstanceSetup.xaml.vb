''' <summary>
''' 实例设置：游戏内存与版本隔离。
''' </summary>
Public Class PageInstanceSetup
    Implements IRefreshable

    ''' <summary>
    ''' This is True while Refresh fills the controls, so the change handlers do not save the values
    ''' being loaded.
    ''' </summary>
    Private Loading As Boolean

    ''' <summary>
    ''' 实例设置的游戏内存（GiB）。
    ''' </summary>
    Public Shared Function GetRam(Instance As McInstance) As Double
        Return Setup.Get("VersionRam", Version:=Instance)
    End Function

    Private Sub PageLoaded() Handles Me.Loaded
        Refresh()
    End Sub

    Public Sub Refresh() Implements IRefreshable.Refresh
        Dim Instance = PageInstanceLeft.Instance
        If Instance Is Nothing Then Return
        Loading = True
        SliderRam.Value = GetRam(Instance)
        CheckIndie.Checked = Setup.Get("VersionArgumentIndieV2", Version:=Instance)
        ' The label uses the slider's value after assignment, so it shows the value the slider
        ' accepted, printed as for example 4 or 4.5.
        LabRam.Text = $"为 {Instance.Name} 分配 {SliderRam.Value:0.#} GiB 内存"
        Loading = False
    End Sub

    Private Sub SliderRam_ValueChanged() Handles SliderRam.ValueChanged
        ' Only changes made after load, outside Refresh and with an instance selected, are saved
        ' to that instance's setting.
        If Loading OrElse Not IsLoaded OrElse PageInstanceLeft.Instance Is Nothing Then Return
        Setup.Set("VersionRam", SliderRam.Value, Version:=PageInstanceLeft.Instance)
        LabRam.Text = $"为 {PageInstanceLeft.Instance.Name} 分配 {SliderRam.Value:0.#} GiB 内存"
    End Sub

    Private Sub CheckIndie_Change(sender As Object, user As Boolean) Handles CheckIndie.Change
        If Loading OrElse Not IsLoaded OrElse PageInstanceLeft.Instance Is Nothing Then Return
        Setup.Set("VersionArgumentIndieV2", CheckIndie.Checked, Version:=PageInstanceLeft.Instance)
    End Sub

End Class
