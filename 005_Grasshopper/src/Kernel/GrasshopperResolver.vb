' Supports plugin loading with two helpers. GrasshopperResolver is a Mono.Cecil resolver that
' answers any reference named "Grasshopper" with a definition read once from the executing
' assembly's file and shared by all instances. Failed lookups of other references return Nothing
' instead of throwing. PluginLoadTracker keeps a text file of plugin paths: BeginPluginLoad adds
' one, EndPluginLoad removes it and IsPluginTracked checks for it. A path left in the file is one
' whose EndPluginLoad was never called. All three methods do nothing, or return False, while
' CentralSettings.TrackPluginLoading is off.
Imports Mono.Cecil

Namespace Grasshopper.Kernel
  Friend Class GrasshopperResolver
    Inherits DefaultAssemblyResolver

    Private Shared _grasshopperAssembly As AssemblyDefinition
    Private Shared ReadOnly _syncLock As New Object()

		Private Function ResolveGrasshopper() As AssemblyDefinition
			' Double-checked locking: the outer test skips the lock once the assembly is loaded,
			' and the inner test stops two threads that both saw Nothing from reading it twice.
			If (_grasshopperAssembly Is Nothing) Then
				SyncLock _syncLock
					If (_grasshopperAssembly Is Nothing) Then
						_grasshopperAssembly = AssemblyDefinition.ReadAssembly(System.Reflection.Assembly.GetExecutingAssembly().Location)
					End If
				End SyncLock
			End If
			Return _grasshopperAssembly
		End Function

		''' <summary>
		''' The name test is case-sensitive and ignores version, so any reference named exactly
		''' "Grasshopper" maps to the running assembly.
		''' </summary>
		Public Overrides Function Resolve(name As AssemblyNameReference) As AssemblyDefinition
			If name.Name = "Grasshopper" Then
				Return ResolveGrasshopper()
			Else
				Try
					Return MyBase.Resolve(name)
				Catch ex As Exception
					' We'll ignore this exception and just skip this reference.
					Return Nothing
				End Try
			End If
		End Function

		Public Overrides Function Resolve(name As AssemblyNameReference, parameters As ReaderParameters) As AssemblyDefinition
			If name.Name = "Grasshopper" Then
				Return ResolveGrasshopper()
			Else
				Try
					Return MyBase.Resolve(name, parameters)
				Catch ex As Exception
					' We'll ignore this exception and just skip this reference.
					Return Nothing
				End Try
			End If
		End Function
	End Class

	Friend Class PluginLoadTracker

		Private Shared ReadOnly Property TrackerFile As String
			Get
				Return Folders.AppDataFolder & "PluginLoading.txt"
			End Get
		End Property

		''' <summary>
		''' The getter treats a missing, unreadable or empty file alike as Nothing. The setter
		''' writes an empty file for Nothing or an empty array, and ignores write errors.
		''' </summary>
		Private Shared Property TrackerFileContents As String()
			Get
				Try
					Dim rc = IO.File.ReadAllLines(TrackerFile)
					If rc.Length = 0 Then Return Nothing
					Return rc
				Catch ex As Exception
					Return Nothing
				End Try
			End Get
			Set(value As String())
				Try
					If value Is Nothing OrElse value.Length = 0 Then
						IO.File.WriteAllLines(TrackerFile, New String(-1) {})
					Else
						IO.File.WriteAllLines(TrackerFile, value)
					End If
				Catch ex As Exception
					' In the event of an exception, we don't really care. We need to keep the load process going.
				End Try
			End Set
		End Property

		Public Shared Sub BeginPluginLoad(file As String)
			If CentralSettings.TrackPluginLoading = False Then Return

			Dim content = TrackerFileContents
			If content Is Nothing Then
				TrackerFileContents = {file}
				Return
			End If

			' Paths are compared case-insensitively, so the same file in different casing is
			' recorded only once.
			For Each line In content
				If String.Equals(line, file, StringComparison.OrdinalIgnoreCase) Then
					Return
				End If
			Next

			Array.Resize(content, content.Length + 1)
			content(content.Length - 1) = file

			TrackerFileContents = content
		End Sub

		Public Shared Sub EndPluginLoad(file As String)
			If CentralSettings.TrackPluginLoading = False Then Return

			Dim content = TrackerFileContents
			If content Is Nothing Then Return

			' Only the first match is removed. For example, from {a, b, c} removing b shifts c to
			' index 1 and resizing gives {a, c}; with no match the file is not rewritten.
			For n As Integer = 0 To content.Count - 1
				If String.Equals(content(n), file, StringComparison.OrdinalIgnoreCase) Then
					For i = n To content.Count - 2
						content(i) = content(i + 1)
					Next

					Array.Resize(content, content.Length - 1)
					TrackerFileContents = content

					Return
				End If
			Next
		End Sub

		Public Shared Function IsPluginTracked(file As String) As Boolean
			If CentralSettings.TrackPluginLoading = False Then Return False

			Dim content = TrackerFileContents
			If content Is Nothing Then Return False

			For Each line In content
				If String.Equals(line, file, StringComparison.OrdinalIgnoreCase) Then
					Return True
				End If
			Next

			Return False
		End Function

	End Class
End Namespace
