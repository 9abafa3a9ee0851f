' Defines the parameter that holds circles. Rhino Circle values are wrapped as GH_Circle, or
' circles are picked in Rhino through the circle getter. Items gathered into the base class's
' m_data tree are previewed as wires only, because the mesh draw is empty. The same tree decides
' whether baking is offered and supplies the items that bake themselves into a Rhino document.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Like the arc parameter, it uses the plain persistent base, so circles can be stored inside the
  ''' parameter.
  ''' </summary>
  Public Class Param_Circle
    Inherits GH_PersistentParam(Of GH_Circle)
    Implements IGH_BakeAwareObject, IGH_PreviewObject

#Region " Constructor "
    ''' <summary>
    ''' Create a new instance of the Circle parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("圆", "Circle", "包含一组圆的", "Params", "Geometry"))
    End Sub
#End Region

    Protected Overrides Function InstantiateT() As GH_Circle
      ' Returns a new, empty GH_Circle on every call.
      Return New GH_Circle()
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Circle
      ' A direct wrap happens only for a real Circle value. Everything else returns Nothing.
      If (TypeOf (data) Is Circle) Then
        Return New GH_Circle(CType(data, Circle))
      End If

      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Circle) As GH_GetterResult
      ' A Nothing from the getter marks an abandoned pick and is returned as cancel.
      value = Getters.GH_CircleGetter.GetCircle()
      If (value Is Nothing) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Circle)) As GH_GetterResult
      values = Getters.GH_CircleGetter.GetCircles()
      ' Both a null list and an empty list count as cancel, so success means at least one circle.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Circle_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {.Title = "圆（Circle）参数", .Description = "表示一组基础圆。圆在内部存储为参数（非nurbs）曲线，因此不能链接到Rhino模型中的圆形曲线对象，因为Rhino中的圆不能保证保持圆; 线性变换和变形都可能会将它们变成椭圆曲线或nurbs曲线。<BR> <BR> " & Environment.NewLine & "圆参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。", .ContactURI = "help@params.example"}
      html.AddRemark("圆的区间总是从零到2π（0.0〜2.0*Pi）。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("圆可以从其他参数化圆和圆弧曲线中实例化。虽然圆参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别圆nurbs曲线。这意味着你有时可以通过输出曲线几何体的电池来提供圆，并且在圆参数输出端仍然会出现有效的圆。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

#Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Backing store for Hidden, defaulting to visible.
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
        ' The preview bounds are computed by the base class.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Left empty because circles are curves with no surfaces, so only the wire preview draws them.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region "IGH_BakeAwareObject Members"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is available only while collected data exists.
        Return Not (m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Supplies Nothing attributes so the full overload falls back to document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' One set of attributes serves every item. Null items are skipped, and the output list grows
      ' only for items whose bake reports success.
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
        Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
      End Get
    End Property
  End Class
End Namespace
