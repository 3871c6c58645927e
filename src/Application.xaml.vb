''' <summary>
''' 程序本身；主题资源写在 Application.xaml 中。
''' </summary>
Class Application
End Class
