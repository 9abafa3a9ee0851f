' Turns planes, strings and sizes into 3D text tags that are previewed in the Rhino viewport and
' can be baked as annotation text. Each solve iteration validates one plane, text and size and
' appends one tag to the component's list, which ClearData empties. BakePreview wraps that list in
' a display bucket. The bucket precomputes the union bounding box of the tags and draws them in
' the wires channel. BakeGeometry adds one annotation text object per tag to the Rhino document.
' Preview and bake both use PopulateRhinoAnnotationText to move plane, text and height onto a
' Rhino annotation object.
Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Components
	''' <summary>
	''' Represents a list of 3D text tags in a Rhino viewport.
	''' </summary>
	Public Class EH_TextTag3DComponent
		Inherits EH_Component

#Region "Type definitions"

		''' <summary>
		''' Holds one tag's plane, text and height; PopulateRhinoAnnotationText passes these values
		''' unchanged to a Rhino annotation object.
		''' </summary>
		Public Class EH_3DTextTag

			Public m_P As OnPlane
			Public m_T As String
			Public m_S As Double

#Region " Constructor "

			Public Sub New(ByVal nPlane As OnPlane, ByVal nText As String, ByVal nSize As Double)
				If (nPlane Is Nothing) Then ASSERT(New Guid("{0209DECC-8C04-4f0a-AACE-47E37D525796}"), "EH_3DTextTag cannot be constructed with a null Plane parameter")
				If (nText Is Nothing) Then ASSERT(New Guid("{B96E0A8A-0D7F-4de4-99A8-9A6C3553C0DA}"), "EH_3DTextTag cannot be constructed with a null String parameter")
				If (nText.Length = 0) Then ASSERT(New Guid("{E0C65228-976B-46f8-9355-9E3793B27117}"), "EH_3DTextTag cannot be constructed with a zero-length String parameter")
				If (nSize <= 0) Then ASSERT(New Guid("{A664E064-59FE-45e4-A56E-FA0AE370AFC2}"), "EH_3DTextTag cannot be constructed with a size smaller than zero")
				' The plane is stored as a new OnPlane built from the argument, so the tag does
				' not share the caller's plane object.
				Me.m_P = New OnPlane(nPlane)
				Me.m_T = nText
				Me.m_S = nSize
			End Sub

#End Region

#Region " Object Creation "

			''' <summary>
			''' Writes plane, text and height onto an existing annotation object; callers either
			''' pass a fresh object or reuse one across tags, as Draw does.
			''' </summary>
			Public Sub PopulateRhinoAnnotationText(ByVal nObject As MRhinoAnnotationText)
				nObject.SetPlane(Me.m_P)
				nObject.SetString(Me.m_T)
				nObject.SetTextHeight(Me.m_S)
			End Sub

#End Region

		End Class

#End Region

		''' <summary>
		''' Preview bucket that keeps a reference to the component's tag list and a bounding box
		''' computed once, when the bucket is created.
		''' </summary>
		Public Class EH_3DTagBucket
			Inherits Grasshopper.Display.EH_BasicBucket

#Region " Variables "

			Protected m_Tags As List(Of EH_3DTextTag)
			''' <summary>
			''' Stays Nothing when the tag list is empty, which Grow checks before growing the
			''' clipping box.
			''' </summary>
			Protected m_Box As OnBoundingBox

#End Region

#Region " Constructors "

			Public Sub New(ByVal Owner As EH_TextTag3DComponent, ByVal Tags As List(Of EH_3DTextTag))
				MyBase.New(Owner)
				Me.m_Tags = Tags

				Dim oja As MRhinoAnnotationText
				' Each tag is laid onto a temporary annotation object only to read its bounding
				' box; the first box seeds m_Box and later ones are unioned in, so two tags give
				' one box enclosing both.
				For Each tag As EH_3DTextTag In Me.m_Tags
					oja = New MRhinoAnnotationText()
					tag.PopulateRhinoAnnotationText(oja)
					If (Me.m_Box Is Nothing) Then
						Me.m_Box = New RMA.OpenNURBS.OnBoundingBox(oja.BoundingBox())
					Else
						Me.m_Box.Union(oja.BoundingBox)
					End If
				Next
			End Sub

#End Region

#Region " Preview "

			Public Overrides Sub Draw(ByVal Conduit As Grasshopper.Display.EH_Conduit, ByVal Channel As Grasshopper.Display.EH_ConduitChannel)
				' Text is drawn only in the wires channel pass; other channels return at once.
				If (Channel <> Grasshopper.Display.EH_ConduitChannel.wires) Then Exit Sub
				If (Me.m_Tags Is Nothing) Then Exit Sub
				If (Me.m_Tags.Count = 0) Then Exit Sub

				Me.Draw_SetupDefaultWireColour(Conduit)

				Dim att As New RMA.OpenNURBS.On3dmObjectAttributes()
				' One annotation object is reused for all tags; each PopulateRhinoAnnotationText
				' call overwrites plane, text and height before the next draw.
				Dim oja As New RMA.Rhino.MRhinoAnnotationText(att)
				For Each tag As EH_3DTextTag In Me.m_Tags
					tag.PopulateRhinoAnnotationText(oja)
					oja.Draw(Conduit.Pipeline)
				Next
			End Sub

			Public Overrides Sub Grow(ByVal Conduit As Grasshopper.Display.IEH_ConduitClippingBox)
				' Enlarges the viewport clipping box by the tags' bounds; nothing happens when no
				' box was computed.
				If (Not Me.m_Box Is Nothing) Then Conduit.GrowClippingBox(Me.m_Box)
			End Sub

#End Region

		End Class

#Region " Variables "

		Protected m_Tags As New List(Of EH_3DTextTag)
		Protected m_TagBucket As EH_3DTagBucket

#End Region

#Region " Constructors "

		Public Sub New()
			MyBase.New("Text Tag 3D", "Tag", _
					   "Represents a list of 3D text tags in a Rhino viewport", _
					   "Vector", "Point")
		End Sub

#End Region

#Region " IO Management "

		Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
			pManager.Register_PlaneParam("Location", "L" _
							   , "Location and orientation of text tag" _
							   , False)
			pManager.Register_StringParam("Text", "T" _
							   , "The text to display" _
							   , False)
			pManager.Register_DoubleParam("Size", "S" _
							   , "Size of text" _
							   , 1.0 _
							   , False)

			' The location planes are not previewed themselves; only the text is drawn.
			Me.Params.Input(0).PreviewGeometry = False
		End Sub

		Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
			'Not relevant
		End Sub

		Public Overrides Sub ClearData()
			MyBase.ClearData()
			' Emptying the list on clear stops tags from earlier solutions from piling up with
			' each new one.
			Me.m_Tags.Clear()
		End Sub

#End Region

#Region " Solution Handling "

		Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
			Dim tmpPlane As OnPlane = Nothing
			Dim tmpText As String = Nothing
			' NaN marks a size that was never filled in.
			Dim tmpSize As Double = Double.NaN

			If (Not DA.GetData(Of OnPlane)(0, tmpPlane)) Then Return
			If (Not DA.GetData(Of String)(1, tmpText)) Then Return
			If (Not DA.GetData(Of Double)(2, tmpSize)) Then Return

			' The tag constructor asserts on these same conditions, so invalid input is filtered
			' here and simply yields no tag for this iteration.
			If (tmpPlane Is Nothing Or tmpText Is Nothing) Then Return
			If (tmpText.Length = 0) Then Return
			' Comparisons with NaN are false, so a NaN size passes this test and needs its own
			' check on the next line.
			If (tmpSize <= 0) Then Return
			If (Double.IsNaN(tmpSize)) Then Return

			If (Me.m_Tags Is Nothing) Then Me.m_Tags = New List(Of EH_3DTextTag)

			Dim ja As New EH_3DTextTag(tmpPlane, tmpText, tmpSize)
			Me.m_Tags.Add(ja)
		End Sub

		Public Overrides Sub BakePreview(ByVal iConduit As Grasshopper.Display.EH_Conduit)
			' The previous bucket is dropped first, so a hidden component or an empty list leaves
			' no old bucket referenced.
			Me.m_TagBucket = Nothing
			If (Me.PreviewGeometry = False) Then Exit Sub
			If (Me.m_Tags.Count = 0) Then Exit Sub

			Me.m_TagBucket = New EH_3DTagBucket(Me, Me.m_Tags)
			iConduit.AddBucket(Me.m_TagBucket)
		End Sub

		Public Overrides Sub BakeGeometry(ByVal iDoc As MRhinoDoc, Optional ByVal obj_att As IRhinoObjectAttributes = Nothing)
			MyBase.BakeGeometry(iDoc, obj_att)

			If (obj_att Is Nothing) Then obj_att = EH_ActiveObject.BakeGeometryDefaultAttributes()

			Dim oja As MRhinoAnnotationText
			' Each tag becomes a separate annotation object in the document with the given or
			' default bake attributes; tags missing a plane or text are skipped.
			For Each tag As EH_3DTextTag In Me.m_Tags
				If (tag.m_P Is Nothing) Then Continue For
				If (tag.m_T Is Nothing) Then Continue For
				If (tag.m_T.Length = 0) Then Continue For

				oja = New MRhinoAnnotationText()
				tag.PopulateRhinoAnnotationText(oja)
				oja.ModifyAttributes(obj_att)
				iDoc.AddObject(oja)
			Next
		End Sub

#End Region

#Region " Component Identity "

		Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
			Get
				Return My.Resources.Default_24x24_3DTextTag
			End Get
		End Property
		Public Overrides ReadOnly Property ComponentGuid() As System.Guid
			Get
				Return New Guid("{EBF4D987-09B9-4825-A735-CAC3D4770C19}")
			End Get
		End Property

#End Region

	End Class
End Namespace
