' Collects one Text3d per solve iteration from a plane, text, size and optional colour, draws each
' tag in its own colour or the wire colour, and bakes the tags into the Rhino document. On
' iteration 0, SolveInstance replaces the clipping box, the tag list and the colour list. Each
' valid iteration then appends to the two lists in step, so index i in each describes the same
' tag. ClearData disposes the tags, and GH_TextTag3DUpgrader replaces this component, by its id,
' with GH_TextTag3DComponent.
Imports Grasshopper.Kernel.Types
Imports Rhino.Display

Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Components

  Public Class GH_TextTag3DComponent_OBSOLETE_AS_WELL : Inherits GH_Component

    ''' <summary>
    ''' Parallel to m_tags; Transparent marks a tag that has no colour of its own.
    ''' </summary>
    Private m_colours As List(Of Drawing.Color)
    Private m_tags As List(Of Text3d)
    Private m_clip As Rhino.Geometry.BoundingBox

    ''' <summary>
    ''' Initializes a new instance of the GH_TextTag3DComponent_OBSOLETE_AS_WELL class.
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
      pManager.AddColourParameter("Colour", "C", "Optional colour of tag", GH_ParamAccess.item)
      ' Hides the preview of the plane parameter, so only the text is drawn.
      pManager.HideParameter(0)
      ' When the colour input is unconnected, the Transparent default set in SolveInstance stays
      ' in place.
      pManager(3).Optional = True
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

      ' Iteration 0 is the first call of a solution, so all three collections start empty for each
      ' solution.
      If DA.Iteration = 0 Then
        m_clip = Rhino.Geometry.BoundingBox.Empty
        m_tags = New List(Of Text3d)()
        m_colours = New List(Of Drawing.Color)()
      End If

      ' Declare a variable for each input parameter.
      Dim plane As Rhino.Geometry.Plane = Rhino.Geometry.Plane.Unset
      Dim text As String = Nothing
      Dim size As Double = Double.NaN
      Dim colour As Drawing.Color = Drawing.Color.Transparent

      If (Not DA.GetData(0, plane)) Then
        Return
      End If
      If (Not DA.GetData(1, text)) Then
        Return
      End If
      If (Not DA.GetData(2, size)) Then
        Return
      End If
      ' The result is ignored, so the colour stays Transparent when nothing is supplied.
      DA.GetData(3, colour)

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

      Dim tag As New Text3d(text)
      tag.Height = size
      tag.TextPlane = plane
      m_clip.Union(tag.BoundingBox)
      m_tags.Add(tag)
      ' The colour is appended right after its tag, which keeps both lists the same length.
      m_colours.Add(colour)
    End Sub

    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, _
                                      ByVal obj_ids As List(Of Guid))
      ' Passing Nothing makes the full overload fall back to document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overrides Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, _
                                      ByVal att As Rhino.DocObjects.ObjectAttributes, _
                                      ByVal obj_ids As List(Of Guid))
      If (m_tags Is Nothing) Then
        Exit Sub
      End If
      If (att Is Nothing) Then
        att = doc.CreateDefaultAttributes()
      End If

      ' Every tag is added with the same attributes, so the stored colours affect only the
      ' preview; failed adds return an empty id and are skipped.
      For Each tag As Text3d In m_tags
        Dim id As Guid = doc.Objects.AddText(tag, att)
        If (id <> Guid.Empty) Then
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
      If (Me.Locked) Then
        Return
      End If

      MyBase.DrawViewportWires(args)

      ' Both lists are checked, because the loop indexes them together.
      If (m_tags IsNot Nothing AndAlso m_colours IsNot Nothing) Then
        Dim wire As Drawing.Color = args.WireColour
        If (Me.Attributes.Selected) Then
          wire = args.WireColour_Selected
        End If

        For i As Integer = 0 To m_tags.Count - 1
          Dim tag As Text3d = m_tags(i)

          Dim col As Drawing.Color = m_colours(i)
          ' Zero alpha falls back to the wire colour, so uncoloured tags follow the selection
          ' highlight.
          If (col.A = 0) Then
            col = wire
          End If

          args.Display.Draw3dText(tag, col)
        Next
      End If
    End Sub


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps the component from being offered on the toolbar.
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
        Return New Guid("{18564C36-5652-4c63-BB6F-F0E1273666DD}")
      End Get
    End Property


  End Class
End Namespace
