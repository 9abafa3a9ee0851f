' Picks point clouds from the Rhino document and returns them as GH_PointCloud values, singly or
' as a list. A shared Boolean chooses between reference mode, where the wrapper gets the object
' id, and copy mode, where it gets the PointCloud geometry. Every pass of each loop builds a new
' GetObject so the prompt and Mode option reflect the flag. Choosing the option flips the flag and
' asks again, picking returns, and anything else returns Nothing.
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Getters
Public Module GH_PointCloudGetter

   Dim m_reference As Boolean = True

  ''' <summary>
  ''' Provides a GetObject prompt logic to retrieve a single PointCloud.
  ''' </summary>
  ''' <returns>A GH_PointCloud on success, or Nothing on failure.</returns>
  Public Function GetPointCloud() As GH_PointCloud
    	
	Do
	  Dim go As New GetObject()
	  
      If (m_reference) Then
        go.SetCommandPrompt("Point Cloud to reference")
        go.AddOption("Mode", "Reference")
      Else
        go.SetCommandPrompt("Point Cloud to copy")
        go.AddOption("Mode", "Copy")
      End If
	  
      ' PointSet is the object filter that admits point clouds.
      go.GeometryFilter = ObjectType.PointSet
	  
      Dim res As GetResult = go.Get()
	  
      If res = GetResult.Option Then
        ' Toggle and restart the loop; the new mode also applies to later calls of either
        ' function.
        m_reference = Not m_reference
        Continue Do
      ElseIf res = GetResult.Object Then
        If (m_reference) Then
          Return New GH_PointCloud(go.Object(0).ObjectId)
        Else
          Return New GH_PointCloud(go.Object(0).PointCloud())
        End If
      Else
        Return Nothing
      End If
	  
	Loop
	
  End Function

  ''' <summary>
  ''' Provides a GetMultipleObject prompt logic to retrieve multiple PointClouds.
  ''' </summary>
  ''' <returns>A list of GH_PointClouds on success, or Nothing on failure.</returns>
  Public Function GetPointClouds() As List(Of GH_PointCloud)

    Do
      Dim go As New GetObject()

	  If (m_reference) Then
		go.SetCommandPrompt("PointClouds to reference")
		go.AddOption("Mode", "Reference")
	  Else
		go.SetCommandPrompt("PointClouds to copy")
		go.AddOption("Mode", "Copy")
	  End If
	   
	  go.GeometryFilter = ObjectType.PointSet
	
      ' Needs one or more objects; passing zero as the maximum leaves the count unbounded.
      Dim res As GetResult = go.GetMultiple(1, 0)
	  
      If res = GetResult.Option Then
		m_reference = Not m_reference
		Continue Do
	  ElseIf res = GetResult.Object Then
		Dim list As New List(Of GH_PointCloud)()
	  
        For i As Integer = 0 To go.ObjectCount - 1
          If (m_reference) Then
			list.Add(New GH_PointCloud(go.Object(i).ObjectId))
          Else
			list.Add(New GH_PointCloud(go.Object(i).PointCloud()))
          End If
        Next

		Return list
	  Else
		Return Nothing
	  End If

    Loop

  End Function

End Module
End Namespace
