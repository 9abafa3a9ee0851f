' Turns each valid point-and-text input pair into a text tag, draws the collected tags as
' screen-space strings in the Rhino viewport preview, and bakes them as text dots. SolveInstance
' appends to m_Tags on every iteration and ClearData empties it. BakePreview hands the conduit an
' EH_TagBucket that holds a reference to that same list, so later additions and clears reach the
' bucket without rebuilding it. The component registers no outputs.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Grasshopper.Kernel.Components

	''' <summary>
	''' Component to place text tags
	''' </summary>
	Public Class EH_TextTagComponent
		Inherits EH_Component

#Region "Construction"
		Public Sub New()
			MyBase.New("Text Tag", "Tag", "Represents a list of text tags in a Rhino viewport", "Vector", "Point")
        End Sub

#End Region






#Region "Component events"
		''' <summary>
		''' Shared by reference with m_TagBucket; adding or clearing here changes what the bucket
		''' draws.
		''' </summary>
		Protected m_Tags As New List(Of EH_TextTag)
		Protected m_TagBucket As EH_TagBucket

		Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
			pManager.Register_PointParam("Location", "L", "Location of text tag", False)
			pManager.Register_StringParam("Text", "T", "The text to display", False)

			' Turns off the point parameter's own preview so only the text is drawn at each
			' location.
			pManager(0).PreviewGeometry = False
		End Sub
		Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
			' Keep empty
		End Sub


		Public Overrides Sub ClearData()
			MyBase.ClearData()
			m_Tags.Clear()
		End Sub

		Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
			Dim iP As EH_Point = Nothing
			Dim iT As EH_String = Nothing

			' An iteration with a missing, invalid or empty input adds no tag, so the tag list can
			' be shorter than the number of iterations.
			If (DA.GetData(Of EH_Point)(0, iP) = False) Then
				Return
			ElseIf (DA.GetData(Of EH_String)(1, iT) = False) Then
						Return
			ElseIf (iP.IsValid = False) Then
							Return
			ElseIf (iT.IsValid = False) Then
								Return
			ElseIf (iT.Length = 0) Then
									Return
			End If

			Dim nTag As New EH_TextTag(iP.Point, iT.Value)
			m_Tags.Add(nTag)
		End Sub

		''' <summary>
		''' Compose the HTML help string.
		''' <returns>The full source of the HTML help string.</returns>
		''' </summary>
		Protected Friend Overrides Function HtmlHelp_Source() As String
			Dim H As New GUI.HTML.EH_HtmlFormatter(Me)
			H.Title = "Text tags"
			H.Description = "A text tag component allows you to draw little Strings in the viewport as feedback items. Text and location are specified as input parameters. When text tags are baked they turn into Text Dots."
			H.ContactURI = "help@plugin-support.example"

			H.AddRemark("There is a bug in the TextTag component that sometimes results in incorrect text on the screen.", GUI.HTML.EH_HtmlFormatterPalette.Red, GUI.HTML.EH_HtmlFormatterPalette.White)

			Return H.HtmlFormat
		End Function


		Public Overrides Sub BakePreview(ByVal iConduit As Display.EH_Conduit)
			If (iConduit Is Nothing) Then Return
			If (PreviewGeometry = False) Then Return
			MyBase.BakePreview(iConduit)

			' With no tags, the cached bucket is dropped and nothing goes to the conduit;
			' otherwise the bucket is created once and added again on each preview pass.
			If (m_Tags.Count = 0) Then
				If (Not (m_TagBucket Is Nothing)) Then
					m_TagBucket = Nothing
				End If
			Else
				If (m_TagBucket Is Nothing) Then
					m_TagBucket = New EH_TagBucket(Me, m_Tags)
				End If
				iConduit.AddBucket(m_TagBucket)
			End If
		End Sub
		Public Overrides Sub BakeGeometry(ByVal iDoc As MRhinoDoc, Optional obj_att As IRhinoObjectAttributes = Nothing)
			MyBase.BakeGeometry(iDoc, obj_att)
			' Default bake attributes are used when the caller passes none.
			If (obj_att Is Nothing) Then obj_att = EH_ActiveObject.BakeGeometryDefaultAttributes()

			For Each T As EH_TextTag In m_Tags
				' A tag with a null point, null text or empty text is skipped rather than baked.
				If (T.m_P Is Nothing) Then Continue For
				If (T.m_T Is Nothing) Then Continue For
				If (T.m_T.Length = 0) Then Continue For

				' Create DOT object.
				Dim TT As New MRhinoTextDot()

				TT.SetPoint(T.m_P)
				TT.SetTextString(T.m_T)
				TT.ModifyAttributes(obj_att)
				iDoc.AddObject(TT)
			Next
		End Sub

#End Region


#Region "Component guids and icon"		
	Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
		Get
			Return My.Resources.Default_24x24_TextTag
		End Get
	End Property
	Public Overrides ReadOnly Property ComponentGuid() As System.Guid
		Get
			Return New Guid("{4B3D38D3-0620-42e5-9AE8-0D4D9AD914CD}")
		End Get
	End Property
#End Region


#Region "Tag Classes"
		Public Class EH_TextTag
			Public m_P As On3dPoint
			Public m_T As String

			Public Sub New(ByVal nPoint As IOn3dPoint, ByVal nText As String)
				If (nPoint Is Nothing) Then
					ASSERT(New Guid("{3B02374E-C942-452c-9343-BD3E49484028}"), "EH_TextTag cannot be constructed with a null Point parameter")
				End If
				If (String.IsNullOrEmpty(nText)) Then
					ASSERT(New Guid("{E7CE30AF-7CED-489c-82B0-E347DCE99080}"), "EH_TextTag cannot be constructed with a null or zero-length String parameter")
				End If

				m_P = New On3dPoint(nPoint)
				m_T = nText
			End Sub
		End Class

		Public Class EH_TagBucket
			Inherits Display.EH_BasicBucket

			Protected m_Tags As List(Of EH_TextTag)

			Public Sub New(ByVal Owner As EH_TextTagComponent, ByVal Tags As List(Of EH_TextTag))
				MyBase.New(Owner)
				' Keeps the component's list itself rather than a snapshot, so drawing always
				' reflects the current tags.
				m_Tags = Tags
			End Sub

			Public Overrides Sub Draw(ByVal Conduit As Display.EH_Conduit, ByVal Channel As Display.EH_ConduitChannel)
				If (Channel = Display.EH_ConduitChannel.wires) Then
					If (m_Tags Is Nothing) Then Return
					If (m_Tags.Count = 0) Then Return

					Draw_SetupDefaultWireColour(Conduit)

					Dim xform As New OnXform()
					' Fetches the world-to-screen transform of the current viewport so each tag's
					' 3D location can be turned into a 2D position for DrawString.
					Conduit.Pipeline.VP().GetXform(IOn.coordinate_system.world_cs, IOn.coordinate_system.screen_cs, xform)

					For Each tag As EH_TextTag In m_Tags
						Dim screenPoint As New On3dPoint(tag.m_P)
						screenPoint.Transform(xform)
						' After the transform, z holds the screen depth, and only tags with z
						' below 1.0 are drawn.
						If (screenPoint.z < 1.0) Then
							Conduit.Pipeline.DrawString(tag.m_T, Conduit.CurrentWireColour, New On2dPoint(screenPoint.x, screenPoint.y), True)
						End If
					Next
				End If
			End Sub

			''' <summary>
			''' Left empty, so tags never enlarge the conduit's clipping box.
			''' </summary>
			Public Overrides Sub Grow(ByVal Conduit As Display.IEH_ConduitClippingBox)
			End Sub
		End Class

#End Region

	End Class

End Namespace
