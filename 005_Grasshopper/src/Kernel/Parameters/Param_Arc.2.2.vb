' Defines the Grasshopper parameter that holds arcs. Rhino Arc values are wrapped as GH_Arc items,
' or the user picks them in Rhino through the arc getter. The items are kept in the base class's
' m_data tree. That tree drives the viewport preview, which draws wires only, and decides whether
' baking is offered. Baking then adds each item to a Rhino document and collects the new object
' ids.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Built on the plain persistent base, so arcs can be stored inside the parameter as well as
  ''' collected from wires.
  ''' </summary>
  Public Class Param_Arc
    Inherits GH_PersistentParam(Of GH_Arc)
    Implements IGH_BakeAwareObject, IGH_PreviewObject

#Region " Constructor "
    ''' <summary>
    ''' Create a new instance of the Arc (curve) parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("圆弧", "Arc", "包含一组圆弧曲线", "Params", "几何体"))
    End Sub
#End Region

    Protected Overrides Function InstantiateT() As GH_Arc
      ' Returns a new, empty GH_Arc on every call.
      Return New GH_Arc()
    End Function
    ''' <summary>
    ''' Only a real Arc value is wrapped directly. Any other input returns Nothing, which means no
    ''' direct wrap applies.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Arc
      If (TypeOf (data) Is Arc) Then
        Return New GH_Arc(CType(data, Arc))
      End If

      Return Nothing
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
      ' A Nothing result from the getter means the pick was abandoned, and it is reported as
      ' cancel.
      value = Getters.GH_ArcGetter.GetArc()
      If (value Is Nothing) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Arc)) As GH_GetterResult
      values = Getters.GH_ArcGetter.GetArcs()
      ' A missing list and an empty list both cancel, so a success always carries at least one
      ' arc.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.quarternary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {.Title = "圆弧（Arc）参数", .Description = "表示一组基本圆弧。圆弧在内部存储为参数（非nurb）曲线，因此不能链接到Rhino模型中的圆弧曲线对象，因为Rhino中的圆弧不能保证保持其圆度; 线性变换和变形都可能会将它们变成椭圆弧或nurb曲线。<BR> <BR> " & Environment.NewLine & "圆弧参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。", .ContactURI = "help@params.example"}

      html.AddRemark("在内部，圆弧存储为 System.Arc 结构。")
      html.AddRemark("圆弧可以从其他参数化圆弧和其他曲线中实例化。通过Grasshopper中提供的圆弧电池可以创建圆弧，虽然圆弧参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别圆弧nurb曲线。这意味着你有时可以通过输出曲线几何体的电池来提供圆弧，并且在圆弧参数输出端仍可看到有效的圆弧。")
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息")

      Return html.HtmlFormat()
    End Function

#Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Auto-implemented: preview visibility is only a stored flag with no side effects.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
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
    ''' Left empty because arcs have no surfaces, so the preview comes only from DrawViewportWires.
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
        ' Baking is offered only while the collected data tree holds something.
        Return Not (m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing so the full overload substitutes the document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Every item is baked with the same attributes. Each non-null item bakes itself, and its id
      ' is added only when that bake reports success, so obj_ids can gain fewer entries than there
      ' are items.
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
        Return New Guid("{07653285-7566-492d-A6C7-F44430B08C19}")
      End Get
    End Property
  End Class
End Namespace
