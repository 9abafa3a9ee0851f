' Implements a parameter holding groups of geometry that can be previewed in viewports and baked
' into a Rhino document. Preview and the clipping box are delegated to the shared base helpers.
' Baking hands the stored data to a bake utility bound to the owning document and reports the
' resulting object ids back to the caller.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports My.Resources

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Group
  Inherits GH_Param(Of GH_GeometryGroup)
  Implements IGH_PreviewObject
  Implements IGH_BakeAwareObject
  Implements IGH_RenderAwareObject
    ''' <summary>
    ''' Initializes a new instance of the class.
    ''' </summary>
    Public Sub New()
    MyBase.New(New GH_InstanceDescription("Group", "Grp", "Contains a collection of geometric groups", "Params", "Geometry"))
  End Sub

  Protected Overrides Function InstantiateT() As GH_GeometryGroup
    Return New GH_GeometryGroup
  End Function

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      ' Seventh toolbar tier, shown inside a dropdown.
      Return GH_Exposure.septenary Or GH_Exposure.dropdown
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      Return Res_ObjectIcons.Param_Group_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property TypeName As String
    Get
      Return "Group"
    End Get
  End Property

  ''' <summary>
  ''' Builds the help page for this parameter, including a remark on how failed casts are reported.
  ''' </summary>
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim html As New GH_HtmlFormatter(Me)
    html.Title = "Group parameter"
    html.Description = "Represents a collection of grouped geometry."
        html.ContactURI = "https://discourse.teltera.com/"
    html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    Return html.HtmlFormat()
  End Function

  Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return m_hidden
    End Get
    Set(value As Boolean)
      m_hidden = value
    End Set
  End Property
    Private m_hidden As Boolean = False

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

  Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    Preview_DrawMeshes(args)
  End Sub

  Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    Preview_DrawWires(args)
  End Sub

  Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    ' The attribute-free overload forwards Nothing as the attributes.
    BakeGeometry(doc, Nothing, obj_ids)
  End Sub

    ''' <summary>
    ''' Marked obsolete and hidden from code editors; it adds no render geometry.
    ''' </summary>
    <Obsolete(), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
      'none
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the parameter holds data.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is bound to the document returned by OnPingDocument for this parameter.
      Dim bk As GH_BakeUtility = New GH_BakeUtility(OnPingDocument)
      bk.BakeObjects(m_data, att, doc)
      ' Ids of the created objects are appended to the caller's list rather than replacing its
      ' contents.
      obj_ids.AddRange(bk.BakedIds)
    End Sub

  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{B0851FC0-AB55-47d8-BDDA-CC6306A40176}")
    End Get
  End Property
  End Class
End Namespace
