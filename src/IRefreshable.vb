''' <summary>
''' 可以重新读取其内容的页面。
''' </summary>
Public Interface IRefreshable
    Sub Refresh()
End Interface
