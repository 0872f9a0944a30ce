' Holds one mesh's vertices, normals and triangles and draws the mesh with fixed-function OpenGL.
' The lists are filled from outside. createVertricesList then flattens the positions into
' vertricesDv, which render gives to the GL vertex array, so it must run before render and again
' after the vertices change. render takes its material from obj3D.materials through materialIndex
' and sets the front-face colors. It loads and uploads the color map when one is named, then draws
' each triangle by vertex index with a face normal from calculateNormal. The texture object in
' hTexture is kept across render calls.
Imports System.Collections.Generic
Imports Tao.OpenGl
Imports TexLoader

Public Class Mesh

    ''' <summary>
    ''' One vertex. Its x, y and z are placed in the vertex array, and render sends its u and v as
    ''' texture coordinates. boneIndex starts at -1.
    ''' </summary>
    Public Class Vertex
        'SByte:
        Public flags As Integer = 0

        'Single:
        Public x As Double = Nothing
        Public y As Double = Nothing
        Public z As Double = Nothing
        Public u As Double = Nothing
        Public v As Double = Nothing

        'SByte:
        Public boneIndex As Integer = -1
    End Class

    Public Class Normal

        'Single:
        Public x As Double = Nothing
        Public y As Double = Nothing
        Public z As Double = Nothing
    End Class

    ''' <summary>
    ''' One triangle. Its v0, v1 and v2 are indexes into vertrices. render and calculateNormal read
    ''' only these three fields.
    ''' </summary>
    Public Class Triangle

        'Word (unsigned):
        Public flags As Integer = Nothing

        'Word[3]:
        Public v0 As Integer = Nothing
        Public v1 As Integer = Nothing
        Public v2 As Integer = Nothing
        Public n0 As Integer = Nothing
        Public n1 As Integer = Nothing
        Public n2 As Integer = Nothing

        'Byte:
        Public smoothgrp As Integer = Nothing
    End Class

    'ASCIIZ:
    Public name As String = ""

    'Byte:
    Public flags As Integer = Nothing
    ''' <summary>
    ''' Index into obj3D.materials, read by render. A value outside that list makes render throw
    ''' before anything is drawn.
    ''' </summary>
    Public materialIndex As Integer = Nothing

    Public vertrices As New List(Of Vertex)
    Public normals As New List(Of Normal)
    Public triangles As New List(Of Triangle)

    Public vertricesDv() As Double
    Public normalsDv() As Double
    Public trianglesIv() As Integer

    'Object3D:
    Public obj3D As Object3D = Nothing

    'Texture:
    Public hTexture As Integer
    Public texture(,,) As Byte = Nothing
    Public alphaMap(,,) As Byte = Nothing

    Public Sub render()

        'Enable drawing functions.
        Gl.glEnableClientState(Gl.GL_VERTEX_ARRAY)

        ' glArrayElement(k) later reads elements 3k to 3k+2 of this array, so vertricesDv must
        ' already match vertrices.
        Gl.glVertexPointer(3, Gl.GL_DOUBLE, 0, vertricesDv)


        'Apply colors
        Dim mtrl As Material = obj3D.materials(materialIndex)
        Dim ambient() As Single = New Single() {CSng(mtrl.ambient0), CSng(mtrl.ambient1), CSng(mtrl.ambient2), CSng(mtrl.ambient3)}
        Dim diffuse() As Single = New Single() {CSng(mtrl.diffuse0), CSng(mtrl.diffuse1), CSng(mtrl.diffuse2), CSng(mtrl.diffuse3)}
        Dim specular() As Single = New Single() {CSng(mtrl.specular0), CSng(mtrl.specular1), CSng(mtrl.specular2), CSng(mtrl.specular3)}
        Dim emissive() As Single = New Single() {CSng(mtrl.emissive0), CSng(mtrl.emissive1), CSng(mtrl.emissive2), CSng(mtrl.emissive3)}
        Dim shininess() As Single = New Single() {CSng(mtrl.shininess)}

        'Apply texture
        If (mtrl.colorMap IsNot Nothing) AndAlso (mtrl.colorMap.Length > 0) Then
            texture = Utility.loadTexture(mtrl.colorMap)
        Else
            texture = Nothing
        End If

        ' Only front faces get these values, so back faces keep whatever material state was set
        ' before.
        Gl.glMaterialfv(Gl.GL_FRONT, Gl.GL_AMBIENT, ambient)
        Gl.glMaterialfv(Gl.GL_FRONT, Gl.GL_DIFFUSE, diffuse)
        Gl.glMaterialfv(Gl.GL_FRONT, Gl.GL_SPECULAR, specular)
        Gl.glMaterialfv(Gl.GL_FRONT, Gl.GL_EMISSION, emissive)
        Gl.glMaterialfv(Gl.GL_FRONT, Gl.GL_SHININESS, shininess)


        If texture IsNot Nothing Then
            ' The texture object is made on the first call and refilled on later ones, so
            ' repeated frames do not add texture objects.
            If hTexture = 0 Then Gl.glGenTextures(1, hTexture)
            Gl.glBindTexture(Gl.GL_TEXTURE_2D, hTexture)

            Gl.glTexParameteri(Gl.GL_TEXTURE_2D, Gl.GL_TEXTURE_WRAP_S, Gl.GL_REPEAT)
            Gl.glTexParameteri(Gl.GL_TEXTURE_2D, Gl.GL_TEXTURE_WRAP_T, Gl.GL_REPEAT)
            Gl.glTexParameteri(Gl.GL_TEXTURE_2D, Gl.GL_TEXTURE_MAG_FILTER, Gl.GL_NEAREST)
            Gl.glTexParameteri(Gl.GL_TEXTURE_2D, Gl.GL_TEXTURE_MIN_FILTER, Gl.GL_NEAREST)

            ' The width comes from dimension 1 and the height from dimension 0, so the array is
            ' laid out as texture(row, column, channel).
            Gl.glTexImage2D(Gl.GL_TEXTURE_2D, 0, Gl.GL_RGBA, texture.GetLength(1), texture.GetLength(0), _
                            0, Gl.GL_RGBA, Gl.GL_UNSIGNED_BYTE, texture)
            Gl.glEnable(Gl.GL_TEXTURE_2D)
            Gl.glTexEnvf(Gl.GL_TEXTURE_ENV, Gl.GL_TEXTURE_ENV_MODE, Gl.GL_MODULATE)
            Gl.glBindTexture(Gl.GL_TEXTURE_2D, hTexture)
        End If

        For Each tria As Triangle In Me.triangles 'Loop for all triangles
            Gl.glBegin(Gl.GL_TRIANGLES)
            ' The normal is set before each glArrayElement because a vertex takes the current
            ' normal. All three calls use the same three points, so the triangle is shaded flat,
            ' and the stored normals are not used here.
            calculateNormal(tria.v0, tria.v1, tria.v2)
            ' The texture coordinate must also come before glArrayElement, because the vertex
            ' takes the current coordinate.
            If texture IsNot Nothing Then
                Gl.glTexCoord2d(vertrices(tria.v0).u, vertrices(tria.v0).v)
            End If
            Gl.glArrayElement(tria.v0)

            calculateNormal(tria.v0, tria.v1, tria.v2)
            If texture IsNot Nothing Then
                Gl.glTexCoord2d(vertrices(tria.v1).u, vertrices(tria.v1).v)
            End If
            Gl.glArrayElement(tria.v1)

            calculateNormal(tria.v0, tria.v1, tria.v2)
            If texture IsNot Nothing Then
                Gl.glTexCoord2d(vertrices(tria.v2).u, vertrices(tria.v2).v)
            End If
            Gl.glArrayElement(tria.v2)

            Gl.glEnd()
        Next

        ' Texturing is turned off again so that later untextured drawing is not affected.
        If texture IsNot Nothing Then
            Gl.glDisable(Gl.GL_TEXTURE_2D)
        End If

        Gl.glDisableClientState(Gl.GL_VERTEX_ARRAY)

    End Sub

    ''' <summary>
    ''' Takes the cross product of the edges v1-v0 and v2-v0, scales it to unit length and sends it
    ''' with glNormal3d. For example, (0,0,0), (1,0,0) and (0,1,0) give (0,0,1). If the points are
    ''' collinear, d is 0 and the components become NaN.
    ''' </summary>
    Public Sub calculateNormal(ByVal vidx0 As Integer, ByVal vidx1 As Integer, ByVal vidx2 As Integer)
        Dim v0 As Vertex = vertrices(vidx0)
        Dim v1 As Vertex = vertrices(vidx1)
        Dim v2 As Vertex = vertrices(vidx2)

        Dim Pa1 As Double = v1.x - v0.x
        Dim Pa2 As Double = v1.y - v0.y
        Dim Pa3 As Double = v1.z - v0.z

        Dim Pb1 As Double = v2.x - v0.x
        Dim Pb2 As Double = v2.y - v0.y
        Dim Pb3 As Double = v2.z - v0.z

        'Cross product Pa^Pb
        Dim Pn1 As Double = Pa2 * Pb3 - Pa3 * Pb2
        Dim Pn2 As Double = Pa3 * Pb1 - Pa1 * Pb3
        Dim Pn3 As Double = Pa1 * Pb2 - Pa2 * Pb1

        'Normalize
        Dim d As Double = Math.Sqrt(Pn1 * Pn1 + Pn2 * Pn2 + Pn3 * Pn3)
        Pn1 /= d
        Pn2 /= d
        Pn3 /= d

        Gl.glNormal3d(Pn1, Pn2, Pn3)
    End Sub

    ''' <summary>
    ''' Must run after vertrices is filled, since render points the GL vertex array at the result.
    ''' </summary>
    Public Sub createVertricesList()

        'Create an array from vertrice vector:
        ' The bound is the last index, so the array has Count*3+1 elements: two vertices give
        ' seven, with indexes 0 to 5 filled and the last left 0.
        vertricesDv = New Double(vertrices.Count * 3) {}

        ' i moves three places per vertex, so vertex k lands at indexes 3k to 3k+2.
        Dim i As Integer = 0
        For Each vrt As Vertex In vertrices
            vertricesDv(i + 0) = vrt.x
            vertricesDv(i + 1) = vrt.y
            vertricesDv(i + 2) = vrt.z
            i += 3
        Next
    End Sub

    Public Sub createNormalsList()

        'Create an array from normals vector:
        ' Same sizing as vertricesDv: Count*3+1 elements, the last left 0.
        normalsDv = New Double(normals.Count * 3) {}

        Dim i As Integer = 0
        For Each nrm As Normal In normals
            normalsDv(i + 0) = nrm.x
            normalsDv(i + 1) = nrm.y
            normalsDv(i + 2) = nrm.z
            i += 3
        Next
    End Sub

    ''' <summary>
    ''' Stores each triangle's v0, v1 and v2 in sequence, so triangle k takes indexes 3k to 3k+2.
    ''' </summary>
    Public Sub createTrianglesList()

        'Create an array from triangle vector:
        ' Same sizing: Count*3+1 elements, three vertex indexes per triangle, the last left 0.
        trianglesIv = New Integer(triangles.Count * 3) {}

        Dim i As Integer = 0
        For Each tria As Triangle In triangles
            trianglesIv(i + 0) = tria.v0
            trianglesIv(i + 1) = tria.v1
            trianglesIv(i + 2) = tria.v2
            i += 3
        Next
    End Sub

End Class
