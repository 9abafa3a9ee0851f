' Defines the Brep parameter, which holds boundary-representation geometry as persistent or
' upstream data, picks it from the Rhino document, draws it in the viewport and bakes it back.
' Command-line picking goes through GH_BrepGetter, and a null or empty pick is reported as cancel.
' The preview and bake members both work from the parameter's collected data. Preview draws meshes
' and wires through the base helpers. Both bake overloads end in one routine that uses
' GH_BakeUtility and reports the new object ids.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports Grasshopper.Getters
Imports Grasshopper.GUI

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a <see cref="GH_Brep"/> parameter.
  ''' </summary>
  Public Class Param_Brep
    Inherits GH_PersistentGeometryParam(Of GH_Brep)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

#Region " Construction "

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Brep", "Brep", "包含一组Breps" & ChrW(&HA0) & "(边界表示)", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Brep
      Return New GH_Brep
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Brep
      ' Only a Brep instance is wrapped directly here; any other input returns Nothing from this
      ' method.
      If TypeOf data Is Brep Then Return New GH_Brep(DirectCast(data, Brep))
      Return Nothing
    End Function

#End Region

#Region " Value Boundary Display "

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Brep) As GH_GetterResult
      ' The getter returns Nothing when nothing is picked, and that maps to cancel.
      value = GH_BrepGetter.GetBrep
      If (value Is Nothing) Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Brep)) As GH_GetterResult
      values = GH_BrepGetter.GetBreps
      ' An empty selection is treated the same as a missing one.
      If (values Is Nothing OrElse values.Count = 0) Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

#End Region

#Region " UI Methods "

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

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim S As New HTML.GH_HtmlFormatter(Me) With {
          .Title = "Brep参数",
          .Description = "表示一组 <a/ href=""http://en.wikipedia.org/wiki/Boundary_representation"" target=""_blank"">Brep几何体</a>。Brep意为““边界表示(Boundary REPresentation)””，Rhino的全部曲面和多重曲面都是Brep。若一个Brep只有一个面，它被认为是Grasshopper中的曲面.",
          .ContactURI = "https://discourse.teltera.com/"
      }
      S.AddRemark("Brep数据可以从Grasshopper网络中的其他电池继承，也可以在Rhino模型中引用对象。若你引用现有的(多重)曲面，则该Grasshopper网络将依赖于你当前的Rhino模型.", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("Brep几何体可以从其他Brep、曲面、球体和方盒实例化.", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", HTML.GH_HtmlFormatterPalette.Black, HTML.GH_HtmlFormatterPalette.White)

      Return S.HtmlFormat
    End Function

#End Region

#Region " IGH_PreviewObject Members "

    ''' <summary>
    ''' Backs Hidden; the preview is shown by default.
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
        ' Recomputed from the current data on every read.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Breps are drawn in both the shaded mesh pass and the wire pass.
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' Adds no render geometry.
    ''' </summary>
    <Obsolete, ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region " IGH_BakeAwareObject "

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the collected data tree is not empty.
        Return Not (m_data.IsEmpty)
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Delegates with Nothing attributes to the full overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The bake utility is built for this object's owning document. The ids of the objects it
      ' adds are appended to obj_ids, keeping any entries the caller already put there.
      Dim bake As New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}")
      End Get
    End Property

  End Class
End Namespace
