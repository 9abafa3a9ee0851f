' Holds Breps (boundary representations) as GH_Brep values, wrapping Rhino Brep input directly and
' asking the user for one or several Breps through GH_BrepGetter. Preview, render and bake calls
' are each passed on to helpers of the geometry parameter base class. Apart from that data, the
' Hidden flag is the only state this class keeps. Baking adds each non-null collected item to the
' given Rhino document and collects the ids of those that succeed.
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Getters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino
Imports Rhino.Input
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports Rhino.Display

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a topologically explicit polysurface (boundary representation) parameter component.
  ''' </summary>
  Public Class Param_Brep
    Inherits GH_PersistentGeometryParam(Of GH_Brep)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

#Region "Properties"
#Region "Core properties"
    ''' <summary>
    ''' Initializes a new instance of the Param_Brep class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Brep", "Brep", "Contains a collection of Breps (Boundary REPresentations)", "Params", "Geometry"))
    End Sub

#End Region

#Region "Casting"
    Protected Overrides Function InstantiateT() As GH_Brep
      Return New GH_Brep
    End Function
    ''' <summary>
    ''' Only a Rhino.Geometry.Brep is wrapped directly; returning Nothing reports that no direct
    ''' wrap applies to this input.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Brep
      If TypeOf data Is Rhino.Geometry.Brep Then
        Return New GH_Brep(DirectCast(data, Rhino.Geometry.Brep))
      End If
      Return Nothing
    End Function

#End Region

#Region "Prompting Heuristics"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Brep) As GH_GetterResult
      ' The getter returns Nothing when the user picks nothing, which becomes cancel.
      value = GH_BrepGetter.GetBrep
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Brep)) As GH_GetterResult
      values = GH_BrepGetter.GetBreps
      ' Both a missing list and an empty one count as cancel, so a successful result always holds
      ' at least one Brep.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#End Region

#Region "Menu"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Tertiary exposure level, the same one the Box parameter uses.
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Brep_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Brep parameter"
      html.Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Boundary_representation"" target=""_blank"">Brep geometry</a>. " &
                         "Brep stands for 'Boundary REPresentation' and all surfaces and polysurfaces in Rhino are Breps. " &
                         "If a Brep has only one face, it is considered a surface in Grasshopper."
      html.ContactURI = "info@studio.example"

      html.AddRemark("Brep data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing (Poly)Surface, this Grasshopper Network becomes dependent to your current Rhino model.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Brep geometry can instantiate itself from other Breps, Surfaces, Spheres and Boxes.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

#End Region

#Region "Preview mechanism"
    ''' <summary>
    ''' Backing store for the Hidden preview flag; false by default, so previews show until it is
    ''' set.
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
        ' Preview is always reported as possible, even with no data; the clipping box and drawing
        ' come from the current data.
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The bounding box is recomputed on every read by the base helper.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Shaded and wire drawing both go through base helpers, so Breps show both meshes and edges.
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "Rendering"

    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
      ' Render output is appended by the base helper, not built here.
      Render_AppendGeometry(args)
    End Sub

#End Region

#Region "Baking"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is enabled only while collected data exists.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Nothing is passed on as the attributes, which the fuller overload replaces with the
      ' document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      Dim id As Guid
      ' The shared id is appended only after a successful bake. A failing or null item adds no id,
      ' so obj_ids can be shorter than the data count.
      For Each geometry As IGH_BakeAwareData In m_data
        If geometry Is Nothing Then Continue For
        If geometry.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region

#End Region

#Region "Id"
    ''' <summary>
    ''' Provides an Identifier for this component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Constant identifier reported by every Brep parameter instance.
        Return New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}")
      End Get
    End Property
#End Region
  End Class
End Namespace
