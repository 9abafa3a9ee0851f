' Holds straight line segments as GH_Line items, picked in Rhino through GH_LineGetter. They can
' be previewed as wires and baked. The preview box, the bake check and baking all read m_data, the
' parameter's collected data. The shared LineThroughBox helper stretches or trims a line to the
' stretch of it that a bounding box covers.
Imports Grasshopper
Imports Grasshopper.Kernel
Imports GH_IO
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom


Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq


Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Line
    Inherits GH_PersistentParam(Of GH_Line)
    Implements IGH_BakeAwareObject, IGH_PreviewObject

    ''' <summary>
    ''' Backing store for Hidden; starts as false.
    ''' </summary>
    Private m_hidden As Boolean = False

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("直线", "Line", "包含一组直线段", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Line
      Return New GH_Line()
    End Function


    ''' <summary>
    ''' Only a Rhino Line struct is wrapped directly; any other input returns Nothing from this
    ''' method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Line
      If TypeOf data Is Line Then
        Return New GH_Line(CType(data, Line))
      End If
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{8529DBDF-9B6F-42e9-8E1F-C7A2BDE56A70}")
      End Get
    End Property


    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "直线"
      End Get
    End Property


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Line_24x24
      End Get
    End Property

    ''' <summary>
    ''' A Nothing from the line getter means the pick ended without a line and is reported as
    ''' cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As GH_GetterResult
      value = GH_LineGetter.GetLine()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function


    ''' <summary>
    ''' Replaces the caller's list with the getter's list instead of adding to it; a null or empty
    ''' result counts as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Line)) As GH_GetterResult
      values = GH_LineGetter.GetLines()
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' 帮助页面内容
    ''' </summary>
    ''' <returns></returns>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      html.Title = "直线（Line）参数"
      html.Description = "表示一组基础直线。直线在内部存储为参数（非nurbs）曲线，因此不能链接到Rhino模型中的线性曲线对象，因为Rhino中的直线不能保证保持为直线。<BR> <BR>" & Environment.NewLine & "直线参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
      html.ContactURI = "developer@vendor.example"
      html.AddRemark("直线的区间总是零到壹(0.0 ~ 1.0)。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("请注意，直线被某些电池视为有限段，而被其他电池视为无限段。如有疑问，请阅读这些电池的帮助主题。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("直线可以从其他参数化直线和线性曲线实例化。虽然直线参数不接受Rhino对象引用，但是当它们的输入端被连入时，它们能够识别线性nurbs曲线。这意味着你有时可以通过输出曲线几何体的电池来提供直线，并在直线参数输出端仍然会出现有效的直线。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Projects all eight box corners onto the infinite line with ClosestParameter and keeps the
    ''' smallest and largest parameter, so the result spans the box's shadow on the line, even when
    ''' the line misses the box. For P from (0,0,0) to (1,0,0) and a box from (-2,-1,-1) to (3,1,1),
    ''' the parameters range from -2 to 3, giving (-2,0,0) to (3,0,0) in P's direction.
    ''' </summary>
    Public Shared Function LineThroughBox(ByVal P As Line, ByVal B As BoundingBox) As Line
      If Not P.IsValid Then Return Line.Unset
      If Not B.IsValid Then Return Line.Unset
      Dim t As Double() = New Double(7) {}
      t(0) = P.ClosestParameter(B.PointAt(0, 0, 0))
      t(1) = P.ClosestParameter(B.PointAt(1, 0, 0))
      t(2) = P.ClosestParameter(B.PointAt(1, 1, 0))
      t(3) = P.ClosestParameter(B.PointAt(0, 1, 0))
      t(4) = P.ClosestParameter(B.PointAt(0, 0, 1))
      t(5) = P.ClosestParameter(B.PointAt(1, 0, 1))
      t(6) = P.ClosestParameter(B.PointAt(1, 1, 1))
      t(7) = P.ClosestParameter(B.PointAt(0, 1, 1))
      ' Starting at the extreme values makes the first corner set both the minimum and the
      ' maximum.
      Dim u(1) As Double
      u(0) = [Double].MaxValue
      u(1) = [Double].MinValue
      For i As Integer = 0 To 7
        u(0) = Math.Min(u(0), t(i))
        u(1) = Math.Max(u(1), t(i))
      Next
      Return New Line(P.PointAt(u(0)), P.PointAt(u(1)))
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Joins the boxes of valid, non-null lines only; empty data returns BoundingBox.Empty.
    ''' </summary>
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Dim box As BoundingBox = BoundingBox.Empty
        If m_data.IsEmpty Then Return box
        For Each line As GH_Line In m_data.NonNulls
          If Not line.IsValid Then Continue For
          box.Union(line.Boundingbox)
        Next
        Return box
      End Get
    End Property

    ''' <summary>
    ''' Lines have no surfaces, so there is nothing to draw in the mesh pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Me.Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' True whenever data exists, even if every item is null; BakeGeometry skips those items.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' Passes Nothing for the attributes, so the document's default attributes are used.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Me.BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Null items are skipped, and an id is added only when the item reports a successful bake.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes
      For Each item As IGH_BakeAwareData In m_data
        If item Is Nothing Then Continue For
        Dim id As Guid
        If item.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
  End Class

End Namespace
