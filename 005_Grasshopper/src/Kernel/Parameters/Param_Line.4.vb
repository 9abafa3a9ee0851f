' Stores line segments and takes part in viewport preview and baking. Line values are cast
' directly, and users add lines through the GH_LineGetter prompts. The current data (m_data)
' drives all of the following: the preview clipping box, the wire drawing, and the check for
' whether baking is possible. LineThroughBox is a separate shared helper that fits a line to the
' extent of a bounding box along that line's direction.
Imports System.Drawing

Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters

Imports Rhino.Geometry

Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Parameters.Hints

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Component parameter is both a IGH_Param object and a templated type.
  ''' </summary>
  Public Class Param_Line
    Inherits GH_PersistentParam(Of GH_Line)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Line", "Line", "Contains a collection of line segments", "Params", "Geometry"))
    End Sub

#End Region

#Region "Basic implementation"

    Protected Overrides Function InstantiateT() As GH_Line
      Return New GH_Line()
    End Function

    ''' <summary>
    ''' Only a boxed Line is wrapped directly; any other input returns Nothing and is left to other
    ''' conversions.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Line
      If TypeOf data Is Line Then
        Return New GH_Line(DirectCast(data, Line))
      End If

      Return Nothing
    End Function

#End Region

#Region "Serialization"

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

#End Region

#Region "UI methods"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Line_24x24
      End Get
    End Property

#End Region

#Region "Prompt User Input"

    ''' <summary>
    ''' The getter returns Nothing when the user aborts, and that becomes cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As GH_GetterResult
      value = GH_LineGetter.GetLine()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' A null or empty result is reported as cancel, so the persistent data is not replaced with
    ''' nothing.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Line)) As GH_GetterResult
      values = GH_LineGetter.GetLines()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#End Region

#Region "Inherited from GH_Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim h As GH_HtmlFormatter = New GH_HtmlFormatter(Me)
      h.Title = "Line parameter"
      h.Description = "Represents a collection of Line primitives. Lines are stored as parametric (non-nurbs) curves internally and can thus not be linked to linear curve objects in the Rhino model since lines in Rhino are not guaranteed to remain lines. <BR> <BR>" & Environment.NewLine & "Line parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      h.ContactURI = "contact@params.example"
      h.AddRemark("Lines always have a domain from zero to one (0.0 ~ 1.0).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("Note that lines are treated as finite segments by some components and as infinite rays by others. Read the help topics of these components when in doubt.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("Lines can instantiate themselves from other parametric lines and from linear curves. Although Line parameters do not accept Rhino object references, they are able to recognize linear nurbs curves when they are offered as input. This means you can sometimes feed lines through components that accept and output curve geometry and still end up with valid lines on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      h.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return h.HtmlFormat()
    End Function

#End Region

#Region "IGH_PreviewObject Members"
    ''' <summary>
    ''' Preview visibility flag, exposed through Hidden for the preview interface.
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
    ''' <summary>
    ''' Starts from an empty box and unions the boxes of non-null lines that are valid, skipping
    ''' invalid ones. With no data, or only invalid lines, the empty box is returned.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Dim rc As BoundingBox = BoundingBox.Empty
        If m_data.IsEmpty Then Return rc

        For Each gh_ln As GH_Line In m_data.NonNulls
          If Not gh_ln.IsValid Then
            Continue For
          End If
          rc.Union(gh_ln.Boundingbox)
        Next
        Return rc
      End Get
    End Property
    ''' <summary>
    ''' Draws nothing, since line previews are drawn only as wires.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    ''' <summary>
    ''' Baking is offered whenever the data is not empty, even if every item in it is null.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not (m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' A null attribute set falls back to the document defaults. Null items are skipped, and only
    ''' the ids of items that report a successful bake are added to obj_ids, which must therefore
    ''' not be null.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      For Each value As IGH_BakeAwareData In m_data
        If value Is Nothing Then Continue For
        Dim id As Guid = Guid.Empty
        If value.BakeGeometry(doc, att, id) Then
          obj_ids.Add(id)
        End If
      Next
    End Sub
#End Region

    ''' <summary>
    ''' Returns a segment along P that spans the projection of the box's eight corners onto P,
    ''' keeping P's direction. Invalid input gives Line.Unset.
    ''' </summary>
    Public Shared Function LineThroughBox(ByVal P As Line, ByVal B As BoundingBox) As Line
      If Not P.IsValid Then
        Return Line.Unset
      End If
      If Not B.IsValid Then
        Return Line.Unset
      End If

      Dim ccs(7) As Double
      ' ClosestParameter gives the parameter on P nearest to each corner.
      ccs(0) = P.ClosestParameter(B.PointAt(0, 0, 0))
      ccs(1) = P.ClosestParameter(B.PointAt(1, 0, 0))
      ccs(2) = P.ClosestParameter(B.PointAt(1, 1, 0))
      ccs(3) = P.ClosestParameter(B.PointAt(0, 1, 0))
      ccs(4) = P.ClosestParameter(B.PointAt(0, 0, 1))
      ccs(5) = P.ClosestParameter(B.PointAt(1, 0, 1))
      ccs(6) = P.ClosestParameter(B.PointAt(1, 1, 1))
      ccs(7) = P.ClosestParameter(B.PointAt(0, 1, 1))

      ' Starts as an inverted interval so that the first corner sets both limits. After the loop,
      ' T0 holds the smallest corner parameter and T1 the largest.
      Dim clip As Interval = New Interval(Double.MaxValue, Double.MinValue)
      For i As Integer = 0 To 7
        clip.T0 = Math.Min(clip.T0, ccs(i))
        clip.T1 = Math.Max(clip.T1, ccs(i))
      Next

      ' Example: P runs from (0,0,0) to (10,0,0) and the box spans x from 2 to 5. The corner
      ' parameters are 0.2 and 0.5, so the result runs from (2,0,0) to (5,0,0).
      Return New Line(P.PointAt(clip.T0), P.PointAt(clip.T1))
    End Function

  End Class
End Namespace
