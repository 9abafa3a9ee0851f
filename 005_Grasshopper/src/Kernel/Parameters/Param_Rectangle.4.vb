' Defines a persistent parameter that holds rectangles and can preview and bake them. Upstream
' data is accepted through PreferredCast, which converts only Rectangle3d values. User input comes
' from prompts that delegate to the rectangle getter. Custom canvas attributes are installed by
' CreateAttributes. The stored tree m_data feeds the clipping box, wire preview and baking, while
' the Hidden flag is kept in a private field.
Imports System.Drawing
Imports System.Collections.Generic

Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Rectangle3d object
  ''' </summary>
  Public Class Param_Rectangle
    Inherits GH_PersistentParam(Of GH_Rectangle)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("矩形", "Rec", "包含一组矩形", "Params", "Geometry"))
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Installs Param_RectangleAttributes bound to this instance in place of the default
    ''' attributes, so canvas layout and drawing go through that class.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New Param_RectangleAttributes(Me)
    End Sub
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Rectangle_24x24
      End Get
    End Property
    ''' <summary>
    ''' Builds the help page from a title, a description and three remarks, then renders it.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "矩形(Rectangle)参数",
        .Description = "表示一组基础矩形。矩形在内部存储为参数(非nurbs)曲线，因此不能链接到Rhino模型中的矩形曲线对象，因为Rhino中的矩形不能保证保持矩形; 线性变换和变形都可能将它们变成平行四边形或nurbs曲线。<BR> <BR> " + Environment.NewLine + "矩形参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录.",
        .ContactURI = "https://forum.example/"
      }

      html.AddRemark("矩形的定义区间总是从0到4.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("矩形可以从其他参数矩形和矩形曲线中实例化。虽然矩形参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别矩形nurbs曲线。 这意味着你有时可以通过输出曲线几何体的电池来提供矩形，并在矩形参数输出端仍然会出现有效的矩形.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function
#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Factory for the blank GH_Rectangle item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Rectangle
      Return New GH_Rectangle()
    End Function
    ''' <summary>
    ''' Only a Rectangle3d structure is converted here. Any other object returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Rectangle
      If (TypeOf (data) Is Rectangle3d) Then Return New GH_Rectangle(DirectCast(data, Rectangle3d))
      Return Nothing
    End Function
    ''' <summary>
    ''' A Nothing from the getter counts as the user cancelling.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
      value = Getters.GH_RectangleGetter.GetRectangle()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Cancels on Nothing or on an empty list, so success always carries at least one rectangle.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Rectangle)) As GH_GetterResult
      values = Getters.GH_RectangleGetter.GetRectangles()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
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
    ''' Delegates the bounds to the base helper rather than unioning rectangle boxes here.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Rectangles are curves only, so the mesh pass draws nothing.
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
    ''' attributes. The ids it created are added to the caller's list, which keeps any ids already
    ''' there.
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

    ''' <summary>
    ''' Returns a new Guid parsed from the same constant text on each call, so every instance shares
    ''' one type identity.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{ABF9C670-5462-4cd8-ACB3-F1AB0256DBF3}")
      End Get
    End Property
  End Class
End Namespace
