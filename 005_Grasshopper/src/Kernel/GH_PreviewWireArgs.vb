' Bundles what a wire preview draw needs: viewport, pipeline, selection state, a default pen and
' one pen per geometry kind (curve, surface, four SubD edge kinds and mesh). The internal
' constructor derives the pens from the preview wire colours and, when asked, from the pipeline's
' display attribute thickness settings. The public constructor builds a single pen from an
' explicit colour and thickness. Color and Thickness report the default pen, while the per-kind
' pens are internal and can be replaced.
Namespace Grasshopper.Kernel


#Region "Wire Preview"

  Public Class GH_PreviewWireArgs

#Region "Members"

    ''' <summary>
    ''' Nothing when the object is built through the public constructor.
    ''' </summary>
    Private m_document As GH_Document

    Private m_viewport As Rhino.Display.RhinoViewport
    Private m_pipeline As Rhino.Display.DisplayPipeline

    Private m_selected As Boolean

    Private m_default_pen As Rhino.Display.DisplayPen

    Private m_curve_pen As Rhino.Display.DisplayPen
    Private m_surface_pen As Rhino.Display.DisplayPen

    Private m_subd_boundary_pen As Rhino.Display.DisplayPen
    Private m_subd_smooth_pen As Rhino.Display.DisplayPen
    Private m_subd_crease_pen As Rhino.Display.DisplayPen
    Private m_subd_nonmanifold_pen As Rhino.Display.DisplayPen

    Private m_mesh_pen As Rhino.Display.DisplayPen

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The steps run in this order: the default pen is built first, the per-kind pens are derived
    ''' from it, and the thickness delta is added last.
    ''' </summary>
    Friend Sub New(ByVal args As IGH_PreviewArgs, ByVal isSelected As Boolean, ByVal useDisplayThickness As Boolean)
      m_document = args.Document
      m_viewport = args.Viewport
      m_pipeline = args.Display

      m_selected = isSelected
      ' Selected objects draw in WireColour_Selected; others draw in WireColour.
      Dim wire_color As Color = If(m_selected, args.WireColour_Selected, args.WireColour)

      m_default_pen = New Rhino.Display.DisplayPen With {.Color = wire_color, .Thickness = 1.5F}
      ' Only selected wires get a halo. Its colour is derived from the wire colour and its width
      ' is the selection thickening setting.
      If m_selected Then
        m_default_pen.HaloColor = Grasshopper.GUI.GH_GraphicsUtil.ForegroundColour(m_default_pen.Color, 30)
        m_default_pen.HaloThickness = CentralSettings.PreviewSelectionThickening
      End If

      ' With display thickness on, each per-kind pen starts as a Duplicate of the default pen, so
      ' it inherits the colour, the 1.5 thickness and any halo. It then takes its thickness from
      ' the pipeline attributes.
      If useDisplayThickness Then
        Dim atts As Rhino.Display.DisplayPipelineAttributes = Pipeline.DisplayPipelineAttributes

        m_curve_pen = m_default_pen.Duplicate
        ' PreDefined scales the base 1.5 and rounds with CInt, which rounds halves to even: scale
        ' 1 gives 2, and scale 3 gives 4.5, which rounds to 4. UserDefined uses the attribute
        ' thickness as is. Any other usage keeps the duplicated 1.5.
        Select Case atts.CurveThicknessUsage
          Case Rhino.Display.DisplayPipelineAttributes.CurveThicknessUse.PreDefined
            m_curve_pen.Thickness = CInt(1.5 * atts.CurveThicknessScale)
          Case Rhino.Display.DisplayPipelineAttributes.CurveThicknessUse.UserDefined
            m_curve_pen.Thickness = CSng(atts.CurveThickness)
        End Select

        m_surface_pen = m_default_pen.Duplicate
        ' Surface edges follow the same PreDefined and UserDefined rule as curves, with the usage
        ' read through GetSurfaceEdgeThicknessUsage.
        Select Case atts.GetSurfaceEdgeThicknessUsage()
          Case Rhino.Display.DisplayPipelineAttributes.SurfaceThicknessUse.PreDefined
            m_surface_pen.Thickness = CInt(1.5 * atts.SurfaceEdgeThicknessScale)
          Case Rhino.Display.DisplayPipelineAttributes.SurfaceThicknessUse.UserDefined
            m_surface_pen.Thickness = CSng(atts.SurfaceEdgeThickness)
        End Select

        ' The four SubD edge pens repeat that rule, each with its own usage, scale and thickness
        ' attribute.
        m_subd_boundary_pen = m_default_pen.Duplicate
        Select Case atts.SubDBoundaryThicknessUsage
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.PreDefined
            m_subd_boundary_pen.Thickness = CInt(1.5 * atts.SubDBoundaryThicknessScale)
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.UserDefined
            m_subd_boundary_pen.Thickness = atts.SubDBoundaryEdgeThickness
        End Select

        m_subd_smooth_pen = m_default_pen.Duplicate
        Select Case atts.SubDSmoothInteriorThicknessUsage
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.PreDefined
            m_subd_smooth_pen.Thickness = CInt(1.5 * atts.SubDSmoothInteriorThicknessScale)
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.UserDefined
            m_subd_smooth_pen.Thickness = atts.SubDSmoothInteriorEdgeThickness
        End Select

        m_subd_crease_pen = m_default_pen.Duplicate
        Select Case atts.SubDCreaseInteriorThicknessUsage
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.PreDefined
            m_subd_crease_pen.Thickness = CInt(1.5 * atts.SubDCreaseInteriorThicknessScale)
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.UserDefined
            m_subd_crease_pen.Thickness = atts.SubDCreaseInteriorEdgeThickness
        End Select

        m_subd_nonmanifold_pen = m_default_pen.Duplicate
        Select Case atts.SubDNonManifoldThicknessUsage
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.PreDefined
            m_subd_nonmanifold_pen.Thickness = CInt(1.5 * atts.SubDNonManifoldThicknessScale)
          Case Rhino.Display.DisplayPipelineAttributes.SubDThicknessUse.UserDefined
            m_subd_nonmanifold_pen.Thickness = atts.SubDNonManifoldEdgeThickness
        End Select

        ' Mesh edges have no usage switch and always take MeshEdgeThickness.
        m_mesh_pen = m_default_pen.Duplicate
        m_mesh_pen.Thickness = CSng(atts.MeshEdgeThickness)
      Else
        ' Without display thickness, every per-kind pen is the same object as the default pen.
        ' Changing a property on any one of them therefore changes all of them.
        m_curve_pen = m_default_pen
        m_surface_pen = m_default_pen
        m_subd_boundary_pen = m_default_pen
        m_subd_smooth_pen = m_default_pen
        m_subd_crease_pen = m_default_pen
        m_subd_nonmanifold_pen = m_default_pen
        m_mesh_pen = m_default_pen
      End If

      ' The delta is added only on the display thickness path, where each pen was obtained through
      ' Duplicate. In the shared case the same pen object would receive the delta seven times.
      If (useDisplayThickness = True) Then
        ' Selected wires thicken by the selection setting and others by 0.5. For example, an
        ' unselected PreDefined curve at scale 2 ends at 3 + 0.5 = 3.5.
        Dim delta As Single = If(isSelected, CentralSettings.PreviewSelectionThickening, 0.5F)
        m_curve_pen.Thickness += delta
        m_surface_pen.Thickness += delta
        m_subd_boundary_pen.Thickness += delta
        m_subd_smooth_pen.Thickness += delta
        m_subd_crease_pen.Thickness += delta
        m_subd_nonmanifold_pen.Thickness += delta
        m_mesh_pen.Thickness += delta
      End If
    End Sub

    ''' <summary>
    ''' Every pen here is one shared pen, Document is Nothing and Selected is False; a penThickness
    ''' of 3 gives a pen of thickness 3.0.
    ''' </summary>
    Public Sub New(ByVal vp As Rhino.Display.RhinoViewport, ByVal pl As Rhino.Display.DisplayPipeline, ByVal col As Color, ByVal penThickness As Integer)
      m_viewport = vp
      m_pipeline = pl

      m_default_pen = New Rhino.Display.DisplayPen With {.Color = col, .Thickness = CSng(penThickness)}

      m_curve_pen = m_default_pen
      m_surface_pen = m_default_pen
      m_subd_boundary_pen = m_default_pen
      m_subd_smooth_pen = m_default_pen
      m_subd_crease_pen = m_default_pen
      m_subd_nonmanifold_pen = m_default_pen
      m_mesh_pen = m_default_pen
    End Sub
#End Region

#Region "Properties"

    Friend ReadOnly Property Document As GH_Document
      Get
        Return m_document
      End Get
    End Property
    Public ReadOnly Property Viewport As Rhino.Display.RhinoViewport
      Get
        Return m_viewport
      End Get
    End Property
    Public ReadOnly Property Pipeline As Rhino.Display.DisplayPipeline
      Get
        Return m_pipeline
      End Get
    End Property

    Friend ReadOnly Property Selected As Boolean
      Get
        Return m_selected
      End Get
    End Property

    Public ReadOnly Property Color As Color
      Get
        Return m_default_pen.Color
      End Get
    End Property

    ''' <summary>
    ''' Rounds the default pen's Single thickness, so the internal constructor's 1.5 reports as 2.
    ''' </summary>
    Public ReadOnly Property Thickness As Integer
      Get
        Return CInt(m_default_pen.Thickness)
      End Get
    End Property

#Region "Type Specific Property Overrides"

    ''' <summary>
    ''' The setters replace only that one reference. When the pens are shared, setting CurvePen, for
    ''' example, leaves the other properties pointing at the old pen.
    ''' </summary>
    Friend Property DefaultPen As Rhino.Display.DisplayPen
      Get
        Return m_default_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_default_pen = value
      End Set
    End Property
    Friend Property CurvePen As Rhino.Display.DisplayPen
      Get
        Return m_curve_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_curve_pen = value
      End Set
    End Property
    Friend Property SurfacePen As Rhino.Display.DisplayPen
      Get
        Return m_surface_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_surface_pen = value
      End Set
    End Property
    Friend Property SubDBoundaryPen As Rhino.Display.DisplayPen
      Get
        Return m_subd_boundary_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_subd_boundary_pen = value
      End Set
    End Property
    Friend Property SubDSmoothPen As Rhino.Display.DisplayPen
      Get
        Return m_subd_smooth_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_subd_smooth_pen = value
      End Set
    End Property
    Friend Property SubDCreasePen As Rhino.Display.DisplayPen
      Get
        Return m_subd_crease_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_subd_crease_pen = value
      End Set
    End Property
    Friend Property SubDNonManifoldPen As Rhino.Display.DisplayPen
      Get
        Return m_subd_nonmanifold_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_subd_nonmanifold_pen = value
      End Set
    End Property
    Friend Property MeshPen As Rhino.Display.DisplayPen
      Get
        Return m_mesh_pen
      End Get
      Set(value As Rhino.Display.DisplayPen)
        m_mesh_pen = value
      End Set
    End Property

#End Region

#End Region

  End Class

#End Region

End Namespace
