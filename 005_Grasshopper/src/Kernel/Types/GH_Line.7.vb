' Wraps a RhinoCommon Line as Grasshopper geometric data, so a segment can be duplicated,
' validated, transformed, cast, written to a file, baked into a Rhino document and drawn as a
' viewport wire. The segment lives in the inherited m_value field. Transform edits that field in
' place, while Morph builds a new curve wrapper and leaves this instance untouched. The nested
' proxy edits the same field through text properties in a property grid, so grid edits change the
' owning GH_Line directly.
#Region " Option Switches "
Option Explicit On
Option Strict On
#End Region

#Region " Imports "
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Getters
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Geometry.SpatialTrees

Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Geometry.Collections

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq

Imports GH_IO
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports System.Runtime.InteropServices
#End Region

Namespace Grasshopper.Kernel.Types
Public Class GH_Line
  Inherits GH_GeometricGoo(Of Line)
  Implements IGH_BakeAwareData, IGH_PreviewData

#Region " Constructors "
  Public Sub New()
    MyBase.New()
  End Sub
  Public Sub New(ByVal line As Line)
    MyBase.New(line)
  End Sub
  Public Sub New(ByVal other As GH_Line)
    ' Copies the other instance's segment rather than referring to that instance, so a later
    ' in-place Transform on one wrapper leaves the other unchanged.
    MyBase.New(other.m_value)
  End Sub
#End Region

#Region " Properties "
  Public Overrides Function Duplicate() As IGH_Goo
    Return DuplicateLine()
  End Function
  Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
    Return DuplicateLine()
  End Function
  Public Function DuplicateLine() As GH_Line
    Return New GH_Line(Me)
  End Function

  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      Return m_value.IsValid
    End Get
  End Property
  Public Overrides ReadOnly Property IsValidWhyNot() As String
    Get
      Return GH_Format.FormatLineValidity(m_value, "Line")
    End Get
  End Property

  Public Overrides ReadOnly Property Boundingbox() As BoundingBox
    Get
      Return m_value.BoundingBox
    End Get
  End Property
  Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
    ' The endpoints are copied into locals and transformed there, so m_value is not modified by
    ' asking for a box.
    Dim lA As Point3d = m_value.From
    Dim lB As Point3d = m_value.To
    lA.Transform(xform) : lB.Transform(xform)
    Dim bb As New BoundingBox(lA, lB)
    ' The two-point constructor takes the points as given, so a segment running from (5,0,0) to
    ' (1,0,0) would give a minimum X of 5 and a maximum X of 1; MakeValid puts the corners back in
    ' order.
    bb.MakeValid()
    Return bb
  End Function
#End Region

#Region " Formatting "
  Public Overrides Function ToString() As String
    Return GH_Format.FormatLine(Me)
  End Function
  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "A 3D line segment"
    End Get
  End Property
  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "Line"
    End Get
  End Property
#End Region

#Region " Transformations "
  ''' <summary>
  ''' Changes this instance in place and returns it. An invalid segment returns Nothing and is not
  ''' transformed.
  ''' </summary>
  Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
    If Not IsValid Then Return Nothing
    m_value.Transform(xform)
    Return Me
  End Function
  ''' <summary>
  ''' The segment is turned into a NURBS curve because a space morph can bend it. The result is a
  ''' new GH_Curve, so the output type differs from the input and m_value keeps its original
  ''' endpoints.
  ''' </summary>
  Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
    If Not IsValid Then Return Nothing
    Dim lc As NurbsCurve = m_value.ToNurbsCurve
    xmorph.Morph(lc)
    Return New GH_Curve(lc)
  End Function
#End Region

#Region " IO "
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    ' Passes Me as the conversion target, so a successful conversion overwrites this instance's
    ' segment.
    Return GH_Convert.ToGHLine(source, GH_Conversion.Both, Me)
  End Function
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    ' Succeeds only when T can hold the type in GH_TypeLib.t_rc_line. The value is boxed as Object
    ' first because a generic T cannot be cast straight from a Line structure.
    If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_line)) Then
      Dim obj_target As Object = DirectCast(m_value, Object)
      target = DirectCast(obj_target, T)
      Return True
    End If
    Return False
  End Function
  Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
    ' Stores all six endpoint coordinates under the single key "Line", start point first.
    writer.SetLine("Line", New GH_IO.Types.GH_Line(m_value.From.X, m_value.From.Y, m_value.From.Z, m_value.To.X, m_value.To.Y, m_value.To.Z))
    Return True
  End Function
#End Region

#Region " IGH_BakeAware "
  Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    If Not IsValid Then Return False
    ' Segments that pass IsValid but are shorter than 1e-32 are still refused, and obj_guid is
    ' then left unassigned.
    If m_value.Length < 1.0E-32 Then Return False
    obj_guid = doc.Objects.AddLine(m_value, att)
    Return True
  End Function
#End Region

#Region " IGH_PreviewData Members "
  ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
    Get
      Return Me.Boundingbox
    End Get
  End Property
  ''' <summary>
  ''' A line has no surface, so nothing is drawn in the mesh pass. It only shows up through
  ''' DrawViewportWires.
  ''' </summary>
  Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
  End Sub
  Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    args.Pipeline.DrawLine(m_value, args.Color, args.Thickness)
  End Sub
#End Region

#Region " Proxy "
  Public Overrides Function EmitProxy() As IGH_GooProxy
    Return New GH_LineProxy(Me)
  End Function
  ''' <summary>
  ''' Presents the owner's endpoints as X/Y/Z text properties in Start and End categories, plus a
  ''' Length property. RefreshProperties.All makes the grid re-read every property after any edit,
  ''' so Length updates when an endpoint moves. Each setter parses the text and discards results
  ''' that RhinoMath.IsValidDouble rejects, which leaves the line unchanged.
  ''' </summary>
  Class GH_LineProxy
    Inherits GH_GooProxy(Of GH_Line)
#Region " Properties "
    Public Sub New(ByVal nOwner As GH_Line)
      MyBase.New(nOwner)
    End Sub
    Public Overrides Sub Construct()
      ' The Finally block brings the document editor back even if picking the line throws. A
      ' Nothing result, such as a cancelled pick, keeps the current segment.
      Try
        Grasshopper.Instances.DocumentEditorFadeOut()
        Dim init As GH_Line = GH_LineGetter.GetLine()
        If init IsNot Nothing Then
          Owner.Value = init.Value
        End If
      Finally
        Grasshopper.Instances.DocumentEditorFadeIn()
      End Try
    End Sub
    <RefreshProperties(RefreshProperties.All), CategoryAttribute("Start"), Description("X-component at start of line"), DisplayName("X")> _
    Public Property Ax() As String
      Get
        Return NumberToString(Owner.m_value.FromX)
      End Get
      Set(ByVal value As String)
        Dim v As Double = StringToNumber(value)
        If RhinoMath.IsValidDouble(v) Then
          Owner.m_value.FromX = v
        End If
      End Set
    End Property
    <RefreshProperties(RefreshProperties.All), CategoryAttribute("Start"), Description("Y-component at start of line"), DisplayName("Y")> _
 Public Property Ay() As String
      Get
        Return NumberToString(Owner.m_value.FromY)
      End Get
      Set(ByVal value As String)
        Dim v As Double = StringToNumber(value)
        If RhinoMath.IsValidDouble(v) Then
          Owner.m_value.FromY = v
        End If
      End Set
    End Property
    <RefreshProperties(RefreshProperties.All), CategoryAttribute("Start"), Description("Z-component at start of line"), DisplayName("Z")> _
    Public Property Az() As String
      Get
        Return NumberToString(Owner.m_value.FromZ)
      End Get
      Set(ByVal value As String)
        Dim v As Double = StringToNumber(value)
        If RhinoMath.IsValidDouble(v) Then
          Owner.m_value.FromZ = v
        End If
      End Set
    End Property
    <RefreshProperties(RefreshProperties.All), CategoryAttribute("End"), Description("X-component at end of line"), DisplayName("X")> _
    Public Property Bx() As String
      Get
        Return NumberToString(Owner.m_value.ToX)
      End Get
      Set(ByVal value As String)
        Dim v As Double = StringToNumber(value)
        If RhinoMath.IsValidDouble(v) Then
          Owner.m_value.ToX = v
        End If
      End Set
    End Property
    <RefreshProperties(RefreshProperties.All), CategoryAttribute("End"), Description("Y-component at end of line"), DisplayName("Y")> _
    Public Property By() As String
      Get
        Return NumberToString(Owner.m_value.ToY)
      End Get
      Set(ByVal value As String)
        Dim v As Double = StringToNumber(value)
        If RhinoMath.IsValidDouble(v) Then
          Owner.m_value.ToY = v
        End If
      End Set
    End Property
    <RefreshProperties(RefreshProperties.All), CategoryAttribute("End"), Description("Z-component at end of line"), DisplayName("Z")> _
    Public Property Bz() As String
      Get
        Return NumberToString(Owner.m_value.ToZ)
      End Get
      Set(ByVal value As String)
        Dim v As Double = StringToNumber(value)
        If RhinoMath.IsValidDouble(v) Then
          Owner.m_value.ToZ = v
        End If
      End Set
    End Property

    <RefreshProperties(RefreshProperties.All), CategoryAttribute("Properties"), Description("Length of line segment")> _
    Public Property Length() As String
      Get
        Return NumberToString(Owner.m_value.Length)
      End Get
      Set(ByVal value As String)
        Dim v As Double = StringToNumber(value)
        If RhinoMath.IsValidDouble(v) Then
          Dim direction As Vector3d = Owner.m_value.UnitTangent
          ' Keeps the start point and direction and moves only the end. For example, from (0,0,0)
          ' to (3,4,0) with a new length of 10 gives a unit tangent of (0.6,0.8,0) and an end of
          ' (6,8,0). A negative value places the end on the opposite side of the start.
          Owner.m_value.To = Owner.m_value.From + (direction * v)
        End If
      End Set
    End Property

#End Region
  End Class
#End Region

End Class
End Namespace
