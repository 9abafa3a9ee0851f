' Provides the Line parameter, which stores GH_Line values, draws them as viewport wires, bakes
' them into a Rhino document and can be published to the remote control panel. Command-line entry
' is handed to GH_LineGetter. On-canvas editing comes from Param_LineAttributes, which attaches a
' gumball to each persistent line. Preview bounds and baking both read m_data, so they follow
' whatever data the parameter currently carries. LineThroughBox is a standalone helper that
' stretches or trims a line to span the projections of a box's corners.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports My.Resources
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Grasshopper.Getters
Imports Rhino.UI

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a persistent single or list of Line objects.
  ''' </summary>
  Public Class Param_Line
    Inherits GH_PersistentParam(Of GH_Line)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IRcpAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Line class, 
    ''' which is defined by its name, nickname, description, 
    ''' category and subcategory in the Grasshopper's toolbar.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Line", "Line", "Contains a collection of line segments", "Params", "Geometry"))
    End Sub

    Public Overrides Sub CreateAttributes()
      ' Swaps in attributes that let persistent lines be edited with gumballs.
      m_attributes = New Param_LineAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As GH_Line
      Return New GH_Line()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Line
      ' Only a RhinoCommon Line is wrapped directly; other data returns Nothing here.
      If TypeOf (data) Is Line Then Return New GH_Line(CType(data, Line))
      Return Nothing
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{8529DBDF-9B6F-42e9-8E1F-C7A2BDE56A70}")
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Line"
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_Line_24x24
      End Get
    End Property

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As GH_GetterResult
      ' A Nothing result from the getter means the user cancelled.
      value = GH_LineGetter.GetLine()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Line)) As GH_GetterResult
      values = GH_LineGetter.GetLines()
      ' Both Nothing and an empty list count as cancel, so success always carries at least one
      ' line.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim HTML As New GH_HtmlFormatter(Me) With {
      .Title = "Line parameter",
      .Description = "Represents a collection of Line primitives. Lines are stored as parametric (non-nurbs) curves internally and can thus not be linked to linear curve objects in the Rhino model since lines in Rhino are not guaranteed to remain lines. <BR> <BR>" & Global.System.Environment.NewLine & "Line parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
      .ContactURI = "https://forum.example/"
      }
      HTML.AddRemark("Lines always have a domain from zero to one (0.0 ~ 1.0).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Note that lines are treated as finite segments by some components and as infinite rays by others. Read the help topics of these components when in doubt.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("Lines can instantiate themselves from other parametric lines and from linear curves. Although Line parameters do not accept Rhino object references, they are able to recognize linear nurbs curves when they are offered as input. This means you can sometimes feed lines through components that accept and output curve geometry and still end up with valid lines on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      HTML.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return HTML.HtmlFormat()
    End Function

#Region "IGH_PreviewObject"

    ''' <summary>
    ''' Backing field for Hidden; the Shadows property keeps its own flag rather than the base
    ''' class's.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Shadows Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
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
        ' Starts empty and grows by the box of each valid, non-null line; with no data or only
        ' invalid lines, the empty box is returned.
        Dim bbox = BoundingBox.Empty
        If m_data.IsEmpty Then Return bbox

        For Each ghLine As GH_Line In m_data.NonNulls
          If ghLine.IsValid Then
            bbox.Union(ghLine.Boundingbox)
          End If
        Next

        Return bbox
      End Get
    End Property
    ''' <summary>
    ''' Lines have no mesh preview, so this draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wire drawing is left to the base class helper.
      Preview_DrawWires(args)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Bakes with Nothing as attributes by deferring to the overload below.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered whenever m_data is not empty.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The bake helper is tied to the document that owns this parameter.
      Dim bake As New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(m_data, att, doc)
      ' Ids of the newly created Rhino objects are appended to the caller's list, which must not
      ' be Nothing.
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region

#Region "IRcpAwareObject"
    ''' <summary>
    ''' Return a wrapper around this IGH_Param for publishing as a Rcp Item
    ''' </summary>
    Public Function PublishRcpItem() As Grasshopper.GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      ' Wraps this parameter in the generic publishing proxy of its base class.
      Return New GH_PersistentParam(Of GH_Line).GH_PersistentParamPublishProxy(Me)
    End Function
#End Region

    '''<summary>
    '''Extends line P until it passes through all eight corners of bounding box B.
    '''</summary>
    Public Shared Function LineThroughBox(P As Line, B As BoundingBox) As Line
      ' Either an invalid line or an invalid box gives Line.Unset.
      If Not P.IsValid Then
        Return Line.Unset
      End If

      If Not B.IsValid Then
        Return Line.Unset
      End If

      Dim t_values(7) As Double

      ' Each corner is projected onto the infinite extension of P, giving its parameter along P.
      t_values(0) = P.ClosestParameter(B.PointAt(0, 0, 0))
      t_values(1) = P.ClosestParameter(B.PointAt(1, 0, 0))
      t_values(2) = P.ClosestParameter(B.PointAt(1, 1, 0))
      t_values(3) = P.ClosestParameter(B.PointAt(0, 1, 0))
      t_values(4) = P.ClosestParameter(B.PointAt(0, 0, 1))
      t_values(5) = P.ClosestParameter(B.PointAt(1, 0, 1))
      t_values(6) = P.ClosestParameter(B.PointAt(1, 1, 1))
      t_values(7) = P.ClosestParameter(B.PointAt(0, 1, 1))

      ' Starting at MaxValue and MinValue lets the first corner set both bounds.
      Dim new_Range() As Double = {Double.MaxValue, Double.MinValue}
      Dim i As Int32

      ' Keeps the smallest and largest corner parameters; the new line runs between them in P's
      ' direction, so it can be longer or shorter than P.
      For i = 0 To 7
        new_Range(0) = Math.Min(new_Range(0), t_values(i))
        new_Range(1) = Math.Max(new_Range(1), t_values(i))
      Next

      ' Example: P from (0,0,0) to (1,0,0) and a box from (0,0,0) to (4,2,2) give parameters 0 and
      ' 4, so the result runs from (0,0,0) to (4,0,0).
      Return New Line(P.PointAt(new_Range(0)), P.PointAt(new_Range(1)))
    End Function

  End Class


End Namespace
