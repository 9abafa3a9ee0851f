' Defines a persistent parameter that holds rectangle values. It wraps raw Rectangle3d input
' directly, lets the user pick one or more rectangles with an interactive getter, and exposes the
' stored data to viewport preview and baking. The base persistent-param class drives the flow: it
' calls InstantiateT, PreferredCast and the Prompt_ functions while filling its data. The preview
' and bake members read the m_data tree that the base class maintains. Only wires are drawn for
' preview, because DrawViewportMeshes is empty.
Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
Public Class Param_Rectangle
  Inherits GH_PersistentParam(Of GH_Rectangle)
  Implements IGH_PreviewObject, IGH_BakeAwareObject

  Public Sub New()
    ' Named 'Rectangle' with nickname 'Rec', and listed under Params > Geometry.
    MyBase.New(New GH_InstanceDescription("Rectangle", "Rec", "Contains a collection of rectangles", "Params", "Geometry"))
  End Sub

  Public Overrides Sub CreateAttributes()
    ' Swaps in the rectangle-specific attribute object in place of the default one.
    m_attributes = New Param_RectangleAttributes(Me)
  End Sub

  Protected Overrides Function InstantiateT() As GH_Rectangle
    ' Returns a fresh, empty GH_Rectangle for the base class to fill.
    Return New GH_Rectangle
  End Function

  Protected Overrides Function PreferredCast(data As Object) As GH_Rectangle
    ' Only an exact Rectangle3d is wrapped here. Any other input returns Nothing, which means this
    ' direct path declines the value.
    If TypeOf data Is Rhino.Geometry.Rectangle3d Then Return New GH_Rectangle(CType(data, Rhino.Geometry.Rectangle3d))
    Return Nothing
  End Function

  Protected Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
    ' Hands control to the interactive getter. A Nothing result means the user aborted, and that
    ' is reported as cancel.
    value = GH_RectangleGetter.GetRectangle()
    If value Is Nothing Then Return GH_GetterResult.cancel
    Return GH_GetterResult.success
  End Function

  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Rectangle)) As GH_GetterResult
    values = GH_RectangleGetter.GetRectangles()
    ' An empty selection is treated the same as an abort, so success always comes with at least
    ' one rectangle.
    If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
    Return GH_GetterResult.success
  End Function

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Rectangle_24x24
    End Get
  End Property

  Protected Friend Overrides Function HtmlHelp_Source() As String
    ' Builds the help page by filling a formatter with a title, a description and remarks, then
    ' returns its rendered HTML.
    Dim html As New GH_HtmlFormatter(Me)

    html.Title = "Rectangle parameter"
    html.Description = "Represents a collection of Rectangle primitives. Rectangles are stored as parametric (non-nurbs) curves internally and can " & _
    "thus not be linked to rectangular curve objects in the Rhino model since rectangles in Rhino are not guaranteed to remain rectangles; both linear " & _
    "transforms and morphs might turn them into parallelograms or nurbs curves. <BR> <BR> " & System.Environment.NewLine & _
    "Rectangle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
    html.ContactURI = "support@maker.example"
    html.AddRemark("Rectangles always have a domain from zero to four.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    html.AddRemark("Rectangles can instantiate themselves from other parametric rectangles and from rectangular curves. Although Rectangle parameters do not accept Rhino object references, " & _
    "they are able to recognize rectangular nurbs curves when they are offered as input. This means you can sometimes feed rectangles through components that accept and output curve geometry and still end " & _
    "up with valid rectangles on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Return html.HtmlFormat
  End Function


#Region "IGH_PreviewObject Members"
  ''' <summary>
  ''' Holds the preview visibility flag. In this class it is read and written only through the
  ''' Hidden property.
  ''' </summary>
  Private m_hidden As Boolean = False
  Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
    Get
      Return m_hidden
    End Get
    Set(ByVal value As Boolean)
      m_hidden = value
    End Set
  End Property
  Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
    Get
      Return True
    End Get
  End Property
  Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
    Get
      ' Computed by the base helper over the stored data, so the viewport can fit every stored
      ' rectangle.
      Return Preview_ComputeClippingBox()
    End Get
  End Property
  ''' <summary>
  ''' Left empty, so rectangles add no mesh preview, only the wires drawn below.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
  End Sub
  Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    Preview_DrawWires(args)
  End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
  Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
    Get
      ' Baking is offered only when the data tree holds at least one item.
      Return (Not m_data.IsEmpty)
    End Get
  End Property
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    ' Forwards with Nothing as the attributes, which the three-argument overload replaces with the
    ' document defaults.
    BakeGeometry(doc, Nothing, obj_ids)
  End Sub
  Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
    ' One attributes object is shared by every item baked in this call.
    If att Is Nothing Then att = doc.CreateDefaultAttributes()

    For Each obj As IGH_BakeAwareData In m_data
      ' Null entries in the tree are skipped rather than baked.
      If obj Is Nothing Then
        Continue For
      End If

      Dim id As Guid
      ' Only a successful bake adds its new object id. So obj_ids can end up shorter than the item
      ' count, and it is appended to, not cleared.
      If obj.BakeGeometry(doc, att, id) Then
        obj_ids.Add(id)
      End If
    Next
  End Sub
#End Region

  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      ' Fixed identifier that links saved documents to this parameter type. Changing it would
      ' break that link.
      Return New Guid("{ABF9C670-5462-4cd8-ACB3-F1AB0256DBF3}")
    End Get
  End Property

End Class


End Namespace
