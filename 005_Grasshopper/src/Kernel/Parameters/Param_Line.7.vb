' Defines the line parameter, which stores persistent 3D lines, draws them in the viewport, and
' bakes them into a Rhino document. Users can pick lines through GH_LineGetter for either one
' value or a list. The preview members read the same data store: the clipping box is built from
' every valid line, and wire drawing goes to the base class. LineThroughBox is a shared helper
' that does not depend on any instance. It stretches a line to span a bounding box along the
' line's own direction.
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints

Imports GH_IO.Serialization
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Line
    Inherits GH_PersistentParam(Of GH_Line)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region "Basic properties"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Line", "Line", "Represents a collection of 3D Lines", "Params", "Geometry"))
      ' The parameter starts with its preview visible.
      m_hidden = False
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{8529DBDF-9B6F-42e9-8E1F-C7A2BDE56A70}")
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Line"
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Line_24x24
      End Get
    End Property
#End Region

    Protected Overrides Function InstantiateT() As GH_Line
      Return New GH_Line()
    End Function
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Line
      If TypeOf data Is Line Then Return New GH_Line(DirectCast(data, Line))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As GH_GetterResult
      ' A Nothing result from the getter means the user aborted, which is reported as cancel.
      value = GH_LineGetter.GetLine()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Line)) As GH_GetterResult
      values = GH_LineGetter.GetLines()
      ' An empty list is treated like a cancelled pick, so the data is left as it was.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#Region "HTML help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim B As New GUI.HTML.GH_HtmlFormatter(Me)
      B.Title = "Line parameter"
      B.Description = "Represents a collection of Line primitives. Lines are stored as parametric (non-nurbs) curves internally and can thus not be linked to linear curve objects in the Rhino model since lines in Rhino are not guaranteed to remain lines. <BR> <BR>" + Global_Proc.lf + "Line parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      B.ContactURI = "support@developer.example"

      B.AddRemark("Lines always have a domain from zero to one (0.0 ~ 1.0).", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("Note that lines are treated as finite segments by some components and as infinite rays by others. Read the help topics of these components when in doubt.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("Lines can instantiate themselves from other parametric lines and from linear curves. Although Line parameters do not accept Rhino object references, they are able to recognize linear nurbs curves when they are offered as input. This means you can sometimes feed lines through components that accept and output curve geometry and still end up with valid lines on the other end.", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      B.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      Return B.HtmlFormat
    End Function
#End Region

    Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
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
    ''' <summary>
    ''' Null and invalid lines are skipped, so one bad item cannot distort the box; with no data the
    ''' box stays BoundingBox.Empty.
    ''' </summary>
    Public Overloads ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Dim myBox As BoundingBox = BoundingBox.Empty

        If m_data.IsEmpty Then Return myBox
        For Each itm As GH_Line In m_data.NonNulls
          If Not itm.IsValid Then Continue For
          myBox.Union(itm.Boundingbox)
        Next

        Return myBox
      End Get
    End Property
    ''' <summary>
    ''' Lines have no surfaces, so this is empty and only wires are drawn.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Me.Preview_DrawWires(args)
    End Sub
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Missing attributes fall back to the document defaults, which is what the two-argument
      ' overload relies on when it passes Nothing.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      For Each myItem As Object In m_data
        ' DirectCast throws for an item that does not implement IGH_BakeAwareData, so the Nothing
        ' check only catches null entries.
        Dim bake As IGH_BakeAwareData = DirectCast(myItem, IGH_BakeAwareData)
        If bake Is Nothing Then Continue For
        Dim id As Guid = Nothing
        ' An id is added only when baking that item succeeded, so obj_ids can end up shorter than
        ' the data.
        If bake.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub

    ''' <summary>
    ''' Returns Line.Unset if either input is invalid. Otherwise it projects all eight box corners
    ''' onto the infinite line through P. The smallest and largest parameters then become the new
    ''' endpoints. Example: P runs from (0,0,0) to (1,0,0) and the box spans (2,-1,-1) to (5,1,1).
    ''' The corner parameters range from 2 to 5, so the result runs from (2,0,0) to (5,0,0).
    ''' </summary>
    Public Shared Function LineThroughBox(ByVal P As Line, ByVal B As BoundingBox) As Line
      If Not P.IsValid Then Return Line.Unset
      If Not B.IsValid Then Return Line.Unset

      Dim closest(7) As Double
      closest(0) = P.ClosestParameter(B.PointAt(0, 0, 0))
      closest(1) = P.ClosestParameter(B.PointAt(1, 0, 0))
      closest(2) = P.ClosestParameter(B.PointAt(1, 1, 0))
      closest(3) = P.ClosestParameter(B.PointAt(0, 1, 0))
      closest(4) = P.ClosestParameter(B.PointAt(0, 0, 1))
      closest(5) = P.ClosestParameter(B.PointAt(1, 0, 1))
      closest(6) = P.ClosestParameter(B.PointAt(1, 1, 1))
      closest(7) = P.ClosestParameter(B.PointAt(0, 1, 1))

      ' The seeds are set so that the first corner always replaces them. Because parameters can
      ' fall outside 0 to 1, the resulting endpoints can lie beyond P's own endpoints.
      Dim minMax() As Double = New Double() {Double.MaxValue, Double.MinValue}
      Dim n As Integer
      For n = 0 To 7
        minMax(0) = Math.Min(minMax(0), closest(n))
        minMax(1) = Math.Max(minMax(1), closest(n))
      Next

      Return New Line(P.PointAt(minMax(0)), P.PointAt(minMax(1)))
    End Function
  End Class

End Namespace
