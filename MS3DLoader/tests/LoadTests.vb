Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Checks that load3DObject turns a MilkShape ASCII text file into meshes and materials, comparing
''' each parsed field with the value written by loadModel.
''' </summary>
Public Class LoadTests

	''' <summary>
	''' xUnit builds a new instance for each test, so each test writes its model into a fresh folder
	''' under the temp path.
	''' </summary>
	Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

	''' <summary>
	''' Writes a model of two meshes and two materials, with comment and blank lines between the
	''' sections, into a folder of its own, and loads it in a culture whose decimal separator is
	''' a dot and whose group separator is a comma.
	''' </summary>
	Private Function loadModel() As Object3D
		Directory.CreateDirectory(folder)
		Dim fileName As String = Path.Combine(folder, "model.txt")
		' A mesh header holds the quoted name, then flags and material index; a vertex line holds
		' flags, x, y, z, u, v and bone index; a triangle line starts with flags and its three
		' vertex indices.
		File.WriteAllLines(fileName, New String() {
			"// MilkShape 3D ASCII", "", "Frames: 30", "Frame: 1", "",
			"Meshes: 2",
			"""Body"" 4 1",
			"2",
			"0 -15.500000 2.250000 0.125000 0.250000 0.750000 -1",
			"1 1.000000 2.000000 3.000000 1.000000 0.000000 3",
			"// normals", "",
			"1",
			"0.000000 0.000000 1.000000",
			"1",
			"0 0 1 1 0 0 0 1",
			"""Empty"" 0 0",
			"0", "0", "0",
			"",
			"Materials: 2",
			"""Skin""",
			"0.200000 0.300000 0.400000 1.000000",
			"0.800000 0.700000 0.600000 0.500000",
			"0.100000 0.000000 0.000000 1.000000",
			"0.000000 0.050000 0.000000 1.000000",
			"12.500000",
			"0.750000",
			"""./my skin.bmp""",
			"""""",
			"""Green""",
			"0 1 0 1", "0 1 0 1", "0 0 0 1", "0 0 0 1", "0", "1",
			"""""", """"""})
		' The culture is restored in Finally, so a failing load still leaves the thread as it was
		' for later tests.
		Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
		Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
		Try
			Return MS3DLoader.load3DObject(fileName)
		Finally
			Thread.CurrentThread.CurrentCulture = culture
		End Try
	End Function

	<Fact>
	Public Sub load3DObjectReadsMeshes()
		Dim model As Object3D = loadModel()

		Assert.True(model.ready)
		Assert.Equal(2, model.meshes.Count)
		Dim body As Mesh = model.meshes(0)
		Assert.Equal("Body", body.name)
		Assert.Equal(4, body.flags)
		Assert.Equal(1, body.materialIndex)
		' Each mesh keeps a reference back to the Object3D that owns it.
		Assert.Same(model, body.obj3D)

		Assert.Equal(2, body.vertrices.Count)
		Dim v As Mesh.Vertex = body.vertrices(0)
		' u and v are the fifth and sixth numbers on the vertex line, 0.25 and 0.75, and the last
		' number, -1, is the bone index.
		Assert.Equal(New Double() {-15.5, 2.25, 0.125, 0.25, 0.75}, New Double() {v.x, v.y, v.z, v.u, v.v})
		Assert.Equal(-1, v.boneIndex)
		Assert.Equal(3, body.vertrices(1).boneIndex)
		' vertricesDv packs x, y, z of each vertex in order, so its first six entries are vertex 0
		' (-15.5, 2.25, 0.125) then vertex 1 (1, 2, 3).
		Assert.Equal(New Double() {-15.5, 2.25, 0.125, 1, 2, 3}, body.vertricesDv.Take(6).ToArray())

		Assert.Equal(New Double() {0, 0, 1}, New Double() {body.normals(0).x, body.normals(0).y, body.normals(0).z})
		Dim t As Mesh.Triangle = body.triangles.Single()
		' From "0 0 1 1 0 0 0 1" the three numbers after the leading flags are 0, 1, 1.
		Assert.Equal(New Integer() {0, 1, 1}, New Integer() {t.v0, t.v1, t.v2})

		Dim empty As Mesh = model.meshes(1)
		Assert.Equal("Empty", empty.name)
		Assert.Empty(empty.vertrices)
		Assert.Empty(empty.triangles)
	End Sub

	<Fact>
	Public Sub load3DObjectReadsMaterials()
		Dim model As Object3D = loadModel()

		Assert.Equal(2, model.materials.Count)
		Dim skin As Material = model.materials(0)
		Assert.Equal("Skin", skin.name)
		' The four colour lines come in the order ambient, diffuse, specular, emissive, each as
		' RGBA, followed by shininess and transparency.
		Assert.Equal(New Double() {0.2, 0.3, 0.4, 1}, New Double() {skin.ambient0, skin.ambient1, skin.ambient2, skin.ambient3})
		Assert.Equal(New Double() {0.8, 0.7, 0.6, 0.5}, New Double() {skin.diffuse0, skin.diffuse1, skin.diffuse2, skin.diffuse3})
		Assert.Equal(New Double() {0.1, 0, 0, 1}, New Double() {skin.specular0, skin.specular1, skin.specular2, skin.specular3})
		Assert.Equal(New Double() {0, 0.05, 0, 1}, New Double() {skin.emissive0, skin.emissive1, skin.emissive2, skin.emissive3})
		Assert.Equal(12.5, skin.shininess)
		Assert.Equal(0.75, skin.transparency)
		' The quoted "./my skin.bmp" loses its quotes and its ./ and is joined to the model's
		' folder, keeping the space.
		Assert.Equal(Path.Combine(folder, "my skin.bmp"), skin.colorMap)
		Assert.Equal("", skin.alphaMap)

		Assert.Equal("Green", model.materials(1).name)
		Assert.Equal("", model.materials(1).colorMap)
	End Sub
End Class
