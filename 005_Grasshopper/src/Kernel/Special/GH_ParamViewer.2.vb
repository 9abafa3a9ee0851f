' Acts as a floating canvas parameter that carries GH_StructurePath items and is meant to show
' their structure as a graph. Most of its overrides pass straight to the GH_Param base, so data
' collection, clearing and wiring behave like any other parameter. Its own state is the graph
' display flag, a scroll ratio and two fields for a graphic tree, which are exposed read-only. The
' context menu switches the display flag, and the property setter then asks for a redraw. It
' implements IGH_PreviewObject but reports itself as not preview capable, with an empty clipping
' box and draw methods that do nothing, so it never adds viewport geometry.
Imports System
Imports System.Windows.Forms
Imports System.Drawing

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Attributes

Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
  Public Class GH_ParamViewer
    Inherits GH_Param(Of GH_StructurePath)
    Implements IGH_PreviewObject

#Region "Preview Tree structure data"
    ''' <summary>
    ''' Exposed without change through GraphicTree, and paired with the display arguments in
    ''' m_graphic_args.
    ''' </summary>
    Private m_graphic_tree As GH_GraphicBranch
    Private m_graphic_args As GH_GraphicTreeDisplayArgs
#End Region

#Region "Control Display of Paths"
    ''' <summary>
    ''' Starts False, so the graph is hidden until the user turns it on from the context menu.
    ''' </summary>
    Private m_display_graph As Boolean = False
    ''' <summary>
    ''' Unlike DisplayGraph, setting this through ScrollRatio only stores the value and does not ask
    ''' the canvas to redraw.
    ''' </summary>
    Private m_scroll_ratio As Double = 0.0
#End Region

#Region "Properties"
    Public Overrides Sub CreateAttributes()
      MyBase.CreateAttributes()
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The fixed GUID identifies this parameter type, so it has to stay the same for objects to
        ' be matched with their type.
        Return New Guid("{7d2f1c84-3a5e-4b09-9e61-c48b0f2d5a37}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        ' Floating means the parameter stands alone on the canvas rather than belonging to a
        ' component.
        Return GH_ParamKind.floating
      End Get
    End Property
#End Region

#Region "Accessors"
    Public ReadOnly Property GraphicTree As GH_GraphicBranch
      Get
        Return Me.m_graphic_tree
      End Get
    End Property
    Public ReadOnly Property GraphicTreeArgs As GH_GraphicTreeDisplayArgs
      Get
        Return Me.m_graphic_args
      End Get
    End Property
    Public Property DisplayGraph As Boolean
      Get
        Return Me.m_display_graph
      End Get
      Set(value As Boolean)
        Me.m_display_graph = value
        ' The redraw makes the menu toggle show on the canvas straight away.
        Me.OnDisplayExpired(False)
      End Set
    End Property
    Public Property ScrollRatio As Double
      Get
        Return Me.m_scroll_ratio
      End Get
      Set(value As Double)
        Me.m_scroll_ratio = value
      End Set
    End Property
#End Region

    Public Structure BranchDisplay
      Public ReadOnly Property TextColor As System.Drawing.Color
    End Structure


#Region "Component Overrides"

    Public Overrides Sub AddSource(ByVal source As IGH_Param)
      MyBase.AddSource(source)

    End Sub

    Public Overrides Sub AddSource(ByVal source As IGH_Param, ByVal index As Integer)
      MyBase.AddSource(source, index)
    End Sub


    Protected Overrides Sub CollectVolatileData_FromSources()
      MyBase.CollectVolatileData_FromSources()
    End Sub
    Protected Overrides Sub CollectVolatileData_Custom()
      MyBase.CollectVolatileData_Custom()
    End Sub

    Public Overrides Sub ClearData()
      MyBase.ClearData()
    End Sub
#End Region

#Region "Help strings"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return Nothing
    End Function
#End Region

#Region "Context menu"
    Public Overrides ReadOnly Property IconCapableUI As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      ' The check mark mirrors DisplayGraph, and a click goes to Menu_ToggleDisplayClicked.
      Menu_AppendItem(menu, "Display Graph", AddressOf Menu_ToggleDisplayClicked, True, Me.DisplayGraph)
    End Sub

    Public Sub Menu_ToggleDisplayClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Flips the flag through the property rather than the field, so the setter's redraw still
      ' happens.
      Me.DisplayGraph = Not Me.DisplayGraph
    End Sub
#End Region

#Region "Serialization"
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Only base data is written here, so DisplayGraph and ScrollRatio are not stored and return
      ' to their defaults when the object is read back.
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

#Region "Preview"
    Friend Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Friend ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Returning False, together with the empty ClippingBox and the no-op draw methods below,
        ' keeps this object out of viewport preview.
        Return False
      End Get
    End Property

    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return BoundingBox.Empty
      End Get
    End Property

    Private Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    End Sub

    Private Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
#End Region

  End Class
End Namespace
