' Wraps a Rhino line segment as Grasshopper data so it can pass through parameters, be cast to and
' from other types, be saved, be drawn as a preview wire and be baked into a Rhino document.
' Geometry operations either change the stored line in place (Transform) or convert it to a NURBS
' curve when the result may no longer be straight (Morph). The nested proxy exposes both endpoints
' and the length as editable text. Each proxy setter writes straight back into the owning GH_Line,
' so an edit in a property grid changes the wrapped value at once.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino
Imports Grasshopper.Kernel.Types.Transforms
Imports System.ComponentModel
Imports Grasshopper.Kernel.Parameters
Imports System.Drawing
Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' The two interfaces add baking (BakeGeometry) and viewport preview (ClippingBox and the two
  ''' Draw methods) on top of the geometric goo behaviour of the base class.
  ''' </summary>
  Public Class GH_Line
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Line)
    Implements IGH_BakeAwareData, IGH_PreviewData
#Region "Standard Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Line"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Line"/> class.
    ''' </summary>
    ''' <param name="line"></param>
    Public Sub New(ByVal line As Rhino.Geometry.Line)
      MyBase.New(line)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_Line"/> class.
    ''' </summary>
    ''' <param name="other">To copy from.</param>
    Public Sub New(ByVal other As GH_Line)
      ' Rhino.Geometry.Line is a structure, so passing other.m_value gives the base constructor a
      ' copy of both endpoints, and the new wrapper does not share state with other.
      MyBase.New(other.m_value)
    End Sub
#End Region

#Region "Duplication methods"
    ''' <summary>
    ''' Creates a deep duplicate of this Grasshopper Line class.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Duplicate and DuplicateGeometry both go through DuplicateLine, so all three produce the
      ' same kind of independent copy.
      Return DuplicateLine()
    End Function

    ''' <summary>
    ''' Create a deep duplicate of this geometry class.
    ''' </summary>
    ''' <returns>A new deep duplicate instance of this geometry.</returns>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateLine()
    End Function

    ''' <summary>
    ''' Create a duplicate of this line wrapper.
    ''' </summary>
    ''' <returns>A new duplicate instance of this Grasshopper line.</returns>
    Public Function DuplicateLine() As GH_Line
      Return New GH_Line(Me)
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Validity comes entirely from the wrapped line; Transform, Morph and BakeGeometry all
        ' refuse to act when this is False.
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
    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      ' The box under a transform is built from the transformed endpoints only, not from a
      ' transformed copy of the whole line.
      Dim pA As Rhino.Geometry.Point3d = m_value.From
      Dim pB As Rhino.Geometry.Point3d = m_value.To

      pA.Transform(xform)
      pB.Transform(xform)

      ' The constructor takes the points as corners without sorting them, so MakeValid swaps any
      ' reversed coordinates; for example pA (5,0,0) and pB (1,2,0) give min (1,0,0) and max
      ' (5,2,0).
      Dim bb As New Rhino.Geometry.BoundingBox(pA, pB)
      bb.MakeValid()

      Return bb
    End Function
#End Region

#Region "Methods"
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
    Public Overrides Function Transform(ByVal xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      ' An invalid line is left untouched, and the caller gets Nothing instead of the wrapper.
      If (Not (IsValid)) Then
        Return Nothing
      End If
      ' The stored line is changed in place and the same instance is returned, so callers that
      ' need the original must duplicate it first.
      m_value.Transform(xform)
      Return Me
    End Function
    Public Overrides Function Morph(ByVal xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If (Not (IsValid)) Then
        Return Nothing
      End If

      ' A space morph can bend the segment, so the line becomes a NURBS curve first and the result
      ' comes back as a new GH_Curve; this wrapper keeps its original line.
      Dim crv As Rhino.Geometry.NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(crv)

      Return New GH_Curve(crv)
    End Function
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean

      ' The conversion is handed to GH_Convert.ToGHLine with GH_Conversion.Both, which fills this
      ' instance, and its result decides success.
      Return GH_Convert.ToGHLine(source, GH_Conversion.Both, Me)

    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' The cast succeeds only when T can hold the type in GH_TypeLib.t_rc_line, for example T =
      ' Line or T = Object; the line is boxed, then converted to T. Any other T leaves target
      ' untouched and returns False.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_line)) Then
        target = CType(CObj(m_value), T)
        Return (True)
      End If

      Return (False)

    End Function

#End Region

#Region "Formatting and IO"

    ''' <summary>
    ''' Writes this <see cref="GH_Line"/> class to a persistent storage medium.
    ''' </summary>
    ''' <param name="writer">Writer.</param>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The line is stored under the single key "Line" as six coordinates: start X, Y, Z, then end
      ' X, Y, Z.
      writer.SetLine("Line", New GH_IO.Types.GH_Line(m_value.From.X, m_value.From.Y, m_value.From.Z, m_value.To.X, m_value.To.Y, m_value.To.Z))
      Return True
    End Function


#End Region

#Region "BakeAware"

    Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid lines and lines shorter than 1e-32 are not added to the document, and obj_guid is
      ' then left as it came in.
      If (Not (IsValid)) Then
        Return False
      End If
      If (m_value.Length < 1.0E-32) Then
        Return False
      End If
      ' obj_guid receives the id that AddLine returns for the new document object.
      obj_guid = doc.Objects.AddLine(m_value, att)
      Return True
    End Function

#End Region

#Region "Preview"

    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box is the untransformed bounding box of the line, so the viewport keeps
        ' the whole segment in range.
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Lines have no shaded form; they appear only through DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes

    End Sub

    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Colour and thickness come from the preview arguments, so the caller's display state
      ' decides how the wire looks.
      args.Pipeline.DrawLine(m_value, args.Color, args.Thickness)
    End Sub

#End Region

#Region "Proxy"

    ''' <summary>
    ''' Emits a new proxy for this Goo class.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function EmitProxy() As Types.IGH_GooProxy
      Return New GH_LineProxy(Me)
    End Function

    ''' <summary>
    ''' The proxy edits the owning GH_Line's endpoints and length as text, and every setter writes
    ''' straight into Owner.m_value.
    ''' </summary>
    Public Class GH_LineProxy
      Inherits GH_GooProxy(Of GH_Line)

      Public Sub New(ByVal nOwner As GH_Line)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()

        Try

          ' The editor fades out while the user picks a line in Rhino; the Finally block brings it
          ' back even if picking throws.
          Instances.DocumentEditorFadeOut()

          Dim l As GH_Line = Getters.GH_LineGetter.GetLine()

          ' A Nothing result, such as a cancelled pick, leaves the owner's line unchanged.
          If l IsNot Nothing Then
            Owner.Value = l.Value
          End If

        Finally

          Instances.DocumentEditorFadeIn()

        End Try

      End Sub

      ''' <summary>
      ''' Each endpoint setter parses the text with StringToNumber and ignores anything that is not
      ''' a valid double, keeping the old coordinate. RefreshProperties.All makes the grid reread
      ''' the other properties, so Length updates after an endpoint edit.
      ''' </summary>
      <Description("X-component at start of line"),
       Category("Start"),
       DisplayName("X"),
       RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property Ax As String
        Get
          Return NumberToString(Owner.m_value.FromX)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.FromX = x
          End If
        End Set
      End Property
      <Description("Y-component at start of line"),
       Category("Start"),
       DisplayName("Y"),
       RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property Ay As String
        Get
          Return NumberToString(Owner.m_value.FromY)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.FromY = x
          End If
        End Set
      End Property
      <Description("Z-component at start of line"),
       Category("Start"),
       DisplayName("Z"),
       RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property Az As String
        Get
          Return NumberToString(Owner.m_value.FromZ)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.FromZ = x
          End If
        End Set
      End Property
      <Description("X-component at end of line"),
       Category("End"),
       DisplayName("X"),
       RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property Bx As String
        Get
          Return NumberToString(Owner.m_value.ToX)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.ToX = x
          End If
        End Set
      End Property
      <Description("Y-component at end of line"),
       Category("End"),
       DisplayName("Y"),
       RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property By As String
        Get
          Return NumberToString(Owner.m_value.ToY)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.ToY = x
          End If
        End Set
      End Property
      <Description("Z-component at end of line"),
       Category("End"),
       DisplayName("Z"),
       RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property Bz As String
        Get
          Return NumberToString(Owner.m_value.ToZ)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            Owner.m_value.ToZ = x
          End If
        End Set
      End Property
      <Description("Length of line segment"),
       Category("Properties"),
       RefreshProperties(System.ComponentModel.RefreshProperties.All)>
      Public Property Length As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
        Set(ByVal value As String)
          Dim x As Double = StringToNumber(value)
          If (RhinoMath.IsValidDouble(x)) Then
            ' Keeps the start point and direction and moves only the end. For a line from (0,0,0)
            ' to (3,4,0) the tangent is (0.6,0.8,0), so a length of 10 puts the end at (6,8,0) and
            ' a length of -5 puts it at (-3,-4,0).
            Dim currentTangent As Rhino.Geometry.Vector3d = Owner.m_value.UnitTangent
            Owner.m_value.To = Owner.m_value.From + (currentTangent * x)
          End If
        End Set
      End Property

    End Class

#End Region

  End Class
End Namespace
