' Parameter holding centermarks. Data enters in two ways: PreferredCast wraps a Rhino Centermark,
' or the centermark getter prompts the user for one item or several. The stored data, m_data from
' the base, is drawn as viewport wires. Baking passes every item to a bake utility bound to the
' owning document, and the ids it produces are appended to the caller's list.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Rhino.Render
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Not sealed; m_data and the Preview helpers come from the generic persistent geometry base.
  ''' </summary>
  Public Class Param_Centermark
    Inherits GH_PersistentGeometryParam(Of GH_Centermark)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject


#Region "Constructor"
    Public Sub New()
      ' Hands the base the fixed name, nickname, description, category and subcategory strings.
      MyBase.New(New GH_InstanceDescription("Centermark", "Centermark", "Contains a collection of centermarks", "Params", "Geometry"))
    End Sub
#End Region

#Region "Custom UI"
    ''' <summary>
    ''' Returns a new empty goo on each call, so no two callers share one instance.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Centermark
      Return New GH_Centermark()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Centermark
      ' Only a Rhino Centermark is wrapped; any other input, Nothing included, yields Nothing.
      If TypeOf data Is Centermark Then
        Return New GH_Centermark(DirectCast(data, Centermark))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Centermark) As GH_GetterResult
      value = Getters.GH_CentermarkGetter.GetCentermark()
      ' Only a Nothing result from the getter counts as cancel.
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Centermark)) As GH_GetterResult
      values = Getters.GH_CentermarkGetter.GetCentermarks()
      ' A Nothing list and an empty list both count as cancel, so success means values holds at
      ' least one centermark.
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      End If

      Return GH_GetterResult.success
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is parsed from the same literal on every read, so every read compares equal.
        Return New Guid("{71dfdc22-9723-4c6a-a541-a7b25c66b1a2}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Or combines the quarternary exposure level with the dropdown flag.
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Centermark_24x24
      End Get
    End Property

#Region "Menu & Name"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Fills the help page's title and description through the formatter and returns the
      ' formatted markup.
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Centermark parameter",
        .Description = "Represents a collection of centermarks.",
        .ContactURI = "https://forum.example/"
      }

      Return html.HtmlFormat()
    End Function

#End Region

#Region "Params draw"

    ''' <summary>
    ''' Auto-implemented, so it starts False and new instances are previewed.
    ''' </summary>
    Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box is recomputed through the base on every read; nothing is cached here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Centermarks get no mesh preview; drawing happens only in DrawViewportWires.
    ''' </summary>
    Public Overloads Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Overloads Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe and Shaded both use the same wire drawing; any other preview mode draws nothing.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Call Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Call Preview_DrawWires(args)
      End Select
    End Sub

#End Region

    ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True unless the stored data reports itself empty.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards to the three-argument overload with Nothing for the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is bound to the document from OnPingDocument, and all stored items are baked
      ' in one call with the given attributes.
      Dim bake As GH_BakeUtility = New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(m_data, att, doc)
      ' Ids are appended, so entries already in obj_ids are kept.
      obj_ids.AddRange(bake.BakedIds)
    End Sub
  End Class 'end class
End Namespace 'end namespace
