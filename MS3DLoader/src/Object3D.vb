' Loads a line-based text model file into lists of meshes and materials, then renders the meshes.
' loadMS3DFile reads the file one line at a time, skips comment and blank lines, and uses a
' LOAD_STATE value to choose which private parser handles each remaining line. The parsers fill
' the mesh or material under construction (meshWorking, materialWorking), and counts read earlier
' decide when each section ends. Each finished object is appended to the public lists. Texture
' paths are resolved against the loaded file's directory, and render draws nothing until loading
' has finished and ready is set.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text 
Imports System.IO
Public Class Object3D
	''' <summary>
	''' Marks where the reader is in the expected file layout; each handled line may move it
	''' forward, and it never moves back during a load.
	''' </summary>
	Private loadState As LOAD_STATE
	''' <summary>
	''' Set from the "Frames:" and "Frame:" header lines, with a default of 1; nothing else in this
	''' class reads them.
	''' </summary>
	Protected totalFrames As Integer
	Protected currentFrame As Integer
	''' <summary>
	''' The mesh count declared in the header; it decides whether any mesh sections are read and
	''' when to move on to materials.
	''' </summary>
	Protected meshesCount As Integer
	Protected materialsCount As Integer
	''' <summary>
	''' These per-section counts are overwritten for every mesh, so they only hold the values of the
	''' mesh being read.
	''' </summary>
	Protected vertricesCount As Integer
	Protected normalsCount As Integer
	Protected trianglesCount As Integer
	Public meshes As List(Of Mesh)
	Public materials As List(Of Material)
	''' <summary>
	''' actualMesh counts the mesh names read so far. The vertex, normal, triangle and material
	''' counters are 1-based positions of the next expected line, so a section ends once a counter
	''' passes its count.
	''' </summary>
	Protected actualMesh As Integer
	Protected actualVertex As Integer
	Protected actualNormal As Integer
	Protected actualTriangle As Integer
	Protected actualMaterial As Integer
	''' <summary>
	''' These hold the object being built; the parsers write into them, and they are set back to
	''' Nothing once the object has been added to its list.
	''' </summary>
	Protected meshWorking As Mesh
	Protected materialWorking As Material
	Public ready As Boolean
	Public prefixPath As String
	
	''' <summary>
	''' Values follow the order of sections in the file. IGNORE swallows every line after the last
	''' material.
	''' </summary>
	Private Enum LOAD_STATE
		FILE_HEADER
		MESH_NAME
		VERTRICES_COUNT
		VERTRICES
		NORMALS_COUNT
		NORMALS
		TRIANGLES_COUNT
		TRIANGLES
		MATERIALS_COUNT
		MATERIAL_NAME
		MATERIAL_AMBIENT
		MATERIAL_DIFFUSE
		MATERIAL_SPECULAR
		MATERIAL_EMISSIVE
		MATERIAL_SHININESS
		MATERIAL_TRANSPARENCY
		MATERIAL_COLORMAP
		MATERIAL_ALPHAMAP
		IGNORE
	End Enum
	
	Public Sub New()
		loadState = LOAD_STATE.FILE_HEADER
		totalFrames = 1
		currentFrame = 1
		meshesCount = 0
		materialsCount = 0
		vertricesCount = 0
		normalsCount = 0
		trianglesCount = 0
		meshes = New List(Of Mesh)
		materials = New List(Of Material)
		actualMesh = 0
		actualVertex = 0
		actualNormal = 0
		actualTriangle = 0
		actualMaterial = 0
		meshWorking = Nothing
		materialWorking = Nothing
		ready = false
		prefixPath = ""
	End Sub
	
	''' <summary>
	''' Draws nothing until a load has completed; after that it renders each mesh in the order it
	''' was added.
	''' </summary>
	Public Overridable Sub render()
		If ready = false Then
		Else
			For Each m As Mesh In meshes
				m.render()
			Next
		End If
	End Sub
	
	Public Sub loadMS3DFile(ByVal fileName As String) 
		Dim fs As FileStream = Nothing
		Dim sr As StreamReader = Nothing
		Dim str As string
		' GetDirectoryName can return Nothing, so If(...) keeps prefixPath a string; for a bare
		' file name it is empty and texture paths stay as written.
		prefixPath = If(Path.GetDirectoryName(fileName), "")
		Try
			fs = New System.IO.FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
			sr = New StreamReader(fs, System.Text.Encoding.Default)
			' Only the state and the mesh counter are reset here. The lists keep earlier
			' contents, so a second load on the same object appends to them.
			loadState = LOAD_STATE.FILE_HEADER
			actualMesh = 0
			Do While sr.EndOfStream = false
				str = sr.ReadLine()
				' Comment and blank lines are skipped in every state, so they never count against
				' a section's size.
				If str.Trim.StartsWith("//") = True Then
				ElseIf str.Trim.Length = 0 Then
				Else
					' The line is trimmed before dispatch, so the quoted-name parsers can rely on
					' the quote being the first and last character.
					str = str.Trim
					Select Case loadState
						' Every header line passes through the header parser until the "Meshes:"
						' line. With "Meshes: 0" the reader goes straight to the material count.
						Case LOAD_STATE.FILE_HEADER
							loadMS3DObjectHeader(str)
							If str.StartsWith("Meshes:") = True Then
								If meshesCount > 0 Then
									loadState = LOAD_STATE.MESH_NAME
								Else
									loadState = LOAD_STATE.MATERIALS_COUNT
								End If
							End If
						Case LOAD_STATE.MESH_NAME
							meshWorking = New Mesh()
							meshWorking.obj3D = Me
							loadMS3DObjectMeshName(str)
							actualMesh += 1
							' Entered only while a declared mesh is still to come, so a name
							' line is always followed by its vertex count.
							loadState = LOAD_STATE.VERTRICES_COUNT
						' With a count of 0, actualVertex is 1, which is greater than 0, so the
						' vertex lines are skipped and the next line is read as the normal count.
						Case LOAD_STATE.VERTRICES_COUNT
							loadMS3DObjectVertricesCount(str)
							actualVertex = 1
							If actualVertex <= vertricesCount Then
								loadState = LOAD_STATE.VERTRICES
							Else
								loadState = LOAD_STATE.NORMALS_COUNT
							End If
							
						' With a count of 3, lines are handled at actualVertex 1, 2 and 3; after
						' the third it becomes 4, which is greater than 3, and the section ends.
						Case LOAD_STATE.VERTRICES
							loadMS3DObjectVertrices(str)
							actualVertex += 1
							If actualVertex > vertricesCount Then
								loadState = LOAD_STATE.NORMALS_COUNT
							End If
							
						Case LOAD_STATE.NORMALS_COUNT
							loadMS3DObjectNormalsCount(str)
							actualNormal = 1
							If actualNormal <= normalsCount Then
								loadState = LOAD_STATE.NORMALS
							Else
								loadState = LOAD_STATE.TRIANGLES_COUNT
							End If
							
						Case LOAD_STATE.NORMALS
							loadMS3DObjectNormals(str)
							actualNormal += 1
							If actualNormal > normalsCount Then
								loadState = LOAD_STATE.TRIANGLES_COUNT
								actualTriangle = 0
							End If
							
						' A mesh with no triangles has to be finished here, because no triangle
						' line will arrive to reach the finishing code in the TRIANGLES case.
						Case LOAD_STATE.TRIANGLES_COUNT
							loadMS3DObjectTrianglesCount(str)
							actualTriangle = 1
							If actualTriangle <= trianglesCount Then
								loadState = LOAD_STATE.TRIANGLES
							Else
								' Runs the three create calls only after all of the mesh's lines
								' are stored; the same sequence is repeated in the TRIANGLES case,
								' and the two copies must be kept in step.
								If meshWorking Is Nothing = false Then
									meshWorking.obj3D = Me
									meshWorking.createVertricesList()
									meshWorking.createNormalsList()
									meshWorking.createTrianglesList()
									meshes.Add(meshWorking)
									meshWorking = Nothing
								End If
								' actualMesh was increased when the name was read. With
								' meshesCount 2, it is 1 after the first mesh, so another name
								' follows; after the second mesh it is 2, and materials follow.
								If actualMesh < meshesCount Then
									loadState = LOAD_STATE.MESH_NAME
								Else
									loadState = LOAD_STATE.MATERIALS_COUNT
								End If
							End If
							
						Case LOAD_STATE.TRIANGLES
							loadMS3DObjectTriangles(str)
							actualTriangle += 1
							If actualTriangle > trianglesCount Then
								If meshWorking Is Nothing = false Then
									meshWorking.obj3D = Me
									meshWorking.createVertricesList()
									meshWorking.createNormalsList()
									meshWorking.createTrianglesList()
									meshes.Add(meshWorking)
									meshWorking = Nothing
								End If
								If actualMesh < meshesCount Then
									loadState = LOAD_STATE.MESH_NAME
								Else
									loadState = LOAD_STATE.MATERIALS_COUNT
								End If
							End If
							
						' With a material count of 0, the reader goes to IGNORE and the rest of
						' the file is skipped.
						Case LOAD_STATE.MATERIALS_COUNT
							loadMS3DObjectMaterialsCount(str)
							actualMaterial = 1
							If actualMaterial <= materialsCount Then
								loadState = LOAD_STATE.MATERIAL_NAME
							Else
								loadState = LOAD_STATE.IGNORE
							End If
							
						' Each material takes exactly nine lines in fixed order: name, ambient,
						' diffuse, specular, emissive, shininess, transparency, color map and
						' alpha map.
						Case LOAD_STATE.MATERIAL_NAME
							materialWorking = New Material()
							loadMS3DObjectMaterialName(str)
							loadState = LOAD_STATE.MATERIAL_AMBIENT
							
						Case LOAD_STATE.MATERIAL_AMBIENT
							loadMS3DObjectMaterialAmbient(str)
							loadState = LOAD_STATE.MATERIAL_DIFFUSE
							
						Case LOAD_STATE.MATERIAL_DIFFUSE
							loadMS3DObjectMaterialDiffuse(str)
							loadState = LOAD_STATE.MATERIAL_SPECULAR
							
						Case LOAD_STATE.MATERIAL_SPECULAR
							loadMS3DObjectMaterialSpecular(str)
							loadState = LOAD_STATE.MATERIAL_EMISSIVE
							
						Case LOAD_STATE.MATERIAL_EMISSIVE
							loadMS3DObjectMaterialEmissive(str)
							loadState = LOAD_STATE.MATERIAL_SHININESS
							
						Case LOAD_STATE.MATERIAL_SHININESS
							loadMS3DObjectMaterialShininess(str)
							loadState = LOAD_STATE.MATERIAL_TRANSPARENCY
							
						Case LOAD_STATE.MATERIAL_TRANSPARENCY
							loadMS3DObjectMaterialTransparency(str)
							loadState = LOAD_STATE.MATERIAL_COLORMAP
							
						Case LOAD_STATE.MATERIAL_COLORMAP
							loadMS3DObjectMaterialColorMap(str)
							loadState = LOAD_STATE.MATERIAL_ALPHAMAP
							
						' A material is added only after its alpha map line, so a file that ends
						' partway through a material drops it.
						Case LOAD_STATE.MATERIAL_ALPHAMAP
							loadMS3DObjectMaterialAlphaMap(str)
							actualMaterial += 1
							materials.Add(materialWorking)
							materialWorking = Nothing
							If actualMaterial <= materialsCount Then
								loadState = LOAD_STATE.MATERIAL_NAME
							Else
								loadState = LOAD_STATE.IGNORE
							End If
							
						Case Else
					End Select
				End If
			Loop
		Catch ex As Exception
			' Any exception, such as a missing file, a non-numeric field or a line with too few
			' fields, is shown in a message box and not raised, so the caller gets no exception.
			MsgBox(ex.ToString)
		Finally
			' Closing is wrapped separately so that a failure while closing cannot escape from the
			' Finally block.
			Try
				If sr Is Nothing = false Then sr.Close()
				If fs Is Nothing = false Then fs.Close()
			Catch ex As Exception
			End Try
			sr = Nothing
			fs = Nothing
		End Try
		
		' Set even after a failed read, so render then draws whatever meshes were completed before
		' the error.
		ready = true
	End Sub


	''' <summary>
	''' Lines with other prefixes are ignored. A non-numeric value makes Integer.Parse throw, which
	''' ends the whole load through the caller's Catch.
	''' </summary>
	Private Sub loadMS3DObjectHeader(ByVal str As String) 
		If str.StartsWith("Frames:") = True Then
			totalFrames = Integer.Parse(str.Substring("Frames:".Length).Trim)
		ElseIf str.StartsWith("Frame:") = True Then
			currentFrame = Integer.Parse(str.Substring("Frame:".Length).Trim)
		ElseIf str.StartsWith("Meshes:") = True Then
			meshesCount = Integer.Parse(str.Substring("Meshes:".Length).Trim)
		End If
	End Sub

	
	Private Sub loadMS3DObjectMeshName(ByVal str As String) 
		' The fields are split after the closing quote, so the name may hold spaces.
		Dim nameEnd As Integer = str.LastIndexOf(""""c)
		' The split is on spaces only. For "Body" 0 2, nameEnd is 5, and the tail " 0 2" splits
		' into "0" and "2".
		Dim data() As String = str.Substring(nameEnd + 1).Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		
		With meshWorking
			' The name is quoted and the quotes are cut off: "Body" 0 2 gives name Body, flags
			' 0, material index 2.
			.name = str.Substring(1, nameEnd - 1)
			.flags = Integer.Parse(data(0))
			.materialIndex = Integer.Parse(data(1))
		End With
	End Sub

	''' <summary>
	''' The count line holds a bare integer with no label, unlike the mesh and material count lines.
	''' </summary>
	Private Sub loadMS3DObjectVertricesCount(ByVal str As String) 
		vertricesCount = Integer.Parse(str)
	End Sub

	''' <summary>
	''' A vertex line needs at least seven fields: flags, x, y, z, u, v and a bone index. Extra
	''' fields are ignored, and fewer fields throw an index error.
	''' </summary>
	Private Sub loadMS3DObjectVertrices(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		Dim v As Mesh.Vertex = New Mesh.Vertex()
		With v
			.flags = Integer.Parse(data(0))
			' The file writes numbers with a dot, so they are parsed with the invariant culture
			' and read as written whatever the current culture is.
			.x = Double.Parse(data(1), CultureInfo.InvariantCulture)
			.y = Double.Parse(data(2), CultureInfo.InvariantCulture)
			.z = Double.Parse(data(3), CultureInfo.InvariantCulture)
			.u = Double.Parse(data(4), CultureInfo.InvariantCulture)
			.v = Double.Parse(data(5), CultureInfo.InvariantCulture)
			.boneIndex = Integer.Parse(data(6))
		End With		
		meshWorking.vertrices.Add(v)
	End Sub

	Private Sub loadMS3DObjectNormalsCount(ByVal str As String) 
		normalsCount = Integer.Parse(str)
	End Sub

	''' <summary>
	''' A normal line needs three numbers; any further fields are ignored.
	''' </summary>
	Private Sub loadMS3DObjectNormals(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		Dim n As Mesh.Normal = New Mesh.Normal()
		With n
			.x = Double.Parse(data(0), CultureInfo.InvariantCulture)
			.y = Double.Parse(data(1), CultureInfo.InvariantCulture)
			.z = Double.Parse(data(2), CultureInfo.InvariantCulture)
		End With		
		meshWorking.normals.Add(n)
	End Sub


	Private Sub loadMS3DObjectTrianglesCount(ByVal str As String) 
		trianglesCount = Integer.Parse(str)
	End Sub

	''' <summary>
	''' Vertex and normal indices are parsed as Double and converted with CInt, so "2.0" is
	''' accepted, and CInt rounds halves to even, so 2.5 becomes 2.
	''' </summary>
	Private Sub loadMS3DObjectTriangles(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		Dim t As Mesh.Triangle = New Mesh.Triangle()
		
		With t
			.flags = Integer.Parse(data(0))
			.v0 = CInt(Double.Parse(data(1), CultureInfo.InvariantCulture))
			.v1 = CInt(Double.Parse(data(2), CultureInfo.InvariantCulture))
			.v2 = CInt(Double.Parse(data(3), CultureInfo.InvariantCulture))
			.n0 = CInt(Double.Parse(data(4), CultureInfo.InvariantCulture))
			.n1 = CInt(Double.Parse(data(5), CultureInfo.InvariantCulture))
			.n2 = CInt(Double.Parse(data(6), CultureInfo.InvariantCulture))
			.smoothgrp = Integer.Parse(data(7))
		End With

		meshWorking.triangles.Add(t)
	End Sub
	
	''' <summary>
	''' The Substring skips as many characters as "Materials:" has without checking the label, so
	''' "Materials: 3" gives 3.
	''' </summary>
	Private Sub loadMS3DObjectMaterialsCount(ByVal str As String) 
		materialsCount = Integer.Parse(str.Substring("Materials:".Length).Trim)
	End Sub


	''' <summary>
	''' Removes the first and last characters, so "Wood" with its quotes gives Wood; a one-character
	''' line throws, because the length passed would be -1.
	''' </summary>
	Private Sub loadMS3DObjectMaterialName(ByVal str As String) 
	
		With materialWorking
			.name = str.Substring(1, str.Length -2)
		End With
	End Sub
	
	''' <summary>
	''' Reads the first four numbers into ambient0 to ambient3; the diffuse, specular and emissive
	''' readers below follow the same pattern.
	''' </summary>
	Private Sub loadMS3DObjectMaterialAmbient(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
	
		With materialWorking
			.ambient0 = Double.Parse(data(0), CultureInfo.InvariantCulture) 
			.ambient1 = Double.Parse(data(1), CultureInfo.InvariantCulture) 
			.ambient2 = Double.Parse(data(2), CultureInfo.InvariantCulture) 
			.ambient3 = Double.Parse(data(3), CultureInfo.InvariantCulture) 
		End With
	End Sub

	Private Sub loadMS3DObjectMaterialDiffuse(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		With materialWorking
			.diffuse0 = Double.Parse(data(0), CultureInfo.InvariantCulture) 
			.diffuse1 = Double.Parse(data(1), CultureInfo.InvariantCulture) 
			.diffuse2 = Double.Parse(data(2), CultureInfo.InvariantCulture) 
			.diffuse3 = Double.Parse(data(3), CultureInfo.InvariantCulture) 
		End With
	End Sub
	
	Private Sub loadMS3DObjectMaterialSpecular(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		With materialWorking
			.specular0 = Double.Parse(data(0), CultureInfo.InvariantCulture) 
			.specular1 = Double.Parse(data(1), CultureInfo.InvariantCulture) 
			.specular2 = Double.Parse(data(2), CultureInfo.InvariantCulture) 
			.specular3 = Double.Parse(data(3), CultureInfo.InvariantCulture) 
		End With
	End Sub
	
	Private Sub loadMS3DObjectMaterialEmissive(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		With materialWorking
			.emissive0 = Double.Parse(data(0), CultureInfo.InvariantCulture) 
			.emissive1 = Double.Parse(data(1), CultureInfo.InvariantCulture) 
			.emissive2 = Double.Parse(data(2), CultureInfo.InvariantCulture) 
			.emissive3 = Double.Parse(data(3), CultureInfo.InvariantCulture) 
		End With
	End Sub

	''' <summary>
	''' Only the first number on the line is used.
	''' </summary>
	Private Sub loadMS3DObjectMaterialShininess(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		With materialWorking
			.shininess = Double.Parse(data(0), CultureInfo.InvariantCulture) 
		End With
	End Sub

	Private Sub loadMS3DObjectMaterialTransparency(ByVal str As String) 
		Dim data() As String = str.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
		With materialWorking
			.transparency = Double.Parse(data(0), CultureInfo.InvariantCulture) 
		End With
	End Sub

	''' <summary>
	''' Strips the quotes and a leading "./" or ".\", then joins the result to the model's
	''' directory. For models\a.txt, "./tex.bmp" becomes models\tex.bmp. An empty name leaves
	''' colorMap unchanged, and Path.Combine returns an absolute name as it is.
	''' </summary>
	Private Sub loadMS3DObjectMaterialColorMap(ByVal str As String) 
		
		With materialWorking
			Dim tmpStr As string
			tmpStr = str.Substring(1, str.Length -2)
			If tmpStr.StartsWith("./") = True OrElse tmpStr.StartsWith(".\") = True Then
				tmpStr = tmpStr.Substring(2)
			End If
			If tmpStr.Length > 0 Then
				If prefixPath.Length > 0 Then
					.colorMap = Path.Combine(prefixPath, tmpStr)
				Else
					.colorMap = tmpStr
				End If
			End If
		End With
	End Sub

	''' <summary>
	''' Uses the same path rules as the color map reader but sets alphaMap, so any change to one
	''' reader should be made to both.
	''' </summary>
	Private Sub loadMS3DObjectMaterialAlphaMap(ByVal str As String) 
	
		With materialWorking
			Dim tmpStr As string
			tmpStr = str.Substring(1, str.Length -2)
			If tmpStr.StartsWith("./") = True OrElse tmpStr.StartsWith(".\") = True Then
				tmpStr = tmpStr.Substring(2)
			End If
			If tmpStr.Length > 0 Then
				If prefixPath.Length > 0 Then
					.alphaMap = Path.Combine(prefixPath, tmpStr)
				Else
					.alphaMap = tmpStr
				End If
			End If
		End With
	End Sub
End Class
