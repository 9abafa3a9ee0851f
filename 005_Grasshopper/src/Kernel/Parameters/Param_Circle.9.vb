' Defines the Circle parameter, which holds circles as GH_Circle values and supports persistent
' data, preview and baking. It derives from GH_PersistentParam rather than the geometry parameter
' base. Raw Circle values are wrapped by PreferredCast, and the prompt functions ask the circle
' getter, treating a null or empty answer as cancel. Only wires are drawn in preview, and baking
' hands m_data to GH_BakeUtility. The name and help strings shown to the user are in Chinese.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.HTML
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Collections

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Circle
    Inherits GH_PersistentParam(Of Grasshopper.Kernel.Types.GH_Circle)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("圆", "Circle", "包含一组圆", "参数", "几何"))
      m_hidden = False
    End Sub
    Protected Overrides Function InstantiateT() As Grasshopper.Kernel.Types.GH_Circle
      Return New GH_Circle
    End Function
    ''' <summary>
    ''' Only a raw Rhino Circle is wrapped; any other input gets Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As Grasshopper.Kernel.Types.GH_Circle
      If TypeOf data Is Circle Then
        Return New Types.GH_Circle(DirectCast(data, Circle))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Nothing from the getter means cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Grasshopper.Kernel.Types.GH_Circle) As GH_GetterResult
      value = Getters.GH_CircleGetter.GetCircle()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    ''' <summary>
    ''' A null list and an empty list both count as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Grasshopper.Kernel.Types.GH_Circle)) As GH_GetterResult
      values = Getters.GH_CircleGetter.GetCircles()

      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' Places the parameter in the secondary exposure group.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Circle_24x24
      End Get
    End Property
    ''' <summary>
    ''' The description joins an HTML line-break sequence with Environment.NewLine, and three
    ''' remarks follow.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
         .Title = "圆 参数",
         .Description = "圆在内部以参数化（非NURBS）曲线的形式存储，因此无法链接到 Rhino 模型中的类圆曲线对象，因为Rhino中的圆无法保证始终保持为圆；线性变换或变形操作都可能将其转换为椭圆或NURBS曲线。 <BR> <BR> " + Environment.NewLine + "圆参数 能够存储持久数据。您可以通过参数右键菜单设置持久记录（内化数据）",
         .ContactURI = "https://forum.example/"
       }
      html.AddRemark("圆的参数域始终为从 0 到 2π（0.0 ~ 2.0*π）。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("圆可以从其他参数圆和圆曲线中实例化自己。虽然圆参数不接受 Rhino 对象引用，但它们能识别作为输入的圆曲线。这意味着有时可以通过接受和输出曲线几何图形的组件输入圆，并在另一端得到有效的圆。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function

    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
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
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Left empty because circles have no surface to shade, so all their preview comes from
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes

    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
    ''' <summary>
    ''' Baking is offered only when m_data has content.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Bakes m_data through a helper bound to the owning document, and appends the new object ids
    ''' to obj_ids.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bake As New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(m_data, att, doc)

      obj_ids.AddRange(bake.BakedIds)
    End Sub

    ''' <summary>
    ''' The type identifier is a fixed literal and must stay constant.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
      End Get
    End Property
  End Class
End Namespace
