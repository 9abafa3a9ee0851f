' Defines the Brep parameter, which holds Brep geometry as GH_Brep values and supports persistent
' data, viewport preview and baking. PreferredCast wraps raw Breps. It also converts extrusions
' and SubDs that reference Rhino objects into breps that carry the same reference id. The prompt
' functions use the Brep getter, and a null or empty result counts as cancel. Preview is forwarded
' to base helpers, and baking goes through GH_BakeUtility, which appends the baked ids to the
' caller's list. The name and help strings shown to the user are in Chinese.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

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

  Public Class Param_Brep
    Inherits GH_PersistentGeometryParam(Of Grasshopper.Kernel.Types.GH_Brep)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("多重曲面", "Brep", "包含一组多重曲面", "参数", "几何"))
      m_hidden = False
    End Sub
    Protected Overrides Function InstantiateT() As Grasshopper.Kernel.Types.GH_Brep
      Return New GH_Brep
    End Function
    ''' <summary>
    ''' AndAlso short-circuits, so each DirectCast runs only after its TypeOf test has passed.
    ''' Extrusions and SubDs without a reference fall through to Nothing, as does any other type.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As Grasshopper.Kernel.Types.GH_Brep
      If TypeOf data Is Brep Then
        Return New Types.GH_Brep(DirectCast(data, Brep))
      ElseIf TypeOf data Is Types.GH_Extrusion AndAlso DirectCast(data, Types.GH_Extrusion).IsReferencedGeometry Then
        Dim b As Types.GH_Brep = Nothing
        ' The reference id is copied only when the secondary conversion succeeds. b is returned in
        ' either case.
        If GH_Convert.ToGHBrep(data, GH_Conversion.Secondary, b) Then
          b.ReferenceID = DirectCast(data, Types.GH_Extrusion).ReferenceID
        End If
        Return b
      ElseIf TypeOf data Is Types.GH_SubD AndAlso DirectCast(data, Types.GH_SubD).IsReferencedGeometry Then
        Dim b As Types.GH_Brep = Nothing
        ' A converted SubD keeps its source's ReferenceID, so the brep remains linked to the same
        ' Rhino object id.
        If GH_Convert.ToGHBrep(data, GH_Conversion.Secondary, b) Then
          b.ReferenceID = DirectCast(data, Types.GH_SubD).ReferenceID
        End If
        Return b
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' A Nothing result from the getter becomes cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Grasshopper.Kernel.Types.GH_Brep) As GH_GetterResult
      value = Getters.GH_BrepGetter.GetBrep()

      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    ''' <summary>
    ''' A null or empty list becomes cancel, so success means at least one brep was picked.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Grasshopper.Kernel.Types.GH_Brep)) As GH_GetterResult
      values = Getters.GH_BrepGetter.GetBreps()

      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' Places the parameter in the tertiary exposure group.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Brep_24x24
      End Get
    End Property
    ''' <summary>
    ''' Builds the help page from a description with an HTML anchor and three remarks in black on
    ''' white.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
         .Title = "多重曲面 参数",
         .Description = "代表一组<a/ href=""http://en.wikipedia.org/wiki/Boundary_representation"" target=""_blank"">Brep</a>几何体。" + vbLf +
                        " Brep 是""边界表示""（Boundary REPresentation）的缩写，Rhino 中的所有曲面和多重曲面都是 Brep。如果一个多重曲面只有一个面，在 Grasshopper 中则被视为曲面。",
         .ContactURI = "https://forum.example/"
       }
      html.AddRemark("Brep 数据既可从 Grasshopper 网络内的其他组件继承，也可引用 Rhino 模型中的现有对象。若引用现有的（多重）曲面，此 Grasshopper 网络将与当前 Rhino 模型产生依赖关系。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Brep 几何体可从其他 Brep、曲面、球体和盒子实例化生成。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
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
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Computed from the current data on every read, with no caching here.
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
    ''' An empty body that is hidden and obsolete, so it adds no render geometry.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    <Obsolete()>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when m_data has content.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Bakes m_data into doc with att through a helper bound to the owning document, and appends
    ''' the new ids to obj_ids.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bake As New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(m_data, att, doc)

      obj_ids.AddRange(bake.BakedIds)
    End Sub

    ''' <summary>
    ''' The type identifier is a fixed literal and must not change.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}")
      End Get
    End Property
  End Class

End Namespace
