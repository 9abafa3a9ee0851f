' Defines the parameter that holds Breps. Rhino Brep objects are wrapped as GH_Brep, or the user
' picks them in Rhino through the Brep getter. Collected items sit in the base class's m_data
' tree. That tree is the one source for preview, which draws both shaded meshes and wires, for the
' bake-capability check, and for baking each item into a Rhino document while gathering the new
' object ids.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a BREP geometric parameter in the Grasshopper framework.
  ''' </summary>
  Public Class Param_Brep
    Inherits GH_PersistentGeometryParam(Of GH_Brep)
    Implements IGH_BakeAwareObject, IGH_PreviewObject

#Region "Constructor"

    ''' <summary>
    ''' Create a new instance of the brep parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Brep", "Brep", "包含一组Breps (边界表示)", "Params", "Geometry"))
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Function InstantiateT() As GH_Brep
      ' Returns a new, empty GH_Brep on every call.
      Return New GH_Brep()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Brep
      ' Only an actual Brep instance is wrapped directly. Other inputs, including Nothing, fail
      ' the TypeOf test and return Nothing.
      If (TypeOf (data) Is Brep) Then
        Return New GH_Brep(CType(data, Brep))
      End If

      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Brep) As GH_GetterResult
      ' The getter returns Nothing when no Brep was picked, and that becomes cancel.
      value = GH_BrepGetter.GetBrep()
      If (value Is Nothing) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Brep)) As GH_GetterResult
      values = GH_BrepGetter.GetBreps()
      ' Cancel covers both a null list and an empty one, so a success never hands back zero Breps.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

#End Region

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Brep_24x24
      End Get
    End Property
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {.Title = "Brep参数", .Description = "表示一组 <a/ href=""http://en.wikipedia.org/wiki/Boundary_representation"" target=""_blank"">Brep几何体</a>。Brep意为""边界表示（Boundary REPresentation）""，Rhino的全部曲面和多重曲面都是Brep。若一个Brep只有一个面，它被认为是Grasshopper中的曲面。", .ContactURI = "help@params.example"}
      html.AddRemark("Brep数据可以从Grasshopper网络中的其他电池继承，也可以在Rhino模型中引用对象。若你引用现有的（多重）曲面，则该Grasshopper网络将依赖于你当前的Rhino模型。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("Brep几何体可以从其他Brep、曲面、球体和方盒实例化。", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

#Region "IGH_PreviewObject Members"

    ''' <summary>
    ''' Backing store for Hidden. It defaults to False, so Breps are drawn until hidden.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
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
        ' Preview bounds come from the base class.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Breps have faces, so a mesh preview is drawn in addition to the wire preview.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region "IGH_BakeAwareObject Members"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is possible only when at least one item has been collected.
        Return Not (m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with Nothing attributes, which the full overload replaces with document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Default attributes are created once and shared by every item. Null items are skipped, and
      ' an id is added only when that item's own bake returns True.
      If (att Is Nothing) Then att = doc.CreateDefaultAttributes()

      For Each goo As IGH_BakeAwareData In m_data
        If (goo Is Nothing) Then Continue For

        Dim obj_id As Guid
        If (goo.BakeGeometry(doc, att, obj_id)) Then
          obj_ids.Add(obj_id)
        End If
      Next
    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier of this parameter type. A different value would make this a different
        ' type.
        Return New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}")
      End Get
    End Property
  End Class
End Namespace
