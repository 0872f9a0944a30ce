''' <summary>
''' Event data naming an Object3D and the Mesh it concerns.
''' </summary>
Public Class RenderEventArgs
    Inherits EventArgs

    Public obj3D As Object3D = Nothing
    Public target As Mesh = Nothing
End Class
