' Defines a persistent parameter that holds arcs and can both preview and bake them. Data enters
' in two ways. From upstream it arrives through PreferredCast, which accepts only Rhino Arc
' values. From the user it comes through prompts that delegate to the arc getter. The stored tree
' m_data then drives the preview bounds, wire drawing and baking. The preview hidden flag lives in
' a private field.
Imports System.Drawing
Imports System.Collections.Generic

Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML


Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Arc
    Inherits GH_PersistentParam(Of GH_Arc)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject


#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("圆弧", "Arc", "包含一组圆弧", "Params", "Geometry"))
    End Sub
#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Factory for the blank GH_Arc item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Arc
      Return New GH_Arc()
    End Function

    ''' <summary>
    ''' Only an Arc structure is converted here. Any other object returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Arc
      If (TypeOf (data) Is Arc) Then Return New GH_Arc(DirectCast(data, Arc))
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{04D3EACE-DEAA-475e-9E69-8F804D687998}")
      End Get
    End Property
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
      End Get
    End Property

    ''' <summary>
    ''' A Nothing from the getter is treated as the user cancelling.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
      value = Getters.GH_ArcGetter.GetArc()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Cancels on Nothing or on an empty list, so a success result always carries at least one arc.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Arc)) As GH_GetterResult
      values = Getters.GH_ArcGetter.GetArcs()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "弧线(Arc)参数",
        .Description = "表示一组基础圆弧。弧线在内部存储为参数(非nurbs)曲线，因此不能链接到Rhino模型中的弧形曲线对象，因为Rhino中的弧不能保证保持弧形; 线性变换和变形都可能将它们变成椭圆弧或Nurbs曲线。<BR> <BR> " + Environment.NewLine + "弧线参数能够存储持久性数据。你可以通过参数菜单设置内化数据来永久记录.",
        .ContactURI = "https://forum.example/"
      }

      html.AddRemark("弧线可以从其他参数圆、圆弧和弧形曲线实例化获得。虽然弧线参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别弧状Nurbs曲线。这意味着你有时可以通过输出曲线几何体的电池来提供弧线和圆弧，并且在圆弧参数输出端仍然会出现有效的弧线.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
#End Region

#Region "Baking"

    ''' <summary>
    ''' Baking is offered only when the data tree holds something.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' A bake helper tied to the owning document writes the contents of m_data with the given
    ''' attributes. The ids it created are appended to the caller's list, which keeps any ids
    ''' already there.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bakeHelper As New GH_BakeUtility(OnPingDocument())
      bakeHelper.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bakeHelper.BakedIds)
    End Sub
    ''' <summary>
    ''' This overload takes no attributes and passes Nothing in their place.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
#End Region

#Region "Preview"

    ''' <summary>
    ''' Backing field for the preview Hidden flag. It starts as False, so new parameters are
    ''' previewed.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal Value As Boolean)
        m_hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Starts from an empty box and unions in the box of each non-null arc that is valid, so
    ''' invalid arcs do not stretch the bounds. With no data the result is BoundingBox.Empty.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Dim bbox As BoundingBox = BoundingBox.Empty
        If (m_data.IsEmpty) Then Return bbox
        For Each arc As GH_Arc In m_data.NonNulls
          If arc.IsValid Then bbox.Union(arc.Boundingbox)
        Next
        Return bbox
      End Get
    End Property

    ''' <summary>
    ''' Arcs are curves only, so the mesh pass draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Nothing
    End Sub

    ''' <summary>
    ''' Wire previews are drawn by the base helper from the stored data.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region
  End Class
End Namespace
