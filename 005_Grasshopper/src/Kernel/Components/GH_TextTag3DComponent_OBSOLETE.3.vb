' Turns each solve iteration's plane, text and size into a Text3d tag, previews all tags in the
' wire colour, and bakes them with default document attributes. The clipping box is reset on the
' first iteration. The tag list is created on demand, and ClearData disposes and empties it
' between solutions. Hidden exposure keeps the component from being offered on the toolbar.
Imports Grasshopper.Kernel.Types
Imports Rhino.Display

Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Components

  Public Class GH_TextTag3DComponent_OBSOLETE : Inherits GH_Component

    ''' <summary>
    ''' Tags of the current solution, created when the first valid input arrives.
    ''' </summary>
    Private m_tags As List(Of Text3d)
    ''' <summary>
    ''' Reset on iteration 0 and grown by each tag that is added.
    ''' </summary>
    Private m_clip As Rhino.Geometry.BoundingBox

    ''' <summary>
    ''' Initializes a new instance of the GH_TextTag3DComponent_OBSOLETE class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Text Tag 3D", "Tag", _
                 "Represents a list of 3D text tags in a Rhino viewport", _
                 "Vector", "Point")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddPlaneParameter("Location", "L", "Location and orientation of text tag", GH_ParamAccess.item)
      pManager.AddTextParameter("Text", "T", "The text to display", GH_ParamAccess.item)
      pManager.AddNumberParameter("Size", "S", "Size of text", GH_ParamAccess.item, 1.0)
      ' Hides the preview of the plane parameter, so only the text is drawn.
      pManager.HideParameter(0)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
    End Sub

    ''' <summary>
    ''' Each tag is disposed before the list is cleared, because Text3d is disposable.
    ''' </summary>
    Public Overrides Sub ClearData()
      MyBase.ClearData()

      If m_tags IsNot Nothing Then
        For Each tag As Text3d In m_tags
          tag.Dispose()
        Next
        m_tags.Clear()
      End If
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      ' Iteration 0 is the first call of a solution, so the box collects only this solution's
      ' tags.
      If DA.Iteration = 0 Then
        m_clip = Rhino.Geometry.BoundingBox.Empty
      End If

      ' Declare a variable for each input parameter.
      Dim plane As Rhino.Geometry.Plane = Rhino.Geometry.Plane.Unset
      Dim text As String = Nothing
      Dim size As Double = Double.NaN

      If (Not DA.GetData(0, plane)) Then
        Return
      End If
      ' Unlike size, text has no default, so a missing text ends the iteration.
      If (Not DA.GetData(1, text)) Then
        Return
      End If
      If (Not DA.GetData(2, size)) Then
        Return
      End If

      If (Not plane.IsValid) Then
        Exit Sub
      End If
      ' Empty text is rejected, but text made only of whitespace still becomes a tag.
      If (text Is Nothing OrElse text.Length = 0) Then
        Exit Sub
      End If
      ' Zero, negative, NaN or unset sizes add no tag.
      If (size <= 0.0 OrElse Not Rhino.RhinoMath.IsValidDouble(size)) Then
        Exit Sub
      End If

      If (m_tags Is Nothing) Then
        m_tags = New List(Of Text3d)()
      End If

      ' Height and plane are set after construction, so the bounding box read next covers the
      ' placed tag.
      Dim tag As New Text3d(text)
      tag.Height = size
      tag.TextPlane = plane
      m_clip.Union(tag.BoundingBox)
      m_tags.Add(tag)

    End Sub

    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid))
      ' The base bake runs first; then each tag is added with one shared set of default
      ' attributes, and failed adds return an empty id that is skipped.
      MyBase.BakeGeometry(doc, obj_ids)

      If (m_tags IsNot Nothing) Then
        Dim att As Rhino.DocObjects.ObjectAttributes = doc.CreateDefaultAttributes()
        For Each tag As Text3d In m_tags
          Dim id As Guid = doc.Objects.AddText(tag, att)
          If (id <> Guid.Empty) Then
            obj_ids.Add(id)
          End If
        Next
      End If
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
      If (Me.Locked) Then
        Return
      End If

      MyBase.DrawViewportWires(args)

      If (m_tags IsNot Nothing) Then
        Dim col As Drawing.Color = args.WireColour
        If (Me.Attributes.Selected) Then
          col = args.WireColour_Selected
        End If

        ' All tags share one colour: the wire colour, or the selected wire colour while the
        ' component is selected.
        For Each tag As Text3d In m_tags
          args.Display.Draw3dText(tag, col)
        Next
      End If
    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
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
        Return New Guid("{EBF4D987-09B9-4825-A735-CAC3D4770C19}")
      End Get
    End Property

  End Class
End Namespace
