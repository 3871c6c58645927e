''' <summary>
''' 投影材质资产索引使用的名称键与资源路径来源。
''' </summary>
Public Class SchematicNameAssetSource
    ''' <summary>
    ''' These are plain settable properties without validation; each stays Nothing until assigned.
    ''' </summary>
    Public Property AssetsRoot As String
    Public Property IndexId As String
    Public Property IndexSha1 As String
End Class
