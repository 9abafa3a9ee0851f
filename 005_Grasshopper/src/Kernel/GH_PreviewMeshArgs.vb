' Bundles what a mesh preview draw needs: viewport, display pipeline, display material and meshing
' parameters, plus internal flags for selection and for using display attributes. The internal
' constructor takes these values from an IGH_PreviewArgs. The public constructor takes them
' directly, leaves the document unset and sets both flags to False. After construction only
' Material can change, and only from inside the assembly.
Namespace Grasshopper.Kernel

#Region "Mesh Preview"

  Public Class GH_PreviewMeshArgs

#Region "Members"

    Private m_document As GH_Document

    Private m_viewport As Rhino.Display.RhinoViewport
    Private m_pipeline As Rhino.Display.DisplayPipeline

    Private m_use_attributes As Boolean
    Private m_selected As Boolean

    Private m_material As Rhino.Display.DisplayMaterial
    Private m_meshing As Rhino.Geometry.MeshingParameters

#End Region

#Region "Constructors"

    ''' <summary>
    ''' An explicit mat wins. When mat is Nothing, isSelected picks between the selected and normal
    ''' shade materials from args; for example, isSelected True with no mat gives
    ''' ShadeMaterial_Selected.
    ''' </summary>
    Friend Sub New(args As IGH_PreviewArgs, isSelected As Boolean, useAttributes As Boolean, Optional mat As Rhino.Display.DisplayMaterial = Nothing)
      m_document = args.Document
      m_viewport = args.Viewport
      m_pipeline = args.Display
      m_use_attributes = useAttributes
      m_selected = isSelected
      m_material = If(mat, (If(isSelected, args.ShadeMaterial_Selected, args.ShadeMaterial)))
      m_meshing = args.MeshingParameters
    End Sub

    ''' <summary>
    ''' Document stays Nothing here, so internal code that reads Document must allow for that.
    ''' </summary>
    Public Sub New(vp As Rhino.Display.RhinoViewport, pl As Rhino.Display.DisplayPipeline, mat As Rhino.Display.DisplayMaterial, meshParams As Rhino.Geometry.MeshingParameters)
      m_viewport = vp
      m_pipeline = pl
      m_use_attributes = False
      m_selected = False
      m_material = mat
      m_meshing = meshParams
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

    Friend ReadOnly Property UseDisplayAttributes As Boolean
      Get
        Return m_use_attributes
      End Get
    End Property
    Friend ReadOnly Property Selected As Boolean
      Get
        Return m_selected
      End Get
    End Property

    Public Property Material As Rhino.Display.DisplayMaterial
      Get
        Return m_material
      End Get
      Friend Set(ByVal value As Rhino.Display.DisplayMaterial)
        m_material = value
      End Set
    End Property
    Public ReadOnly Property MeshingParameters As Rhino.Geometry.MeshingParameters
      Get
        Return m_meshing
      End Get
    End Property

#End Region


  End Class

#End Region

End Namespace
