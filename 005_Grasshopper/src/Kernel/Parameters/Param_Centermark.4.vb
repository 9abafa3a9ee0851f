' Grasshopper parameter for centermark annotations, stored as GH_Centermark items in the base
' class's m_data. PreferredCast wraps a raw Rhino Centermark, and the prompts fetch values through
' GH_CentermarkGetter. The stored items are previewed as wires in wireframe and shaded modes and
' baked item by item into a Rhino document, with each resulting id appended to the caller's list.
' GH_PersistentGeometryParam owns the data flow and calls the hooks defined here.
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
Public Class Param_Centermark
  Inherits GH_PersistentGeometryParam(Of GH_Centermark)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "constructor"
  ''' <summary>
  ''' Initializes a new instance of the <see cref="Param_Centermark"/> class.
  ''' </summary>
  Public Sub New()
    ' Passes display name, nickname, description, tab and panel; the nickname is the English
    ' "Centermark".
    MyBase.New(New GH_InstanceDescription("中心标记", "Centermark", "包含一组中心标记", "参数", "几何"))
  End Sub
#End Region

  ''' <summary>
  ''' Gives the base a blank GH_Centermark to fill whenever it needs a new stored value.
  ''' </summary>
  Protected Overrides Function InstantiateT() As GH_Centermark
    Return New GH_Centermark
  End Function
  ''' <summary>
  ''' Only a Centermark, or a subclass of it, is wrapped. Any other object, or Nothing, makes the
  ''' method return Nothing.
  ''' </summary>
  Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Centermark
    If (TypeOf (data) Is Centermark) Then
      Return New GH_Centermark(DirectCast(data, Centermark))
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Maps a Nothing result from GetCentermark to cancel, so success always comes with a non-null
  ''' value.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_Centermark) As GH_GetterResult
    value = Getters.GH_CentermarkGetter.GetCentermark()
    If value Is Nothing Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function
  ''' <summary>
  ''' Cancels on both a null list and a zero-length list. Success therefore means at least one
  ''' centermark was returned.
  ''' </summary>
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Centermark)) As GH_GetterResult
    values = Getters.GH_CentermarkGetter.GetCentermarks()
    If values Is Nothing OrElse values.Count = 0 Then
      Return GH_GetterResult.cancel
    End If
    Return GH_GetterResult.success
  End Function

  ''' <summary>
  ''' Empty override: no collection-management entries are added to this parameter's menu.
  ''' </summary>
  Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    ' Marked as not supported
  End Sub

  ''' <summary>
  ''' A constant literal, so all Param_Centermark instances share one type identifier.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{71dfdc22-9723-4c6a-a541-a7b25c66b1a2}")
    End Get
  End Property
  ''' <summary>
  ''' Or-combines the section flag with the dropdown flag, placing the parameter in the quarternary
  ''' group as a dropdown entry.
  ''' </summary>
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.quarternary Or GH_Exposure.dropdown
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Centermark_24x24
    End Get
  End Property
  ''' <summary>
  ''' Returns the formatted HTML for this parameter's help, built from the title and description
  ''' given in the initializer.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim gp As New GUI.HTML.GH_HtmlFormatter(Me) With {
      .Title = "中心标记 参数",
      .Description = "表示中心标记的集合。",
      .ContactURI = "https://forum.example/"}

    Return gp.HtmlFormat
  End Function

#Region "saving and io"

  ''' <summary>
  ''' Delegates entirely to the base; this type adds no fields of its own to read.
  ''' </summary>
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    Return MyBase.Read(reader)
  End Function
#End Region

#Region "previews and baking"
  ''' <summary>
  ''' Reads and writes only _hidden. The preview pipeline consults this flag; the drawing methods
  ''' below do not check it themselves.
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
  ''' False by default, so the preview is visible when the parameter is created.
  ''' </summary>
  Dim _hidden As Boolean = False
  Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property
  ''' <summary>
  ''' Asks the base to compute bounds from the current data each time it is read.
  ''' </summary>
  Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      Return Preview_ComputeClippingBox()
    End Get
  End Property
  ''' <summary>
  ''' Intentionally draws nothing; centermarks are previewed through the wire pass only.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
  End Sub
  ''' <summary>
  ''' Shaded mode draws the same wires as Wireframe. Modes not listed produce no preview.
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
  ''' Depends only on whether m_data is empty, not on whether its items are null.
  ''' </summary>
  Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      Return Not (m_data.IsEmpty)
    End Get
  End Property
  ''' <summary>
  ''' Convenience overload that bakes with Nothing attributes.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    Me.BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  ''' <summary>
  ''' Skips null entries, casts the rest to GH_Centermark, and resets id to Guid.Empty before each
  ''' call. For example, a two-item collection with no nulls appends two ids to obj_ids in
  ''' enumeration order.
  ''' </summary>
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    If (m_data IsNot Nothing) Then
      Dim i = 0
      Dim item As GH_Centermark
      Dim id As Guid

      For Each o As Object In m_data
        If (o IsNot Nothing) Then
          item = DirectCast(o, GH_Centermark)
          id = Guid.Empty
          If item IsNot Nothing Then
            item.BakeGeometry(doc, att, id)
            obj_ids.Add(id)
            i += 1
          End If
        End If
      Next
    End If
  End Sub

#End Region
End Class
End Namespace
