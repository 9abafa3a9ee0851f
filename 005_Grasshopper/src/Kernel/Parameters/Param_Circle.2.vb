' Defines the circle parameter, which holds parametric circles as persistent or upstream data,
' picks them on the Rhino command line, previews them as wires and bakes them into a Rhino
' document. Picking goes through GH_CircleGetter, and a null or empty result becomes cancel. The
' preview members rely on the base class to compute the clipping box and draw wires, while the
' mesh pass is left empty. Both bake overloads share one routine that hands the collected data to
' GH_BakeUtility and returns the new ids through the caller's list.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper.GUI
Imports Grasshopper.Getters
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a <see cref="Circle"/> parameter.
  ''' </summary>
  Public Class Param_Circle
    Inherits GH_PersistentParam(Of GH_Circle)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region " Constructors "

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("圆", "Circle", "包含一组圆", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Circle
      Return New GH_Circle
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Circle
      ' Only a Rhino.Geometry.Circle value is wrapped directly here; any other input returns
      ' Nothing from this method.
      If TypeOf data Is Circle Then Return New GH_Circle(DirectCast(data, Circle))
      Return Nothing
    End Function

#End Region

#Region " Value Boundary Display "

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Circle) As GH_GetterResult
      ' Nothing from the getter means no circle was obtained, and that maps to cancel.
      value = GH_CircleGetter.GetCircle()
      If (value Is Nothing) Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Circle)) As GH_GetterResult
      values = GH_CircleGetter.GetCircles()
      ' Both Nothing and an empty list report cancel, so a success always carries at least one
      ' circle.
      If (values Is Nothing OrElse values.Count = 0) Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

#End Region

#Region " User Interface "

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

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim S As New HTML.GH_HtmlFormatter(Me) With {
          .Title = "圆(Circle)参数",
          .Description = "表示一组基础圆。圆在内部存储为参数(非nurbs)曲线，" &
                          "因此不能链接到Rhino模型中的圆形曲线对象，因为Rhino中的圆不能保证保持圆; " &
                          "线性变换和变形都可能会将它们变成椭圆曲线或nurbs曲线。<BR> <BR>" & Environment.NewLine &
                          "圆参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。",
          .ContactURI = "https://discourse.teltera.com/"
      }
      S.AddRemark("圆的区间总是从零到2π(0.0〜2.0*Pi)。", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("圆可以从其他参数化圆和圆弧曲线中实例化。虽然圆参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别圆nurbs曲线。" &
                  "这意味着你有时可以通过输出曲线几何体的电池来提供圆，并且在圆参数输出端仍然会出现有效的圆。", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)

      S.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      Return S.HtmlFormat
    End Function

#End Region

#Region " IGH_PreviewObject Members "

    ''' <summary>
    ''' Backs Hidden; the preview starts visible.
    ''' </summary>
    Private m_hidden As Boolean = False

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal Value As Boolean)
        m_hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Computed from the current data on each access.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Do nothing
    End Sub
    ''' <summary>
    ''' Circles are drawn only in the wire pass, since the mesh pass above draws nothing.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region " IBakeAwareObject "

    ''' <summary>
    ''' Gets a value indicating that something can indeed by baked.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True as soon as the collected data tree holds anything.
        Return Not (m_data.IsEmpty)
      End Get
    End Property

    ''' <summary>
    ''' Bakes the geometry of this object to a Rhino document (without attributes).
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' GH_BakeUtility is built for the owning document. Its baked ids are added to obj_ids, which
      ' keeps whatever the caller already put there.
      Dim bake As New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
      End Get
    End Property
  End Class
End Namespace
