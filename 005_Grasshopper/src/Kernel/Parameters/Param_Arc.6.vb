' Defines the circular-arc parameter, which stores arcs as GH_Arc items, wraps raw Rhino Arc
' values offered as input, and prompts the user for one or many arcs. Its collected data in m_data
' is shared by two groups of members. The baking members hand each non-null item to that item's
' own bake routine. The preview members build a clipping box from the valid arcs and draw wires
' through the base class. Preview starts visible because the constructor clears m_hidden.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Rhino.Display
Imports Rhino.Geometry
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
''' <summary>
''' Provides a Grasshopper Arc parameter.
''' </summary>
Public Class Param_Arc
  Inherits GH_PersistentParam(Of GH_Arc)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region " Constructors "
  ''' <summary>
  ''' Initializes a new instance of a parameter.
  ''' </summary>
  Public Sub New()
    ' Name, nickname, description, category and subcategory go to the base class, which places the
    ' parameter under Params > Geometry.
    MyBase.New(New GH_InstanceDescription("Circular Arc", "Arc", "Contains a collection of circular arcs", "Params", "Geometry"))
    ' Cleared so that arcs in this parameter appear in the viewport preview by default.
    m_hidden = False
  End Sub
#End Region

  ''' <summary>
  ''' Gets the preferred cast for a piece of input data.
  ''' </summary>
  ''' <param name="data">Input data.</param>
  ''' <returns>Preferred casts, or nothing if there are none.</returns>
  Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Arc
    ' Only a Rhino Arc value is wrapped here; any other input returns Nothing, which reports that
    ' there is no preferred cast.
    If (TypeOf (data) Is Arc) Then
      Return New GH_Arc(DirectCast(data, Arc))
    End If
    Return Nothing
  End Function
  ''' <summary>
  ''' Supplies a blank GH_Arc whenever the base class needs a fresh instance of the stored type.
  ''' </summary>
  Protected Overrides Function InstantiateT() As GH_Arc
    Return New GH_Arc()
  End Function

  ''' <summary>
  ''' This identifier is constant, so every instance reports the same type id.
  ''' </summary>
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
  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Arc_24x24
    End Get
  End Property

#Region " Value Getters "
  ''' <summary>
  ''' The getter returns Nothing when the user aborts, and that is mapped to cancel.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As GH_Arc) As GH_GetterResult
    value = GH_ArcGetter.GetArc()
    If (value Is Nothing) Then Return GH_GetterResult.cancel
    Return GH_GetterResult.success
  End Function
  ''' <returns>A standard getter result, GH_GetterResult.success or GH_GetterResult.cancel.</returns>
  Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Arc)) As GH_GetterResult
    ' A Nothing list and an empty list both count as cancel, so an empty pick is handled the same
    ' way as an aborted one.
    values = GH_ArcGetter.GetArcs()
    If (values Is Nothing) Then Return GH_GetterResult.cancel
    If (values.Count = 0) Then Return GH_GetterResult.cancel
    Return GH_GetterResult.success
  End Function
#End Region

#Region " Component Exposure and Documentation "
  Protected Friend Overrides Function HtmlHelp_Source() As String
    Dim html As New GH_HtmlFormatter(Me)
    html.Title = "Arc parameter"
    html.Description = "Represents a collection of Circular Arc primitives. Arcs are stored as parametric (non-nurbs) curves internally and can thus not be linked " & _
                       "to arc-like curve objects in the Rhino model since arcs in Rhino are not guaranteed to remain arcs; both linear transforms and morphs " & _
                       "might turn them into elliptical arcs or nurbs curves. <BR> <BR> " & Environment.NewLine & _
                       "Arc parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."

    html.ContactURI = "info@plugin-vendor.example"

    html.AddRemark("Arcs can instantiate themselves from other parametric circles and arcs and from arc-like curves. Although Arc parameters do not accept Rhino " & _
                   "object references, they are able to recognize arc-like nurbs curves when they are offered as input. This means you can sometimes feed arcs and " & _
                   "circles through components that accept and output curve geometry and still end up with valid arcs on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Return html.HtmlFormat()
  End Function
#End Region

#Region "Baking"
  ''' <summary>
  ''' Baking is offered only while the parameter holds at least one item.
  ''' </summary>
  Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      Return Not Me.m_data.IsEmpty
    End Get
  End Property
  Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    ' Passes Nothing for the attributes, so the overload below falls back to document defaults.
    Me.BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    ' When no attributes are supplied, the document defaults are used, so every baked object
    ' receives some attributes.
    If (att Is Nothing) Then att = doc.CreateDefaultAttributes()
    ' Each item is treated as IGH_BakeAwareData. Null entries are skipped, and only successful
    ' bakes add an id, so obj_ids can end up shorter than the data count.
    For Each element As IGH_BakeAwareData In Me.m_data
      Dim obj_id As Guid
      If (element Is Nothing) Then Continue For
      If element.BakeGeometry(doc, att, obj_id) Then obj_ids.Add(obj_id)
    Next
  End Sub
#End Region

#Region " Previewing "
  Public Overloads Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return Me.m_hidden
    End Get
    Set(ByVal value As Boolean)
      Me.m_hidden = value
    End Set
  End Property
  Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return (True)
    End Get
  End Property
  Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      ' The box starts as Empty and stays Empty when there is no data.
      Dim box As BoundingBox = Rhino.Geometry.BoundingBox.Empty
      If (Me.m_data.IsEmpty) Then Return box

      ' NonNulls skips null entries, and invalid arcs are left out so they cannot distort the box.
      For Each arc As GH_Arc In Me.m_data.NonNulls
        If (arc.IsValid) Then box.Union(arc.Boundingbox)
      Next

      Return box
    End Get
  End Property
  ''' <summary>
  ''' Left empty because arcs are curves and have no surfaces to shade.
  ''' </summary>
  Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes

  End Sub
  Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    ' Wire drawing of the stored arcs is delegated to the shared base helper.
    Preview_DrawWires(args)
  End Sub
#End Region

End Class
End Namespace
