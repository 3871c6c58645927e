' Plain data for one model face, defaulting to no cull face, tint index -1 and shading on.
Imports System.Windows

Public Class SchematicModelFace
    Public Property Vertices As Media.Media3D.Point3D()
    Public Property UV As Point()
    Public Property Texture As String
    Public Property CullFace As String = ""
    Public Property TintIndex As Integer = -1
    Public Property Shade As Boolean = True
End Class
