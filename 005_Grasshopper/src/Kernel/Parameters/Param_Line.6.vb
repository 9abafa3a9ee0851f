' Defines the Line parameter, which holds GH_Line values, lets the user pick them in Rhino through
' GH_LineGetter, previews them as wires and bakes them into a Rhino document. Both preview and
' baking read the shared m_data and skip null entries. The constructor starts with m_hidden
' cleared, and the Hidden property exposes that flag. A shared helper, LineThroughBox, stretches
' or trims a line so that it spans a bounding box along the line's own direction.
Option Strict On

Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters.Hints
Imports System
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Line
    Inherits GH_PersistentParam(Of GH_Line)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Basic information"

    Public Sub New()
      MyBase.New( _
          New GH_InstanceDescription( _
              "Line", _
              "Line", _
              "Contaons a collection of line segments", _
              "Params", _
              "Geometry" _
          ) _
      )
      ' The preview starts visible; Hidden reads and writes this same field.
      m_hidden = False
    End Sub

    Protected Overrides Function InstantiateT() As GH_Line
      Return New GH_Line
    End Function
    ''' <summary>
    ''' Only a Rhino Line struct is wrapped directly; anything else returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Line
      If (TypeOf data Is Line) Then
        Return New GH_Line(CType(data, Line))
      End If
      Return Nothing
    End Function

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

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Line_24x24
      End Get
    End Property

#End Region

#Region "Prompting code"

    ''' <summary>
    ''' GH_LineGetter returns Nothing when the user aborts, and that is reported as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As GH_GetterResult
      value = GH_LineGetter.GetLine()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Unlike Param_Interval, this replaces the list with the getter's result instead of appending
    ''' to it. A Nothing or empty result counts as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Line)) As GH_GetterResult
      values = GH_LineGetter.GetLines()
      If (values IsNot Nothing) Then
        If (values.Count = 0) Then Return GH_GetterResult.cancel
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "Header comment"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Line parameter"
      html.Description = "Represents a collection of Line primitives. Lines are stored as parametric (non-nurbs) curves internally and can thus not be linked to " & _
                         "linear curve objects in the Rhino model since lines in Rhino are not guaranteed to remain lines. <BR> <BR>" & System.Environment.NewLine & _
                         "Line parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "contact@developer.example"

      html.AddRemark("Lines always have a domain from zero to one (0.0 ~ 1.0).")
      html.AddRemark("Note that lines are treated as finite segments by some components and as infinite rays by others. Read the help topics of these components when in doubt.")
      html.AddRemark("Lines can instantiate themselves from other parametric lines and from linear curves. Although Line parameters do not accept Rhino object references, " & _
                     "they are able to recognize linear nurbs curves when they are offered as input. This means you can sometimes feed lines through components that accept " & _
                     "and output curve geometry and still end up with valid lines on the other end.")
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion")

      Return html.HtmlFormat()
    End Function

#End Region

#Region "Drawing methods"

    Public Property Hidden As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Returns the union of the bounding boxes of every valid, non-null line. With no data, or when
    ''' no line is valid, nothing is merged and BoundingBox.Empty is returned.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements Grasshopper.Kernel.IGH_PreviewObject.ClippingBox
      Get
        Dim rec As BoundingBox = BoundingBox.Empty

        If (m_data.IsEmpty) Then Return rec

        For Each value As GH_Line In m_data.NonNulls
          If (value.IsValid = True) Then
            rec.Union(value.Boundingbox)
          End If
        Next

        Return rec
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportMeshes
      '' Lines have no mesh
    End Sub
    ''' <summary>
    ''' Wire drawing is left entirely to the base class helper.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region "Baking methods"

    Public ReadOnly Property IsBakeCapable As Boolean Implements Grasshopper.Kernel.IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True as soon as the data holds any entry, even if every entry is null; BakeGeometry
        ' skips the nulls.
        Return (Not Me.m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Delegates with no attributes, so the document's default attributes apply.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Adds to obj_ids, in data order, the id of each item that reports a successful bake. Items
    ''' that are null or fail to bake add nothing.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      If (att Is Nothing) Then att = doc.CreateDefaultAttributes()

      For Each obj As IGH_BakeAwareData In m_data
        Dim id As Guid
        If (obj IsNot Nothing AndAlso obj.BakeGeometry(doc, att, id) = True) Then obj_ids.Add(id)
      Next
    End Sub

#End Region

    ''' <summary>
    ''' Returns the part of P's infinite line that spans B along P's direction, running from the
    ''' lowest to the highest parameter. Example: P from (0,0,0) to (1,0,0) and B from (2,-1,-1) to
    ''' (4,1,1) give the line from (2,0,0) to (4,0,0). If either input is invalid, the result is
    ''' Line.Unset.
    ''' </summary>
    Public Shared Function LineThroughBox(P As Line, B As BoundingBox) As Line
      '' Check inputs
      If (Not P.IsValid) Then Return Line.Unset
      If (Not B.IsValid) Then Return Line.Unset

      '' Compute eight line ~ box intersections
      Dim t(7) As Double
      ' B.PointAt takes normalized 0 to 1 coordinates per axis, so these eight calls visit every
      ' corner of the box. ClosestParameter gives each corner's parameter on the unbounded line,
      ' which may lie below 0 or above 1.
      t(0) = P.ClosestParameter(B.PointAt(0, 0, 0))
      t(1) = P.ClosestParameter(B.PointAt(1, 0, 0))
      t(2) = P.ClosestParameter(B.PointAt(1, 1, 0))
      t(3) = P.ClosestParameter(B.PointAt(0, 1, 0))
      t(4) = P.ClosestParameter(B.PointAt(0, 0, 1))
      t(5) = P.ClosestParameter(B.PointAt(1, 0, 1))
      t(6) = P.ClosestParameter(B.PointAt(1, 1, 1))
      t(7) = P.ClosestParameter(B.PointAt(0, 1, 1))

      '' Extract min/max from the parameters of the line ~ box intersections
      Dim T_Int() As Double = {Double.MaxValue, Double.MinValue}
      ' The seeds are extreme values, so the first corner replaces both of them. After the loop,
      ' T_Int(0) is the smallest corner parameter and T_Int(1) the largest.
      For i As Integer = 0 To 7
        T_Int(0) = Math.Min(T_Int(0), t(i))
        T_Int(1) = Math.Max(T_Int(1), t(i))
      Next i

      '' Extract the final line
      Return New Line(P.PointAt(T_Int(0)), P.PointAt(T_Int(1)))
    End Function

  End Class
End Namespace
