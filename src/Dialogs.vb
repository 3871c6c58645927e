Imports Microsoft.Win32

''' <summary>
''' 系统的打开与保存文件对话框。
''' </summary>
Public Class Dialogs

    ''' <summary>
    ''' 选择文件；取消时返回空数组。Filters 的每一项是（不带点的扩展名，说明）。
    ''' </summary>
    Public Shared Function SelectFile(Title As String, Multiple As Boolean, InitialDirectory As String, Filters As (String(), String)()) As String()
        ' The filter entries are joined with "|", so each FilterText pair becomes one choice in
        ' the dialog, in the given order.
        Dim Dialog As New OpenFileDialog With {
            .Title = Title, .Multiselect = Multiple, .InitialDirectory = InitialDirectory,
            .Filter = String.Join("|", Filters.Select(Function(Filter) FilterText(Filter.Item1, Filter.Item2)))
        }
        ' ShowDialog gives a nullable Boolean; only True returns the names. With Multiple False
        ' the array holds one path.
        If Dialog.ShowDialog() Then Return Dialog.FileNames
        Return New String() {}
    End Function

    ''' <summary>
    ''' 选择保存位置；取消时返回 Nothing。Filters 的每一项是（不带点的扩展名，说明）。
    ''' </summary>
    Public Shared Function SaveFile(Title As String, DefaultName As String, InitialDirectory As String, Filters As (String, String)()) As String
        Dim Dialog As New SaveFileDialog With {
            .Title = Title, .FileName = DefaultName, .InitialDirectory = InitialDirectory,
            .Filter = String.Join("|", Filters.Select(Function(Filter) FilterText({Filter.Item1}, Filter.Item2)))
        }
        If Dialog.ShowDialog() Then Return Dialog.FileName
        Return Nothing
    End Function

    ''' <summary>
    ''' 例如（{"litematic", "schem"}, "投影文件"）变为 "投影文件 (*.litematic;*.schem)|*.litematic;*.schem"。
    ''' </summary>
    Private Shared Function FilterText(Extensions As String(), Label As String) As String
        Dim Patterns = String.Join(";", Extensions.Select(Function(Extension) "*." & Extension))
        Return $"{Label} ({Patterns})|{Patterns}"
    End Function

End Class
