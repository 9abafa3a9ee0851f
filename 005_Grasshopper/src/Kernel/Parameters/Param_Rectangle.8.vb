' Defines the Rectangle parameter, which holds GH_Rectangle values that can be persisted, picked
' in the Rhino viewport, previewed as wires and baked into a Rhino document. Values reach it from
' upstream connections, from PreferredCast when the raw object is a Rectangle3d, or from the
' singular and plural prompts that call GH_RectangleGetter. The preview members and both
' BakeGeometry overloads read the collected data in m_data, so they reflect whatever was last
' collected.
Imports GH_IO.Serialization

Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Runtime
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Implements the preview and bake interfaces on top of the persistent parameter base, and keeps
  ''' its own hidden flag for previews.
  ''' </summary>
  Public Class Param_Rectangle
    Inherits GH_PersistentParam(Of GH_Rectangle)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Constructor"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Rectangle", "Rec", "Represents a collection of 3D Rectangles", "Params", "Geometry"))
      ' Previews start visible; the Hidden property is the only other place this field changes.
      m_hidden = False
    End Sub
#End Region

#Region "Instantiate"
    Protected Overrides Function InstantiateT() As GH_Rectangle
      Return New GH_Rectangle
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Rectangle
      ' Only a Rectangle3d is wrapped directly; any other object yields Nothing, so no preferred
      ' conversion is offered for it.
      If (TypeOf data Is Rectangle3d) Then Return New GH_Rectangle(CType(data, Rectangle3d))
      Return Nothing
    End Function
#End Region

#Region "Prompt"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
      value = GH_RectangleGetter.GetRectangle
      ' A Nothing result from the getter is reported as cancel instead of success.
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Rectangle)) As GH_GetterResult
      values = GH_RectangleGetter.GetRectangles
      ' Both a Nothing list and an empty list count as cancel, so picking zero rectangles is not
      ' reported as success.
      If values Is Nothing OrElse values.Count = 0 Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function
#End Region

#Region "UI/Appearance"
    Public Overloads Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Rectangle_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html_ As New GH_HtmlFormatter(Me)
      html_.Title = "Rectangle parameter"
      html_.Description = "Represents a collection of Rectangle primitives. Rectangles are stored as parametric (non-nurbs) curves internally and can thus not be linked to rectangular curve objects in the Rhino model since rectangles in Rhino are not guaranteed to remain rectangles; both linear transforms and morphs might turn them into parallelograms or nurbs curves. <BR> <BR> " & lf & "Rectangle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html_.ContactURI = "info@developer.example"

      html_.AddRemark("Rectangles always have a domain from zero to four.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html_.AddRemark("Rectangles can instantiate themselves from other parametric rectangles and from rectangular curves. Although Rectangle parameters do not accept Rhino object references, they are able to recognize rectangular nurbs curves when they are offered as input. This means you can sometimes feed rectangles through components that accept and output curve geometry and still end up with valid rectangles on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html_.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html_.HtmlFormat
    End Function
#End Region

#Region "Viewport Previews"
    Private m_hidden As Boolean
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
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Rectangles are curves, so there is nothing to shade here; only DrawViewportWires draws
    ''' anything.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Nothing
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the collected data is not empty.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing as the attributes, which the other overload replaces with the document's
      ' default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      Dim id As Guid
      ' Null slots are skipped, and an id is appended only when baking the item succeeds, so
      ' obj_ids can gain fewer entries than there are items. The single id variable is reused and
      ' written by each BakeGeometry call.
      For Each item As IGH_BakeAwareData In m_data
        If item Is Nothing Then Continue For
        If item.BakeGeometry(doc, att, id) Then
          obj_ids.Add(id)
        End If
      Next
    End Sub
#End Region
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Fixed identifier for this parameter type; it has to stay the same from one run to the
        ' next.
        Return New Guid("{ABF9C670-5462-4cd8-ACB3-F1AB0256DBF3}")
      End Get
    End Property
  End Class
End Namespace
