' Implements the parameter for polygon meshes stored as GH_Mesh, built on the persistent geometry
' parameter base. Meshes can be picked in Rhino through GH_MeshGetter. Drawing is split by preview
' mode: shaded faces in the mesh pass, and wires in wireframe mode or in shaded mode when edge
' display is on. The clipping box and drawing come from base-class helpers. Baking sends the
' stored data through GH_BakeUtility and reports the new object ids.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq

Imports System.ComponentModel
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters


Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Provides a base class for mesh parameters.
  ''' Derived classes store the data in Grasshopper.Kernel.Types.GH_Mesh.
  ''' </summary>
  Public Class Param_Mesh
    Inherits GH_PersistentGeometryParam(Of GH_Mesh)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

    Public Sub New()
      ' Hands the display name, nickname, description and grouping to the base class.
      MyBase.New(New GH_InstanceDescription("网格", "Mesh", "包含一组多边形网格", "参数", "几何"))
    End Sub

#Region "IGH_InstanceDescription"

    ''' <summary>
    ''' This region overrides the typical component interface.
    ''' </summary>

    Protected Overrides Function InstantiateT() As GH_Mesh
      Return New GH_Mesh()
    End Function

    ''' <summary>
    ''' Wraps a raw Rhino Mesh directly. Any other input gets Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As [Object]) As GH_Mesh
      If TypeOf data Is Mesh Then
        Return New GH_Mesh(CType(data, Mesh))
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Opens a getter to acquire one mesh.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As GH_GetterResult
      ' A Nothing result from the getter means the user cancelled the pick.
      value = GH_MeshGetter.GetMesh()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Opens a getter to acquire one or more meshes.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Mesh)) As GH_GetterResult
      ' Nothing or an empty selection both count as cancel.
      values = GH_MeshGetter.GetMeshes()
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      End If

      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Tertiary toolbar group.
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Mesh_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {.Title = "网格 参数", .Description = "表示 <a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">网格几何形状</a>的集合。Rhino中的网格只由三角形和四边形组成。网格总是包含一个顶点数组、一个法线数组(每个顶点一个)和面数组。网格可以有选择地包含顶点纹理坐标和颜色。" & vbLf & "网格参数 可以存储持久数据，您可以通过参数菜单设置持久记录（内化数据）。", .ContactURI = "https://discourse.teltera.com/"
      }

      html.AddRemark("网格数据既可继承自 Grasshopper 网络中的其他组件，也可引用 Rhino 模型中的对象。若引用现有网格，当前 Grasshopper 网络将依赖于 Rhino 模型。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("网格的绘制方式与其他对象相同，除非它们设置了伪彩色数据。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("网格可由其他网格或立方体实例化，其余曲面类型对象暂不支持自动网格化。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Preview visibility flag. It is only stored and returned here.
    ''' </summary>
    Private _hidden As Boolean = False
    Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(value As Boolean)
        _hidden = value
      End Set
    End Property
    ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box is computed by the base-class helper rather than here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Faces are drawn only when the document asks for shaded preview and the display pipeline
      ' can shade. In wireframe mode, or on displays without shading, this pass draws nothing.
      If args.Document.PreviewMode = GH_PreviewMode.Shaded AndAlso args.Display.SupportsShading Then
        Preview_DrawMeshes(args)
        Return
      End If
    End Sub

    Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe mode always draws mesh wires. Shaded mode draws them only when the global
      ' mesh-edge setting is on. Any other preview mode draws no wires.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
          Exit Select

        Case GH_PreviewMode.Shaded
          If CentralSettings.PreviewMeshEdges Then
            Preview_DrawWires(args)
          End If
          Exit Select
      End Select
    End Sub
#End Region


    ''' <summary>
    ''' Append the geometry of this parameter to the supplied collection.
    ''' </summary>
    ''' <param name="args">Render Args.</param>
    <Obsolete(), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

    ''' <summary>
    ''' Is this param capable of baking?
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True whenever data exists, even if individual items turn out not to be bakeable.
        Return Not m_data.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' Bake all preview geometry to a Rhino document.
    ''' </summary>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Delegates to the overload with Nothing attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Bake all preview geometry to a Rhino document.
    ''' If an object cannot be baked, it will be silently ignored. 
    ''' </summary>
    ''' <param name="doc">Document to bake to.</param>
    ''' <param name="att">Baking attributes.</param>
    ''' <param name="obj_ids">Baking ids.</param>
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility bakes every item of m_data into doc and collects the ids, which are then
      ' appended to the caller's list.
      Dim bake_utility As New GH_BakeUtility(OnPingDocument())
      bake_utility.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake_utility.BakedIds)
    End Sub

  End Class
End Namespace
