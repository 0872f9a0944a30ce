Imports System.IO
Imports TexLoader
Imports Tao.OpenGl

Public Class MS3DLoader

    ''' <summary>
    '''Creates and returns a 3D object.
    ''' </summary>
    '''<param name="fileName">path and file name</param>
    '''<returns>3D object</returns>
    Public Shared Function load3DObject(ByVal fileName As String) As Object3D
        ' If loadMS3DFile throws, the exception propagates and no partly loaded object is
        ' returned.
        Dim obj3D As New Object3D()
        With obj3D
            .loadMS3DFile(fileName)
        End With
        Return obj3D
    End Function
End Class
