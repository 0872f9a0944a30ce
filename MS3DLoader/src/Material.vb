''' <summary>
''' Holds one material's settings as public fields: four components each of ambient, diffuse,
''' specular and emissive color, a shininess, a transparency, and colorMap and alphaMap paths.
''' Mesh.render picks a material by index and sends the colors to OpenGL.
''' </summary>
Public Class Material

    Public name As String = ""
    Public ambient0 As Double = Nothing
    Public ambient1 As Double = Nothing
    Public ambient2 As Double = Nothing
    Public ambient3 As Double = Nothing
    Public diffuse0 As Double = Nothing
    Public diffuse1 As Double = Nothing
    Public diffuse2 As Double = Nothing
    Public diffuse3 As Double = Nothing
    Public specular0 As Double = Nothing
    Public specular1 As Double = Nothing
    Public specular2 As Double = Nothing
    Public specular3 As Double = Nothing
    Public emissive0 As Double = Nothing
    Public emissive1 As Double = Nothing
    Public emissive2 As Double = Nothing
    Public emissive3 As Double = Nothing
    Public shininess As Double = Nothing
    Public transparency As Double = Nothing
    Public colorMap As String = ""
    Public alphaMap As String = ""

End Class
