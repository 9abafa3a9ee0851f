' Defines a Grasshopper parameter that holds GH_Arc values. It turns incoming Rhino Arc structures
' into them, lets the user pick one or many arcs in Rhino as persistent data, and can bake and
' preview its contents. Baking walks the stored items and collects the identifiers of the objects
' added to the document. Preview builds a bounding box from the valid, non-null arcs and draws
' only wires. The interface BakeGeometry passes Nothing for the attributes, and the second
' overload replaces that with the document defaults.
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Rhino.DocObjects

Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Arc
    Inherits GH_PersistentParam(Of GH_Arc)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    ''' <summary>
    ''' Passes the display name, nickname, description, category and subcategory to the base in one
    ''' instance description.
    ''' </summary>
    Public Sub New()
      MyBase.New( New GH_InstanceDescription( "Circular Arc", "Arc", "Represents a collection of 3D Arcs", "Params", "Geometry" ) )
    End Sub

    Protected Overrides Function InstantiateT() As GH_Arc
      Return New GH_Arc()
    End Function
    ''' <summary>
    ''' Only a Rhino.Geometry.Arc value is wrapped here; for any other input this returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Arc
      If (TypeOf data Is Rhino.Geometry.Arc) Then Return New GH_Arc(DirectCast(data, Rhino.Geometry.Arc))
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{04D3EACE-DEAA-475e-9E69-8F804D687998}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
      End Get
    End Property

    ''' <summary>
    ''' Asks the arc getter for one arc and reports cancel when it yields Nothing, so a dismissed
    ''' prompt leaves no value.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
      value = Getters.GH_ArcGetter.GetArc()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Cancel is reported both for Nothing and for an empty list, so a selection with zero arcs
    ''' counts as cancelled.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Arc)) As GH_GetterResult
      values = Getters.GH_ArcGetter.GetArcs()
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Builds the help page by filling a formatter with a title, a description and two remarks,
    ''' then returns its HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim S As New GUI.HTML.GH_HtmlFormatter(Me)
      S.Title = "Arc parameter"
      S.Description = "Represents a collection of Circular Arc primitives. Arcs are stored as parametric (non-nurbs) curves internally and can thus not be linked to arc-like curve objects in the Rhino model since arcs in Rhino are not guaranteed to remain arcs; both linear transforms and morphs might turn them into elliptical arcs or nurbs curves. <BR> <BR> " & lf & _
                      "Arc parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      S.ContactURI = "support@plugin-vendor.example"

      S.AddRemark("Arcs can instantiate themselves from other parametric circles and arcs and from arc-like curves. Although Arc parameters do not accept Rhino object references, they are able to recognize arc-like nurbs curves when they are offered as input. This means you can sometimes feed arcs and circles through components that accept and output curve geometry and still end up with valid arcs on the other end.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      S.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return S.HtmlFormat()
    End Function

    ''' <summary>
    ''' Baking is offered only while the parameter holds at least one item.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Me.BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Bakes each stored item with the given attributes, or with the document's default attributes
    ''' when att is Nothing, and appends the identifier of every successful bake to obj_ids. Failed
    ''' bakes add nothing, so obj_ids can end up shorter than the data.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid))
      If att Is Nothing Then att = doc.CreateDefaultAttributes()

      For Each item In m_data
        Dim bake As IGH_BakeAwareData = DirectCast(item, IGH_BakeAwareData)
        ' A null entry casts to Nothing and is skipped here.
        If (bake Is Nothing) Then Continue For

        Dim guid As System.Guid
        If (bake.BakeGeometry(doc, att, guid)) Then
          obj_ids.Add(guid)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Backing field for Hidden; a new parameter starts visible.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Overloads Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Starts from an empty box and returns it untouched when there is no data; otherwise it unions
    ''' the boxes of the non-null, valid arcs. For example, arcs bounded by (0,0,0)-(1,1,0) and
    ''' (2,0,0)-(3,1,0) give (0,0,0)-(3,1,0). If every arc is null or invalid, the box stays empty.
    ''' </summary>
    Public ReadOnly Overloads Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Dim bbox As BoundingBox = BoundingBox.Empty
        If (m_data.IsEmpty) Then Return bbox

        For Each item As GH_Arc In m_data.NonNulls
          If (Not item.IsValid) Then Continue For
          bbox.Union(item.Boundingbox)
        Next
        Return bbox
      End Get
    End Property
    ''' <summary>
    ''' Left empty because arcs are drawn only as wires.
    ''' </summary>
    Public Overloads Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Overloads Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

  End Class
End Namespace
