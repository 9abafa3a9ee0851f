' Defines the Box parameter, which holds oriented boxes as GH_Box values and can store persistent
' (internalized) data. Incoming objects reach PreferredCast, which wraps a raw Rhino Box and
' returns Nothing for anything else. The prompt functions ask the box getter for one box or a
' list, and treat a null or empty answer as cancel. Preview requests go to the base class helpers.
' Baking passes the stored data to GH_BakeUtility and appends the new object ids to the caller's
' list. The name and help strings shown to the user are in Chinese.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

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

  Public Class Param_Box
    Inherits GH_PersistentGeometryParam(Of Grasshopper.Kernel.Types.GH_Box)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("盒子", "Box", "包含一组盒子", "参数", "几何"))
      m_hidden = False
    End Sub
    Protected Overrides Function InstantiateT() As Grasshopper.Kernel.Types.GH_Box
      Return New GH_Box
    End Function
    ''' <summary>
    ''' Only a raw Rhino Box is handled here, so any other input gets Nothing back from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As Grasshopper.Kernel.Types.GH_Box
      If TypeOf data Is Box Then
        Return New Types.GH_Box(DirectCast(data, Box))
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Nothing from the getter is reported as cancel, and any box it returns is reported as
    ''' success.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Grasshopper.Kernel.Types.GH_Box) As GH_GetterResult
      value = Getters.GH_BoxGetter.GetBox()

      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    ''' <summary>
    ''' A null list and an empty list both count as cancel, so success always comes with at least
    ''' one box.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Grasshopper.Kernel.Types.GH_Box)) As GH_GetterResult
      values = Getters.GH_BoxGetter.GetBoxes()

      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Box_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
         .Title = "盒子 参数",
         .Description = "代表一组有方向的<盒子>几何体。" + vbLf + "<盒子>组件能够存储持久数据，您可以通过参数右键菜单设置持久记录（内化数据）。",
         .ContactURI = "https://forum.example/"
       }
      html.AddRemark("<盒子>几何体是一种基础的3D数据类型。与OpenNurbs中的ON_BoundingBox类不同，<盒子>基本体在世界空间中可以具有任何方向。<盒子>由一个平面和三个数值域定义。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("<盒子>参数接受多种格式的数据。当遇到任何非<盒子>类型的几何体时，将使用该对象的世界坐标系包围盒来实例化一个新的<盒子>。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function

    ''' <summary>
    ''' Backed by m_hidden, which the constructor sets to False, so preview starts enabled.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    ''' <summary>
    ''' Always True, so this parameter can always take part in viewport preview.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Recomputed from the current data each time it is read, with no caching here.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' Baking is only offered when the data tree has content; an empty m_data makes this False.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Passes Nothing for the attributes, so the three-argument overload is the only baking path.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' The bake helper is bound to the document that owns this parameter, and it bakes m_data into
    ''' doc using att. Its ids are appended to obj_ids, so ids the caller already holds are kept.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bake As New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(m_data, att, doc)

      obj_ids.AddRange(bake.BakedIds)
    End Sub

    ''' <summary>
    ''' The interface member is implemented with an empty body and is marked obsolete and hidden
    ''' from editors, so calling it adds no render geometry.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    <Obsolete()>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

    ''' <summary>
    ''' A new Guid is built from the same literal on every read, so every instance reports the same
    ''' fixed type identifier; this value must not change.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
      End Get
    End Property
  End Class

End Namespace
