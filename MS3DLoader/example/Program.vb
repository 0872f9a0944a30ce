Imports Tao.FreeGlut
Imports Tao.OpenGl

''' <summary>
''' Opens a window, loads the model named on the command line and draws it until the window
''' is closed.
''' </summary>
Module Program

	Private model As Object3D
	' Kept in a field so the garbage collector does not take the delegate that freeglut calls.
	Private displayCallback As Glut.DisplayCallback = AddressOf display

	Sub Main(ByVal args() As String)
		Glut.glutInit()
		Glut.glutInitDisplayMode(Glut.GLUT_RGBA Or Glut.GLUT_DEPTH Or Glut.GLUT_DOUBLE)
		Glut.glutInitWindowSize(400, 400)
		Glut.glutCreateWindow("MS3DLoader example")

		Gl.glMatrixMode(Gl.GL_PROJECTION)
		Gl.glOrtho(-20, 20, -20, 20, -20, 20)
		Gl.glMatrixMode(Gl.GL_MODELVIEW)
		Gl.glEnable(Gl.GL_DEPTH_TEST)
		Gl.glEnable(Gl.GL_LIGHTING)
		Gl.glEnable(Gl.GL_LIGHT0)

		model = MS3DLoader.load3DObject(args(0))

		Glut.glutDisplayFunc(displayCallback)
		Glut.glutMainLoop()
	End Sub

	Private Sub display()
		Gl.glClear(Gl.GL_COLOR_BUFFER_BIT Or Gl.GL_DEPTH_BUFFER_BIT)
		model.render()
		Glut.glutSwapBuffers()
	End Sub
End Module
