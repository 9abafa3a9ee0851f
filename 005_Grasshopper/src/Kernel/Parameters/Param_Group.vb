' Defines a parameter for geometric groups that stores GH_GeometryGroup items in a GH_Param data
' tree. Unlike the geometry parameter, it defines no interactive prompts, casts or unwrapping
' step; new items are plain empty GH_GeometryGroup instances. Preview and bake follow the same
' pattern as the geometry parameter: the hidden flag, the clipping box and the mesh and wire
' drawing defer to base-class preview helpers, and baking sends the whole m_data tree through
' GH_BakeUtility.
Imports System.ComponentModel
Imports System.Drawing
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Provides the basic code for input, output, collection and representation of geometric groups.
  ''' </summary>
  Public Class Param_Group : Inherits GH_Param(Of GH_GeometryGroup)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

#Region " Constructor "
    ''' <summary>
    ''' Initializes a new instance of the Param_Group class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Group", "Grp", "Contains a collection of geometric groups", "Params", "Geometry"))
    End Sub
#End Region

#Region " Custom UI "

    ''' <summary>
    ''' GH_GeometryGroup is a concrete type, so the new item needs no later unwrapping.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_GeometryGroup
      Return New GH_GeometryGroup
    End Function

#End Region

#Region " Menu Items "

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Uses the same tier and dropdown flags as the geometry parameter, so both appear in the
        ' same dropdown group.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

#End Region

#Region " Icon "

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Group_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Group"
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Builds a help page with a title, a description and one remark about failed conversions, and
    ''' returns it as HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim help As GH_HtmlFormatter = New GH_HtmlFormatter(Me)

      help.Title = "Group parameter"
      help.Description = "Represents a collection of grouped geometry."
      help.ContactURI = "https://discourse.teltera.com/"

      help.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return help.HtmlFormat()
    End Function

#Region " IGH_PreviewObject Members "
    ''' <summary>
    ''' Preview flag that starts as False, so groups are drawn until the user hides the parameter.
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
    ''' The box is recomputed from current data on every read.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_RenderAwareObject"

    <Obsolete, EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub
#End Region

    ''' <summary>
    ''' Baking is offered only when the tree holds at least one item.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Convenience overload that bakes with Nothing attributes.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Ids of the baked objects are appended to obj_ids, which must not be Nothing; existing
    ''' entries in the list are kept.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bake As GH_BakeUtility = New GH_BakeUtility(Me.OnPingDocument)
      bake.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is parsed from the same fixed literal on each call, so every call returns an
        ' equal value.
        Return New Guid("{B0851FC0-AB55-47d8-BDDA-CC6306A40176}")
      End Get
    End Property
  End Class
End Namespace
