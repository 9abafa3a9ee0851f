' Wraps a Rhino Line as geometric goo that can be previewed in viewports and baked into a Rhino
' document. Transform changes this instance in place and returns it, while Morph returns a new
' GH_Curve and leaves this one unchanged; both return Nothing for an invalid line. Write and Read
' store and restore both endpoints under the "Line" key. The nested GH_LineProxy exposes the six
' endpoint coordinates and the length for property editing, can pick a new line interactively, and
' writes its edits straight into the owner's m_value.
Imports System.Drawing
Imports System.ComponentModel


Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Represents a <see cref="Rhino.Geometry.Line"/> object as an instance of <see cref="IGH_Goo"/>.
  ''' </summary>
  Public Class GH_Line
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Line)
    Implements IGH_BakeAwareData, IGH_PreviewData

    ''' <summary>
    ''' Property-grid proxy for a GH_Line; each setter changes the owner's wrapped line directly.
    ''' </summary>
    Public Class GH_LineProxy
      Inherits GH_GooProxy(Of GH_Line)
      Public Sub New(nOwner As GH_Line)
        MyBase.New(nOwner)
      End Sub
      Public Overrides Sub Construct()
        Try
          ' The document editor is faded out while the line is picked and faded back in inside
          ' Finally, so it returns even when the getter throws.
          Instances.DocumentEditorFadeOut()
          Dim line = GH_LineGetter.GetLine()

          ' A pick that yields Nothing, such as a cancelled one, leaves the owner's line
          ' unchanged.
          If line IsNot Nothing Then
            Owner.Value = line.Value
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <Description("X-component at start of line"), Category("Start"), DisplayName("X"), RefreshProperties(RefreshProperties.All)>
      Public Property Ax As String
        Get
          Return NumberToString(Owner.m_value.FromX)
        End Get
        Set(value As String)
          ' Text that does not give a valid double is ignored; RefreshProperties.All makes the
          ' grid reread Length and the other coordinates after a change.
          Dim x As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(x) Then Owner.m_value.FromX = x
        End Set
      End Property

      <Description("Y-component at start of line"), Category("Start"), DisplayName("Y"), RefreshProperties(RefreshProperties.All)>
      Public Property Ay As String
        Get
          Return NumberToString(Owner.m_value.FromY)
        End Get
        Set(value As String)
          Dim y As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(y) Then Owner.m_value.FromY = y
        End Set
      End Property

      <Description("Z-component at start of line"), Category("Start"), DisplayName("Z"), RefreshProperties(RefreshProperties.All)>
      Public Property Az As String
        Get
          Return NumberToString(Owner.m_value.FromZ)
        End Get
        Set(value As String)
          Dim z As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(z) Then Owner.m_value.FromZ = z
        End Set
      End Property

      ''' <summary>
      ''' The end-point setters follow the same pattern as the start ones and move only the To
      ''' point.
      ''' </summary>
      <Description("X-component at end of line"), Category("End"), DisplayName("X"), RefreshProperties(RefreshProperties.All)>
      Public Property Bx As String
        Get
          Return NumberToString(Owner.m_value.ToX)
        End Get
        Set(value As String)
          Dim x As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(x) Then Owner.m_value.ToX = x
        End Set
      End Property

      <Description("Y-component at end of line"), Category("End"), DisplayName("Y"), RefreshProperties(RefreshProperties.All)>
      Public Property By As String
        Get
          Return NumberToString(Owner.m_value.ToY)
        End Get
        Set(value As String)
          Dim y As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(y) Then Owner.m_value.ToY = y
        End Set
      End Property

      <Description("Z-component at end of line"), Category("End"), DisplayName("Z"), RefreshProperties(RefreshProperties.All)>
      Public Property Bz As String
        Get
          Return NumberToString(Owner.m_value.ToZ)
        End Get
        Set(value As String)
          Dim z As Double = StringToNumber(value)
          If Rhino.RhinoMath.IsValidDouble(z) Then Owner.m_value.ToZ = z
        End Set
      End Property

      <Description("Length of line segment"), Category("Properties"), RefreshProperties(RefreshProperties.All)>
      Public Property Length As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
        Set(value As String)
          Dim d As Double = StringToNumber(value)
          ' From stays fixed and To moves along the unit tangent: From (0,0,0), To (3,4,0) and
          ' length "10" give tangent (0.6,0.8,0) and To (6,8,0); a negative length puts To on the
          ' other side of From.
          If Rhino.RhinoMath.IsValidDouble(d) Then
            Dim t As Rhino.Geometry.Vector3d = Owner.m_value.UnitTangent
            Owner.m_value.To = Owner.m_value.From + t * d
          End If
        End Set
      End Property
    End Class

#Region " Constructors "
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal line As Rhino.Geometry.Line)
      MyBase.New(line)
    End Sub
    Public Sub New(ByVal other As GH_Line)
      ' Line is a structure, so the new wrapper gets its own copy of the endpoints.
      MyBase.New(other.m_value)
    End Sub
#End Region

#Region " GH_Goo "
    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_Line(Me)
    End Function
    ''' <summary>
    ''' Same copy as Duplicate, typed for geometric callers.
    ''' </summary>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return New GH_Line(Me)
    End Function
    Public Overloads Function DuplicateLine() As GH_Line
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
    Public Overrides ReadOnly Property Boundingbox() As Rhino.Geometry.BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      ' From and To are copied into locals, so transforming them leaves m_value untouched.
      Dim a = m_value.From
      Dim b = m_value.To

      a.Transform(xform)
      b.Transform(xform)

      Dim box = New Rhino.Geometry.BoundingBox(a, b)
      ' The transformed points may come out in any order; MakeValid reorders the corners so that a
      ' = (5,0,0), b = (1,2,0) give min (1,0,0) and max (5,2,0).
      box.MakeValid()

      Return box
    End Function
    Public Overrides Function ToString() As String
      ' Passes the wrapper itself to the formatter instead of the raw line.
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
    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      ' An invalid line yields Nothing; otherwise m_value is changed and this same instance is
      ' returned, so callers that need the original must duplicate first.
      If Not IsValid Then Return Nothing
      m_value.Transform(xform)
      Return Me
    End Function
    Public Overrides Function Morph(ByVal xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' The morph is applied to a NURBS copy, and the result is a GH_Curve rather than a GH_Line;
      ' this wrapper's line stays as it was.
      Dim crv As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve
      xmorph.Morph(crv)
      Return New GH_Curve(crv)
    End Function
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      'Convert rhino types to goo
      Return GH_Convert.ToGHLine(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      ' Succeeds for Line and for any type a Line can be assigned to, such as Object; every other
      ' target returns False and keeps its old value.
      If GetType(Q).IsAssignableFrom(GH_TypeLib.t_rc_line) Then
        Dim obj_target As Object = DirectCast(m_value, Object)
        target = CType(obj_target, Q)
        Return True
      End If
      Return False
    End Function
#End Region

#Region " IGH_Serializable "
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Stores From as point A and To as point B; Read rebuilds the line from A and B in that
      ' order.
      writer.SetLine("Line", New GH_IO.Types.GH_Line(m_value.From.X, m_value.From.Y, m_value.From.Z, m_value.To.X, m_value.To.Y, m_value.To.Z))
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim line As GH_IO.Types.GH_Line
      line = reader.GetLine("Line")
      m_value = New Rhino.Geometry.Line(New Rhino.Geometry.Point3d(line.A.x, line.A.y, line.A.z), New Rhino.Geometry.Point3d(line.B.x, line.B.y, line.B.z))
      Return True
    End Function
#End Region

#Region " IGH_BakeAwareData "
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not Me.IsValid Then Return False
      ' Invalid lines and lines shorter than 1.0E-32 are refused with False, and obj_guid is left
      ' as passed in.
      If m_value.Length < 1.0E-32 Then Return False
      obj_guid = doc.Objects.AddLine(m_value, att)
      Return True
    End Function
#End Region

#Region " IGH_PreviewData "
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox
      Get
        ' The clipping box equals the bounding box of the line.
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' A line has no mesh preview.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Empty implementation
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Nothing is drawn before the geometry is loaded or when the pen thickness is zero.
      If Not Me.IsGeometryLoaded Then Return

      If args.CurvePen.Thickness = 0 Then Return
      ' CInt rounds the pen thickness to an integer, so 2.5 becomes 2 and 2.6 becomes 3.
      args.Pipeline.DrawLine(m_value, args.CurvePen.Color, CInt(args.CurvePen.Thickness))
    End Sub
#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_LineProxy(Me)
    End Function
  End Class
End Namespace
