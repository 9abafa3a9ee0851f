' Builds one 3D text tag per solve iteration from a plane, text, size, optional colour and a
' justification code from 1 to 9. It previews the tags in Rhino viewports and bakes them as text
' objects. BeforeSolveInstance starts fresh lists once per solution, SolveInstance appends each
' tag and its colour at the same index, and the preview and bake code read those parallel lists
' back. The clipping box grows with every tag, and ClearData disposes the tags of the previous
' solution.
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Grasshopper.Kernel.Parameters

Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Components

  Public Class GH_TextTag3DComponent : Inherits GH_Component

    ''' <summary>
    ''' Colour of each tag, kept parallel to m_tags; Transparent means the preview wire colour is
    ''' used.
    ''' </summary>
    Private m_colours As List(Of Drawing.Color)
    Private m_tags As List(Of Text3d)
    ''' <summary>
    ''' Union of the placed tags' boxes, reported through ClippingBox so the viewport does not clip
    ''' them.
    ''' </summary>
    Private m_clip As Rhino.Geometry.BoundingBox

#Region "BASE"
    Public Sub New()
      MyBase.New("Text Tag 3D", "Tag", "Represents a list of 3D text tags in a Rhino viewport", "Display", "Dimensions")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddPlaneParameter("Location", "L", "Location and orientation of text tag", GH_ParamAccess.item)
      pManager.AddTextParameter("Text", "T", "The text to display", GH_ParamAccess.item)
      pManager.AddNumberParameter("Size", "S", "Size of text", GH_ParamAccess.item, 1.0)
      pManager.AddColourParameter("Colour", "C", "Optional colour of tag", GH_ParamAccess.item)
      ' The default 7 leaves the text unshifted, which is the bottom-left placement.
      pManager.AddIntegerParameter("Justification", "J", "Text justification", GH_ParamAccess.item, 7)

      pManager.HideParameter(0)
      ' Text is optional, but a missing or blank text still produces no tag.
      pManager(1).Optional = True
      pManager(3).Optional = True

      Dim justificationParameter As Param_Integer = DirectCast(pManager(4), Param_Integer)
      justificationParameter.AddNamedValue("Top Left", 1)
      justificationParameter.AddNamedValue("Top Center", 2)
      justificationParameter.AddNamedValue("Top Right", 3)
      justificationParameter.AddNamedValue("Middle Left", 4)
      justificationParameter.AddNamedValue("Middle Center", 5)
      justificationParameter.AddNamedValue("Middle Right", 6)
      justificationParameter.AddNamedValue("Bottom Left", 7)
      justificationParameter.AddNamedValue("Bottom Center", 8)
      justificationParameter.AddNamedValue("Bottom Right", 9)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
    End Sub

    ''' <summary>
    ''' Each tag is disposed before the list is emptied, because Text3d is disposable.
    ''' </summary>
    Public Overrides Sub ClearData()
      MyBase.ClearData()

      If Not m_tags Is Nothing Then
        For Each tag As Text3d In m_tags
          tag.Dispose()
        Next
        m_tags.Clear()
      End If
    End Sub

    ''' <summary>
    ''' Runs once before all iterations, so the tags from every iteration of a solution collect in
    ''' the same lists.
    ''' </summary>
    Protected Overrides Sub BeforeSolveInstance()
      m_clip = Rhino.Geometry.BoundingBox.Empty
      m_tags = New List(Of Text3d)()
      m_colours = New List(Of Drawing.Color)()
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim plane As Rhino.Geometry.Plane = Rhino.Geometry.Plane.Unset
      Dim text As String = Nothing
      Dim size As Double = Double.NaN
      Dim colour As Drawing.Color = Drawing.Color.Transparent
      Dim justification As Integer = 0

      ' A missing location, size or justification skips this iteration without adding a tag.
      If (Not DA.GetData(0, plane)) Then Return
      If (Not DA.GetData(2, size)) Then Return
      If (Not DA.GetData(4, justification)) Then Return

      DA.GetData(1, text)
      DA.GetData(3, colour)

      If Not plane.IsValid Then Return
      If String.IsNullOrWhiteSpace(text) Then Return
      If (size <= 0.0 OrElse Not Rhino.RhinoMath.IsValidDouble(size)) Then Return

      ' Built on WorldXY first, so the box extents along X and Y equal the text's width and height
      ' along the target plane's own axes.
      Dim tag As New Text3d(text, Rhino.Geometry.Plane.WorldXY, size)
      Dim boundingBox As Rhino.Geometry.BoundingBox = tag.BoundingBox
      Dim x As Double = 0.0, y As Double = 0.0

      ' Codes outside 1 to 9 match no case and leave both offsets at zero, the same as bottom
      ' left.
      Select Case justification
        Case 1, 4, 7
          ' align left
        Case 2, 5, 8
          ' align center
          x = -0.5 * boundingBox.Diagonal.X
        Case 3, 6, 9
          ' align right
          x = -boundingBox.Diagonal.X
      End Select

      Select Case justification
        Case 1, 2, 3
          ' align top
          y = -boundingBox.Diagonal.Y
        Case 4, 5, 6
          ' align middle
          y = -0.5 * boundingBox.Diagonal.Y
        Case 7, 8, 9
          ' align bottom
          ' do nothing
      End Select

      ' Example: a 6 by 1 box with code 5 gives x = -3 and y = -0.5, so the text's centre lands on
      ' the input plane's origin.
      plane.Origin = plane.PointAt(x, y)
      tag.TextPlane = plane

      ' Uses the box after TextPlane is set, so the clip covers the tag where it actually sits.
      m_clip.Union(tag.BoundingBox)
      m_tags.Add(tag)
      ' Added even when transparent, so index i in both lists always refers to the same tag.
      m_colours.Add(colour)
    End Sub

    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid))
      ' Passing Nothing makes the full overload use the document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid))
      If (m_tags Is Nothing) Then Exit Sub
      If (att Is Nothing) Then att = doc.CreateDefaultAttributes()

      For i As Integer = 0 To m_tags.Count - 1
        Dim tag As Text3d = m_tags(i)
        Dim colour As Drawing.Color = m_colours(i)
        ' Each tag gets its own copy, so one tag's colour never carries over to the next tag or
        ' into the caller's attributes.
        Dim objectAttributes As Rhino.DocObjects.ObjectAttributes = att.Duplicate()

        ' Zero alpha, the default when no colour is given, keeps the attributes' own colour
        ' source.
        If colour.A > 0 Then
          objectAttributes.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject
          objectAttributes.ObjectColor = colour
        End If

        Dim id As Guid = doc.Objects.AddText(tag, objectAttributes)
        ' An empty id means Rhino did not add the object, so no id is reported for it.
        If id <> Guid.Empty Then
          obj_ids.Add(id)
        End If
      Next
    End Sub

    Public Overrides ReadOnly Property IsPreviewCapable() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox
      Get
        Return m_clip
      End Get
    End Property

    Public Overrides Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)
      If (Me.Locked) Then Return

      MyBase.DrawViewportWires(args)

      If (m_tags Is Nothing OrElse m_colours Is Nothing) Then Return

      Dim wire As Drawing.Color = args.WireColour
      If (Me.Attributes.Selected) Then
        wire = args.WireColour_Selected
      End If

      For i As Integer = 0 To m_tags.Count - 1
        Dim tag As Text3d = m_tags(i)

        Dim col As Drawing.Color = m_colours(i)
        ' A tag without its own colour follows the wire colour, including the selected highlight.
        If (col.A = 0) Then
          col = wire
        End If

        args.Display.Draw3dText(tag, col)
      Next
    End Sub

#End Region

#Region "INFO"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_3DTextTag_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' GH_TextTag3DUpgrader replaces older tag components with this component by this id.
        Return New Guid("{5A41528B-12B9-40DC-A3F2-842034D267C4}")
      End Get
    End Property
#End Region

  End Class
End Namespace
