' Grasshopper parameter for leader annotations, stored as GH_Leader items in the base class's
' m_data. PreferredCast wraps a raw Rhino Leader, and the prompts fetch values through
' GH_LeaderGetter. The stored items are drawn as wires in wireframe and shaded previews. Baking
' walks the items one by one and records an id only when an item's own bake reports success.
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
Public Class Param_Leader
  Inherits GH_PersistentGeometryParam(Of GH_Leader)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "constructor"
  ''' <summary>
  ''' Initializes a new instance of the <see cref="Param_Leader"/> class.
  ''' </summary>
  Public Sub New()
    ' Passes display name, English nickname "Leader", description, tab and panel.
    MyBase.New(New GH_InstanceDescription("引线标注", "Leader", "包含一组引线标注", "参数", "几何"))
  End Sub
#End Region

  ''' <summary>
  ''' Supplies a blank GH_Leader when the base needs one.
  ''' </summary>
  Protected Overrides Function InstantiateT() As GH_Leader
    Return New GH_Leader
  End Function
  ''' <summary>
  ''' Wraps a Leader, or a subclass of it; every other input, including Nothing, returns Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Leader
    If (TypeOf (data) Is Leader) Then
      Return New GH_Leader(DirectCast(data, Leader))
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Reports cancel when GetLeader returns Nothing.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_Leader) As GH_GetterResult
    value = Getters.GH_LeaderGetter.GetLeader()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function
  ''' <summary>
  ''' Cancels on a null or empty list, so success always carries at least one leader.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Leader)) As GH_GetterResult
    values = Getters.GH_LeaderGetter.GetLeaders()
    If values Is Nothing OrElse values.Count = 0 Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function

  ''' <summary>
  ''' No collection-management menu items are added for this parameter.
  ''' </summary>
  Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    ' Marked as not supported
  End Sub

  ''' <summary>
  ''' Literal type identifier, identical for every instance.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{445f328a-45b3-4c67-a784-dc354a8992cd}")
    End Get
  End Property
  ''' <summary>
  ''' Quarternary section plus the dropdown flag, combined with Or.
  ''' </summary>
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.quarternary Or GH_Exposure.dropdown
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Leader_24x24
    End Get
  End Property
  ''' <summary>
  ''' Produces help HTML from the title and description given in the initializer.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim gp As New GUI.HTML.GH_HtmlFormatter(Me) With {
      .Title = "引线标注 参数",
      .Description = "表示引线标注的集合。",
      .ContactURI = "https://forum.example/"}

    Return gp.HtmlFormat
  End Function

#Region "saving and io"

  ''' <summary>
  ''' Delegates reading entirely to the base.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Return MyBase.Read(reader)
  End Function
#End Region

#Region "previews and baking"
  ''' <summary>
  ''' Stores the hidden flag in _hidden; nothing else changes when it is set.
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
  ''' False by default, so the preview is shown.
  ''' </summary>
  Dim _hidden As Boolean = False
  Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' Bounds come from the base and are recalculated on every read.
  ''' </summary>
  Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Preview_ComputeClippingBox()
    End Get
  End Property
  ''' <summary>
  ''' The mesh pass is left empty; leaders are previewed as wires only.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
  End Sub
  ''' <summary>
  ''' Wireframe and Shaded draw identical wires; other modes draw nothing.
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
  ''' Checks only that m_data is not empty.
  ''' </summary>
  Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      Return Not (m_data.IsEmpty)
    End Get
  End Property
  ''' <summary>
  ''' Forwards to the full overload with Nothing attributes.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    Me.BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  ''' <summary>
  ''' The For Each converts each entry to GH_Leader, and null entries are skipped. id starts at
  ''' Guid.Empty for every item, and it is appended only when BakeGeometry returns True. For
  ''' example, with three leaders where one bake returns False, obj_ids grows by two.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    If (m_data IsNot Nothing) Then
      For Each item As GH_Leader In m_data
        If item Is Nothing Then Continue For
        Dim id = Guid.Empty
        If item.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End If
  End Sub

#End Region
End Class
End Namespace
