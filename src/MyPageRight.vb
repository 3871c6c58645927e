Imports System.Windows.Navigation

''' <summary>
''' 右侧页面的基类。
''' </summary>
Public Class MyPageRight
    Inherits Page

    ''' <summary>
    ''' 页面放在导航窗口中时是否显示导航栏。WPF 的 Page 只有 ShowsNavigationUI，这里换成 XAML 里写的名字。
    ''' </summary>
    Public Property NavigationUIVisibility As NavigationUIVisibility
        Get
            Return If(ShowsNavigationUI, Navigation.NavigationUIVisibility.Visible, Navigation.NavigationUIVisibility.Hidden)
        End Get
        Set(value As NavigationUIVisibility)
            ShowsNavigationUI = value <> Navigation.NavigationUIVisibility.Hidden
        End Set
    End Property

End Class
