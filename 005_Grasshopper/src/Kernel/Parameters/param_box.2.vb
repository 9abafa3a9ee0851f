' Holds oriented boxes as GH_Box values, wrapping Rhino Box input directly and asking the user for
' one or several boxes through GH_BoxGetter. Preview, bake and render calls are each passed on to
' helpers of the geometry parameter base class, and the Hidden flag is the only state this class
' keeps itself. Baking walks the collected data and reports the ids of the objects it added to the
' Rhino document.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino
Imports Rhino.Input
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Collections

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a rhino-rectilinear box parameter component.
  ''' </summary>
  Public Class Param_Box
    Inherits GH_PersistentGeometryParam(Of GH_Box)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

#Region "Properties"
#Region "Core properties"
    ''' <summary>
    ''' Initializes a new instance of the Param_Box class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Box", "Box", "Contains a collection of boxes", "Params", "Geometry"))
    End Sub
#End Region

#Region "Casting"
    Protected Overrides Function InstantiateT() As GH_Box
      Return New GH_Box
    End Function
    ''' <summary>
    ''' Only a Rhino.Geometry.Box is wrapped here; returning Nothing reports that no direct wrap
    ''' applies.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Box
      If TypeOf data Is Rhino.Geometry.Box Then
        Return New GH_Box(DirectCast(data, Rhino.Geometry.Box))
      End If
      Return Nothing
    End Function
#End Region

#Region "Prompting Heuristics"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Box) As GH_GetterResult
      ' A Nothing result from the getter is how a cancelled pick is recognised.
      value = GH_BoxGetter.GetBox
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Box)) As GH_GetterResult
      values = GH_BoxGetter.GetBoxes
      ' An empty list is treated like a cancelled pick, so success always carries at least one
      ' box.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Menu"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Tertiary exposure level; the Boolean parameter uses primary and the Circle parameter
        ' secondary.
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Box_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Box parameter"
      html.Description = "Represents a collection of oriented Box geometry. Box parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "info@studio.example"

      html.AddRemark("Box geometry is a primitive 3D data type. Unlike the ON_BoundingBox class in OpenNurbs, box primitives can have any orientation in world space. A Box is defined by a Plane and three numeric domains.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Box parameters accept data in multiple formats. When confronted with any kind of non-box geometry, the world boundingbox of that geometry will be used to instantiate a new Box", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

#End Region

#Region "Preview mechanism"
    ''' <summary>
    ''' Preview visibility flag behind IGH_PreviewObject.Hidden; new instances start visible.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Always reports that it can preview, whatever data it holds.
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Computed by the base helper on each read from the current data rather than cached here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "Baking"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the collected data is not empty.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing makes the fuller overload fall back to the document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      ' One id variable is reused for every item. It is added to obj_ids only when that item
      ' reports a successful bake, so null items and failed bakes leave no entry.
      Dim id As Guid
      For Each geometry As IGH_BakeAwareData In m_data
        If geometry Is Nothing Then Continue For
        If geometry.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region

#Region "Rendering"
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
      ' Render geometry is produced by the base helper from the current data.
      Render_AppendGeometry(args)
    End Sub
#End Region

#End Region

#Region "Id"
    ''' <summary>
    ''' Provides an Identifier for this component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Fixed identifier, the same for every instance of this parameter type.
        Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
      End Get
    End Property
#End Region
  End Class
End Namespace
