' Holds two viewport text-tag components that collect one Text3d per solve iteration from a plane,
' text and size, draw the tags in the preview, and bake them into the Rhino document. The first
' class keeps only tags. It resets its clipping box on iteration 0 and creates its tag list
' lazily, leaving ClearData to empty that list between solutions. The second class adds an
' optional colour input, recreates its tag and colour lists on iteration 0, and keeps them
' index-aligned for drawing. Both report the union of tag boxes as their clipping box and use
' hidden exposure.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Components
    ''' <summary>
    ''' Component which holds 3D text tags that it builds from the incoming planes, strings and sizes
    ''' </summary>
    Public Class GH_TextTag3DComponent_OBSOLETE
        Inherits GH_Component

#Region "Members"
        ''' <summary>
        ''' Tags of the current solution; the list is created on the first valid input and, after
        ''' disposal of its tags, emptied by ClearData.
        ''' </summary>
        Private m_tags As List(Of Text3d)
        ''' <summary>
        ''' Grows with every tag, so the viewport preview keeps all tags in view.
        ''' </summary>
        Private m_clip As BoundingBox
#End Region

#Region "Constructors"
        Public Sub New()
            MyBase.New("Text Tag 3D", "Tag", "Represents a list of 3D text tags in a Rhino viewport", "Vector", "Point")
        End Sub
#End Region

#Region "UI Methods"
        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        ''' <param name="pManager">The component manager. Register your input parameters on this object.</param>
        Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
            pManager.AddPlaneParameter("Location", "L", "Location and orientation of text tag", GH_ParamAccess.item)
            pManager.AddTextParameter("Text", "T", "The text to display", GH_ParamAccess.item)
            ' The default size of 1 lets the component solve when no size is connected.
            pManager.AddNumberParameter("Size", "S", "Size of text", GH_ParamAccess.item, 1)
            ' Hides the preview of the plane parameter, so only the text is drawn.
            pManager.HideParameter(0)
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        End Sub

        ''' <summary>
        ''' Each tag is disposed before the list is cleared, because Text3d is disposable.
        ''' </summary>
        Public Overrides Sub ClearData()
            MyBase.ClearData()
            If m_tags IsNot Nothing Then
                For Each t As Text3d In m_tags
                    t.Dispose()
                Next
                m_tags.Clear()
            End If
        End Sub
#End Region

#Region "Solver Methods"
        ''' <summary> Populates the list of text tags by reading data from the DA object.</summary>
        Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
            ' Only the first iteration resets the box; later iterations add to it.
            If DA.Iteration = 0 Then m_clip = BoundingBox.Empty

            ' Collect Incoming Data
            Dim location = Plane.Unset
            Dim text As String = Nothing
            Dim height = Double.NaN
            If Not DA.GetData(0, location) Then Return
            ' A missing text or size ends the iteration without adding a tag.
            If Not DA.GetData(1, text) Then Return
            If Not DA.GetData(2, height) Then Return

            ' Input validation
            If (Not location.IsValid) OrElse (text Is Nothing OrElse text.Length = 0) OrElse (height <= 0) OrElse (Not RhinoMath.IsValidDouble(height)) Then Return

            ' Create a new text tag
            If m_tags Is Nothing Then m_tags = New List(Of Text3d)()
            ' Height and plane are set after construction, so the bounding box read next covers
            ' the placed tag.
            Dim t As New Text3d(text)
            t.Height = height
            t.TextPlane = location
            m_clip.Union(t.BoundingBox)
            m_tags.Add(t)
        End Sub
#End Region

#Region "Scene Methods"
        Public Overrides Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid))
            ' The base bake runs first; then all tags share one set of default attributes, and
            ' failed adds return an empty id that is skipped.
            MyBase.BakeGeometry(doc, obj_ids)
            If m_tags IsNot Nothing Then
                Dim att As ObjectAttributes = doc.CreateDefaultAttributes()
                For Each t As Text3d In m_tags
                    Dim id = doc.Objects.AddText(t, att)
                    If (id <> Guid.Empty) Then obj_ids.Add(id)
                Next
            End If
        End Sub

        Public Overrides ReadOnly Property IsPreviewCapable As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ClippingBox As BoundingBox
            Get
                Return m_clip
            End Get
        End Property

        Public Overrides Sub DrawViewportWires(args As IGH_PreviewArgs)
            If Locked Then Return
            MyBase.DrawViewportWires(args)
            If m_tags IsNot Nothing Then
                ' One colour for all tags: the wire colour, switched to the selected wire colour
                ' while the component is selected.
                Dim c As Color = args.WireColour
                If Attributes.Selected Then c = args.WireColour_Selected
                For Each t As Text3d In m_tags
                    args.Display.Draw3dText(t, c)
                Next
            End If
        End Sub
#End Region

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Hidden exposure keeps the component from being offered on the toolbar.
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_3DTextTag_24x24
            End Get
        End Property

        ''' <summary> Gets the unique ID for this component. Do not change this ID after release. </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{EBF4D987-09B9-4825-A735-CAC3D4770C19}")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Variant with an optional colour for each tag. m_tags and m_colours are rebuilt on iteration
    ''' 0 and appended in step, so index i in each list refers to the same tag.
    ''' </summary>
    Public Class GH_TextTag3DComponent_OBSOLETE_AS_WELL
        Inherits GH_Component

#Region "Members"
        Private m_tags As List(Of Text3d)
        ''' <summary>
        ''' Colour of each tag; Transparent means no colour was given and the wire colour is drawn
        ''' instead.
        ''' </summary>
        Private m_colours As List(Of Color)
        Private m_clip As BoundingBox
#End Region

#Region "Constructors"
        Public Sub New()
            MyBase.New("Text Tag 3D", "Tag", "Represents a list of 3D text tags in a Rhino viewport", "Vector", "Point")
        End Sub
#End Region

#Region "UI Methods"
        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        ''' <param name="pManager">The component manager. Register your input parameters on this object.</param>
        Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
            pManager.AddPlaneParameter("Location", "L", "Location and orientation of text tag", GH_ParamAccess.item)
            pManager.AddTextParameter("Text", "T", "The text to display", GH_ParamAccess.item)
            pManager.AddNumberParameter("Size", "S", "Size of text", GH_ParamAccess.item, 1)
            pManager.AddColourParameter("Colour", "C", "Optional colour of tag", GH_ParamAccess.item)
            pManager.HideParameter(0)
            ' When the colour input is unconnected, the Transparent default set in SolveInstance
            ' stays in place.
            pManager(3).Optional = True
        End Sub

        Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        End Sub

        Public Overrides Sub ClearData()
            MyBase.ClearData()
            If m_tags IsNot Nothing Then
                For Each t As Text3d In m_tags
                    t.Dispose()
                Next
                m_tags.Clear()
            End If
        End Sub
#End Region

#Region "Solver Methods"
        ''' <summary> Populates the lists of text tags and colours by reading data from the DA object.</summary>
        Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
            ' Both lists are replaced with new ones on the first iteration, so each solution
            ' starts from empty lists.
            If DA.Iteration = 0 Then
                m_clip = BoundingBox.Empty
                m_tags = New List(Of Text3d)()
                m_colours = New List(Of Color)()
            End If


            ' Collect Incoming Data
            Dim location = Plane.Unset
            Dim text As String = Nothing
            Dim height = Double.NaN
            Dim colour As Color = Color.Transparent
            If Not DA.GetData(0, location) Then Return
            If Not DA.GetData(1, text) Then Return
            If Not DA.GetData(2, height) Then Return
            ' The result is ignored: the colour stays Transparent when nothing is supplied.
            DA.GetData(3, colour)

            ' Input validation
            If (Not location.IsValid) OrElse (text Is Nothing OrElse text.Length = 0) OrElse (height <= 0) OrElse (Not RhinoMath.IsValidDouble(height)) Then Return

            ' Create a new text tag
            Dim t As New Text3d(text)
            t.Height = height
            t.TextPlane = location
            m_clip.Union(t.BoundingBox)
            m_tags.Add(t)
            ' The colour is appended right after its tag, which keeps the two lists aligned.
            m_colours.Add(colour)
        End Sub
#End Region

#Region "Scene Methods"
        Public Overrides Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid))
            ' Passing Nothing makes the full overload fall back to document defaults.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' Every tag is baked with the given or default attributes; the stored colours are used
        ''' only by the preview.
        ''' </summary>
        Public Overrides Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid))
            If m_tags IsNot Nothing Then
                If att Is Nothing Then att = doc.CreateDefaultAttributes()
                For Each t As Text3d In m_tags
                    Dim id = doc.Objects.AddText(t, att)
                    If (id <> Guid.Empty) Then obj_ids.Add(id)
                Next
            End If
        End Sub

        Public Overrides ReadOnly Property IsPreviewCapable As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ClippingBox As BoundingBox
            Get
                Return m_clip
            End Get
        End Property

        Public Overrides Sub DrawViewportWires(args As IGH_PreviewArgs)
            If Locked Then Return
            MyBase.DrawViewportWires(args)

            ' Both lists are checked, because the drawing loop indexes them together.
            If m_tags IsNot Nothing AndAlso m_colours IsNot Nothing Then
                Dim c As Color = args.WireColour
                If Attributes.Selected Then c = args.WireColour_Selected
                For i As Integer = 0 To m_tags.Count - 1
                    Dim c2 As Color
                    ' Zero alpha falls back to the wire colour, so uncoloured tags follow the
                    ' selection highlight.
                    If m_colours(i).A = 0 Then
                        c2 = c
                    Else
                        c2 = m_colours(i)
                    End If
                    args.Display.Draw3dText(m_tags(i), c2)
                Next
            End If
        End Sub
#End Region

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_3DTextTag_24x24
            End Get
        End Property

        ''' <summary> Gets the unique ID for this component. Do not change this ID after release. </summary>
        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' GH_TextTag3DUpgrader replaces components with this id by GH_TextTag3DComponent.
                Return New Guid("{18564C36-5652-4c63-BB6F-F0E1273666DD}")
            End Get
        End Property

    End Class
End Namespace
