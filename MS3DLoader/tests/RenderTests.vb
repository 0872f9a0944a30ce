Imports System.Drawing
Imports System.IO
Imports Tao.FreeGlut
Imports Tao.OpenGl
Imports Xunit

Public Class RenderTests

	''' <summary>
	''' The only test that makes a GL context: glutInit may run once per process, and the context
	''' is current only on this thread. The view is 80 pixels for -20 to 20, two pixels a unit.
	''' </summary>
	<Fact>
	Public Sub renderDrawsMaterialColoursAndTexels()
		Glut.glutInit()
		Glut.glutInitDisplayMode(Glut.GLUT_RGBA Or Glut.GLUT_DEPTH Or Glut.GLUT_DOUBLE)
		Glut.glutInitWindowSize(80, 80)
		Dim window As Integer = Glut.glutCreateWindow("render test")
		Gl.glMatrixMode(Gl.GL_PROJECTION)
		Gl.glOrtho(-20, 20, -20, 20, -20, 20)
		Gl.glMatrixMode(Gl.GL_MODELVIEW)
		Gl.glEnable(Gl.GL_DEPTH_TEST)
		Gl.glEnable(Gl.GL_LIGHTING)
		Gl.glEnable(Gl.GL_LIGHT0)

		Gl.glClear(Gl.GL_COLOR_BUFFER_BIT Or Gl.GL_DEPTH_BUFFER_BIT)
		Dim unloaded As New Object3D()
		unloaded.render()
		Assert.Equal(New Byte() {0, 0, 0}, pixelAt(60, 56))

		' A quad from (-20,-20) to (0,0) textured with a red and a blue texel side by side, and
		' a triangle around (10,8) with an untextured green material.
		Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
		Directory.CreateDirectory(folder)
		Using b As New Bitmap(2, 1)
			b.SetPixel(0, 0, Color.Red)
			b.SetPixel(1, 0, Color.Blue)
			b.Save(Path.Combine(folder, "tex.bmp"), Imaging.ImageFormat.Bmp)
		End Using
		File.WriteAllLines(Path.Combine(folder, "model.txt"), New String() {
			"Frames: 30", "Frame: 1", "Meshes: 2",
			"""Quad"" 0 0", "4",
			"0 -20 -20 0 0 1 -1", "0 0 -20 0 1 1 -1", "0 0 0 0 1 0 -1", "0 -20 0 0 0 0 -1",
			"1", "0 0 1", "2", "0 0 1 2 0 0 0 1", "0 0 2 3 0 0 0 1",
			"""Triangle"" 0 1", "3", "0 5 5 0 0 0 -1", "0 15 5 0 0 0 -1", "0 10 15 0 0 0 -1",
			"1", "0 0 1", "1", "0 0 1 2 0 0 0 1",
			"Materials: 2",
			"""White""", "0 0 0 1", "1 1 1 1", "0 0 0 1", "0 0 0 1", "0", "1", """./tex.bmp""", """""",
			"""Green""", "0 0 0 1", "0 1 0 1", "0 0 0 1", "0 0 0 1", "0", "1", """""", """"""})
		Dim model As Object3D = MS3DLoader.load3DObject(Path.Combine(folder, "model.txt"))

		Gl.glClear(Gl.GL_COLOR_BUFFER_BIT Or Gl.GL_DEPTH_BUFFER_BIT)
		model.render()
		' The next frame draws with the texture object of the first one instead of making another.
		Dim hTexture As Integer = model.meshes(0).hTexture
		Gl.glClear(Gl.GL_COLOR_BUFFER_BIT Or Gl.GL_DEPTH_BUFFER_BIT)
		model.render()
		Assert.Equal(hTexture, model.meshes(0).hTexture)
		Assert.Equal(New Byte() {0, 255, 0}, pixelAt(60, 56))
		Assert.Equal(New Byte() {255, 0, 0}, pixelAt(10, 20))
		Assert.Equal(New Byte() {0, 0, 255}, pixelAt(30, 20))
		Glut.glutDestroyWindow(window)
	End Sub

	Private Shared Function pixelAt(ByVal x As Integer, ByVal y As Integer) As Byte()
		Dim rgb(2) As Byte
		Gl.glReadPixels(x, y, 1, 1, Gl.GL_RGB, Gl.GL_UNSIGNED_BYTE, rgb)
		Return rgb
	End Function
End Class
