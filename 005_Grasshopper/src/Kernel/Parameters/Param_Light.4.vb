' Grasshopper parameter for lights, stored as GH_Light items in the base class's m_data.
' PreferredCast wraps a raw Rhino Light, and the prompts fetch values through GH_LightGetter. The
' stored lights are drawn as wires in wireframe and shaded previews. Baking reaches each item
' through the IGH_BakeAwareData interface and records an id only when that item's bake succeeds.
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino.UI
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports Rhino.Geometry.Collections
Imports Grasshopper.Kernel.Data
Imports System.Runtime.CompilerServices
Imports Rhino.RhinoApp
Imports Eto.Forms
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Rhino.DocObjects
Imports System.Drawing
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
Public Class Param_Light
  Inherits GH_PersistentGeometryParam(Of GH_Light)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "constructor"
  ''' <summary>
  ''' Initializes a new instance of the <see cref="Param_Light"/> class.
  ''' </summary>
  Public Sub New()
    ' Passes display name, English nickname "Light", description, tab and panel.
    MyBase.New(New GH_InstanceDescription("灯光", "Light", "包含一组灯光", "参数", "几何"))
  End Sub
#End Region

  ''' <summary>
  ''' Returns a blank GH_Light for the base to populate.
  ''' </summary>
  Protected Overrides Function InstantiateT() As GH_Light
    Return New GH_Light
  End Function
  ''' <summary>
  ''' Only a Light, or a subclass, is wrapped; anything else returns Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Light
    If (TypeOf (data) Is Light) Then
      Return New GH_Light(DirectCast(data, Light))
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Maps a Nothing result from GetLight to cancel.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_Light) As GH_GetterResult
    value = Getters.GH_LightGetter.GetLight()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function
  ''' <summary>
  ''' Both a null and an empty list from GetLights count as cancel.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Light)) As GH_GetterResult
    values = Getters.GH_LightGetter.GetLights()
    If values Is Nothing OrElse values.Count = 0 Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function

  ''' <summary>
  ''' Adds no collection-management items to this parameter's menu.
  ''' </summary>
  Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    ' Marked as not supported
  End Sub

  ''' <summary>
  ''' Constant identifier for this parameter type, shared by all instances.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{20c109e7-c39d-46df-a29e-f0a8c661e6e5}")
    End Get
  End Property
  ''' <summary>
  ''' Listed in the septenary section, combined with the dropdown flag.
  ''' </summary>
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.septenary Or GH_Exposure.dropdown
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Light_24x24
    End Get
  End Property
  ''' <summary>
  ''' Builds and returns this parameter's help HTML from the given title and description.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim gp As New GUI.HTML.GH_HtmlFormatter(Me) With {
      .Title = "灯光 参数",
      .Description = "代表一组灯光。",
      .ContactURI = "https://forum.example/"}

    Return gp.HtmlFormat
  End Function

#Region "saving and io"

  ''' <summary>
  ''' Reading is handled wholly by the base class.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Return MyBase.Read(reader)
  End Function
#End Region

#Region "previews and baking"
  ''' <summary>
  ''' Keeps the hidden flag in _hidden with no side effects.
  ''' </summary>
  Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return _hidden
    End Get
    Set(ByVal value As Boolean)
      _hidden = value
    End Set
  End Property
  ''' <summary>
  ''' Defaults to False, so lights preview on creation.
  ''' </summary>
  Dim _hidden As Boolean = False
  Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' The base recomputes the bounds from the current data each time.
  ''' </summary>
  Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Preview_ComputeClippingBox()
    End Get
  End Property
  ''' <summary>
  ''' Draws nothing in the mesh pass; light previews come from the wire pass.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
  End Sub
  ''' <summary>
  ''' The same wire drawing is used for Wireframe and Shaded; unlisted modes draw nothing.
  ''' </summary>
  Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    Select Case args.Document.PreviewMode
      Case GH_PreviewMode.Wireframe
        Preview_DrawWires(args)
      Case GH_PreviewMode.Shaded
        Preview_DrawWires(args)
    End Select
  End Sub
  ''' <summary>
  ''' True whenever m_data has at least one entry.
  ''' </summary>
  Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      Return Not (m_data.IsEmpty)
    End Get
  End Property
  ''' <summary>
  ''' Calls the full overload with Nothing attributes.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    Me.BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  ''' <summary>
  ''' Each non-null entry is baked through IGH_BakeAwareData rather than through GH_Light directly,
  ''' with id reset to Guid.Empty beforehand. Only entries whose bake returns True add their id. For
  ''' example, four lights with one null entry produce at most three ids.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    If (m_data IsNot Nothing) Then
      For Each l As Object In m_data
        If l Is Nothing Then Continue For
        Dim id = Guid.Empty
        If TryCast(l, IGH_BakeAwareData).BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End If
  End Sub

#End Region
End Class
End Namespace
