' Defines the parameter that holds oriented boxes. Rhino Box values are wrapped as GH_Box, or
' boxes are picked in Rhino through the box getter. The items live in the base class's m_data
' tree. That same tree drives the mesh and wire previews, the bake-capability check, and the
' baking of each item into a Rhino document with its resulting object id recorded.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a BOX geometric parameter in the Grasshopper framework.
  ''' </summary>
  Public Class Param_Box
    Inherits GH_PersistentGeometryParam(Of GH_Box)
    Implements IGH_BakeAwareObject, IGH_PreviewObject

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("方盒", "Box", "包含一组方盒", "Params", "Geometry"))
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Function InstantiateT() As GH_Box
      ' Returns a new, empty GH_Box on every call.
      Return New GH_Box()
    End Function

    ''' <summary>
    ''' Wraps only a genuine Box. Nothing means no direct wrap applies to the input.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Box
      If (TypeOf (data) Is Box) Then
        Return New GH_Box(CType(data, Box))
      End If

      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Box) As GH_GetterResult
      ' A Nothing from the getter means the user abandoned the pick, and it is reported as cancel.
      value = GH_BoxGetter.GetBox()
      If (value Is Nothing) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Box)) As GH_GetterResult
      values = GH_BoxGetter.GetBoxes()
      ' A null result and an empty list both cancel, so a success always carries at least one box.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Box_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {.Title = "方盒（Box）参数", .Description = "表示一组定向方盒几何体。方盒参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。", .ContactURI = "help@params.example"}
      html.AddRemark("方盒几何体是一种原始的3D数据类型。与OpenNurbs中的ON_BoundingBox类不同，方盒基本元素可以在世界空间中具有任何方向。方盒由平面和三个数字区间定义。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("方盒参数接受多种格式的数据。当遇到任何类型的非方盒几何体时，该几何体的世界边框将用于实例化一个新的方盒", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

#Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Backing store for Hidden. It starts False, so new instances are previewed.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Delegates to the base class's preview bounds computation.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Boxes have faces, so a mesh preview is drawn here as well as the wires, unlike the arc and
    ''' circle parameters.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region "IGH_BakeAwareObject Members"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the collected tree is non-empty.
        Return Not (m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing so the full overload substitutes the document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The same attributes are used for every item. Each non-null item bakes itself, and only the
      ' ids of successful bakes are appended, so obj_ids may gain fewer entries than there are
      ' items.
      If (att Is Nothing) Then att = doc.CreateDefaultAttributes()

      For Each goo As IGH_BakeAwareData In m_data
        If (goo Is Nothing) Then Continue For

        Dim obj_id As Guid
        If (goo.BakeGeometry(doc, att, obj_id)) Then
          obj_ids.Add(obj_id)
        End If
      Next
    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier of this parameter type. A different value would make this a different
        ' type.
        Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
      End Get
    End Property

  End Class
End Namespace
