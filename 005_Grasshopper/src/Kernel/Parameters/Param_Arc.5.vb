' Defines the arc parameter, which holds a data tree of arc values, lets the user pick arcs in
' Rhino, bakes them into a Rhino document and draws them in the viewport. Incoming Rhino Arc
' structs are wrapped directly. The bake methods walk the stored tree and collect the id of each
' object that was baked. The preview members compute a clipping box from the valid arcs and
' delegate wire drawing to the base class.
Imports System
Imports System.Drawing

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Rhino.Geometry
Imports Rhino.Collections

Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Param&lt;GH_Arc>.
  ''' </summary>
  Public Class Param_Arc
    Inherits GH_PersistentParam(Of GH_Arc)
    Implements IGH_BakeAwareObject, IGH_PreviewObject

#Region "constructors and registration"

    Public Sub New()
      ' Passes the display name, nickname, description and the Params > Geometry category to the
      ' base persistent parameter.
      MyBase.New(New GH_InstanceDescription("圆弧", "Arc", "包含一组圆弧", "Params", "Geometry"))
    End Sub

#End Region

#Region "instance members"

    Protected Overrides Function InstantiateT() As GH_Arc
      Return New GH_Arc()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Arc
      ' Only a Rhino Arc struct is wrapped directly; every other input gets Nothing here.
      If (TypeOf data Is Arc) Then Return New GH_Arc(DirectCast(data, Arc))
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is parsed from the same fixed string on every call, so the property always
        ' yields one identical value.
        Dim id As New Guid("{04D3EACE-DEAA-475e-9E69-8F804D687998}")
        Return id
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

#End Region

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
      End Get
    End Property

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
      value = Getters.GH_ArcGetter.GetArc()
      ' A cancelled or failed pick gives Nothing, which is reported as cancel, not as success with
      ' no data.
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Arc)) As GH_GetterResult
      values = Getters.GH_ArcGetter.GetArcs()
      ' An empty pick list is treated as a cancel as well, so success always brings at least one
      ' arc.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim H As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {.Title = "弧线（Arc）参数",
                                                                 .Description = "表示一组基础圆弧。弧线在内部存储为参数（非nurbs）曲线，因此不能链接到Rhino模型中的弧形曲线对象，因为Rhino中的弧不能保证保持弧形; 线性变换和变形都可能将它们变成椭圆弧或Nurbs曲线。<BR> <BR> " _
    & System.Environment.NewLine _
    & "弧线参数能够存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。",
                                                                 .ContactURI = "contact@vendor.example"}

      H.AddRemark("弧线可以从其他参数圆、圆弧和弧形曲线实例化获得。虽然弧线参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别弧状Nurbs曲线。这意味着你有时可以通过输出曲线几何体的电池来提供弧线和圆弧，并且在圆弧参数输出端仍然会出现有效的弧线。",
                  GH_HtmlFormatterPalette.Black,
                  GH_HtmlFormatterPalette.White)

      H.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息",
                  GH_HtmlFormatterPalette.Black,
                  GH_HtmlFormatterPalette.White)

      Return H.HtmlFormat
    End Function

#Region "IGH_BakeAwareObject Members"

    Public ReadOnly Property IsBakeCapable() As Boolean Implements Kernel.IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is only offered when the stored tree holds at least one item.
        Return (Not m_data.IsEmpty)
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing for the attributes so the other overload substitutes the document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Without caller attributes every arc is baked with the document's default attributes.
      If (att Is Nothing) Then att = doc.CreateDefaultAttributes()

      Dim id As Guid
      ' Each stored item bakes itself through IGH_BakeAwareData. The shared id variable is filled
      ' by that call, and an id is only added to obj_ids when the item reports success, so failed
      ' bakes leave no entry.
      For Each obj As IGH_BakeAwareData In m_data
        If (obj Is Nothing) Then Continue For
        If (obj.BakeGeometry(doc, att, id)) Then obj_ids.Add(id)
      Next
    End Sub

#End Region

#Region "IGH_PreviewObject Members"

    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements Kernel.IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements Kernel.IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements Kernel.IGH_PreviewObject.ClippingBox
      Get
        Dim m As BoundingBox = BoundingBox.Empty
        ' An empty tree returns the empty box at once, without looping.
        If (m_data.IsEmpty) Then Return m
        ' Null items are skipped by NonNulls and invalid arcs by the check below, so only valid
        ' arcs grow the box; arcs boxed at x 0..1 and x 2..3 give a union spanning x 0..3.
        For Each arcGoo As GH_Arc In m_data.NonNulls
          If (Not arcGoo.IsValid) Then Continue For
          m.Union(arcGoo.Boundingbox)
        Next
        Return m
      End Get
    End Property

    ''' <summary>
    ''' Left empty; arcs are drawn only as wires.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As Kernel.IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportMeshes

    End Sub

    Public Sub DrawViewportWires(ByVal args As Kernel.IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportWires
      ' Wire drawing is handled entirely by the base class routine.
      Preview_DrawWires(args)
    End Sub

#End Region

  End Class

End Namespace
