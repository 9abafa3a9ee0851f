#Region "Imports"
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Getters
#End Region

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' GH_Line defines a Grasshopper Goo wrapper class for 
  ''' <see cref="Rhino.Geometry.Line"/> objects.
  ''' </summary>
  Public Class GH_Line
    Inherits GH_GeometricGoo(Of Line)
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the GH_Line class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Line class, wrapping 
    ''' an existing <see cref="Line"/>.
    ''' </summary>
    ''' <param name="line">A line segment.</param>
    Public Sub New(line As Line)
      ' Line is a structure, so the wrapper keeps its own copy and later changes to the caller's
      ' variable do not reach this instance.
      MyBase.New(line)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Line class, wrapping the 
    ''' underlying line value of <paramref name="other"/>.
    ''' </summary>
    ''' <param name="other">Line to wrap.</param>
    Public Sub New(other As GH_Line)
      ' Copying the structure is all a deep duplicate needs, because Line holds its two endpoints
      ' by value.
      MyBase.New(other.m_value)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns a deep duplicate of this instance.
    ''' </summary>
    ''' <returns>A new GH_Line and underlying Line.</returns>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateLine()
    End Function

    ''' <summary>
    ''' Returns a deep duplicate of this instance.
    ''' </summary>
    ''' <returns>A new GH_Line and underlying Line.</returns>
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateLine()
    End Function

    ''' <summary>
    ''' Returns a deep duplicate of this instance.
    ''' </summary>
    ''' <returns>A new GH_Line and underlying Line.</returns>
    Public Function DuplicateLine() As GH_Line
      ' Duplicate and DuplicateGeometry both come here, so any change to copying applies to all
      ' three.
      Return New GH_Line(Me)
    End Function

    ''' <summary>
    ''' Gets a value indicating whether or not this line is considered valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Gets a string stating why a line is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatLineValidity(m_value, "Line")
      End Get
    End Property

    ''' <summary>
    ''' Gets the Boundingbox of this line.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property

    ''' <summary>
    ''' Gets the world axis-aligned bounding box for the geometry. If the
    ''' geometry is empty or invalid, the returned bounding box is invalid.
    ''' </summary>
    ''' <param name="xform">A transform to apply to the geometry prior to
    ''' calculating the bounding box.</param>
    ''' <returns>Bounding box of this potentially transformed line segment.</returns>
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      ' Only the endpoints are transformed, because a transformed segment is still a segment and
      ' the box of its two transformed ends bounds it.
      Dim f As Point3d = m_value.From
      Dim t As Point3d = m_value.To

      f.Transform(xform)
      t.Transform(xform)

      ' The constructor uses the points as min and max corners in the order given, so a mirroring
      ' or rotating transform can leave a min coordinate above its max.
      Dim bbox As New Rhino.Geometry.BoundingBox(f, t)
      ' MakeValid swaps any such coordinate pair. Example: ends mirrored to (5,0,0) and (1,0,0)
      ' give min.X 5 and max.X 1, which become 1 and 5.
      bbox.MakeValid()
      Return bbox
    End Function

    ''' <summary>
    ''' Provides an implementation of the ToString() method. Formats the start 
    ''' and end points of the underlying <see cref="Line"/> geometry.
    ''' </summary>
    ''' <returns>A string with formatted, numeric values.</returns>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatLine(Me)
    End Function

    ''' <summary>
    ''' Gets the type description of this Goo type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A 3D line segment"
      End Get
    End Property

    ''' <summary>
    ''' Gets the type name of this Goo type.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Line"
      End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Transforms the underlying Line and returns the result.
    ''' </summary>
    ''' <param name="xform">Transform to apply.</param>
    ''' <returns>The transformed line.</returns>
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      ' An invalid line yields Nothing rather than a transformed result, so callers must check for
      ' it.
      If Not IsValid Then
        Return Nothing
      End If

      ' The transform edits this instance in place and returns it, so every holder of this wrapper
      ' sees the moved line. Duplicate first to keep the original.
      m_value.Transform(xform)
      Return Me
    End Function

    ''' <summary>
    ''' Morphs the underlying Line and returns the result.
    ''' </summary>
    ''' <param name="xmorph">Morph to apply.</param>
    ''' <returns>The morphed curve.</returns>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then
        Return Nothing
      End If

      ' A morph can bend the segment, so the result is a new GH_Curve built from a NURBS copy, and
      ' this line is left unchanged.
      Dim nc As NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(nc)
      Return New GH_Curve(nc)
    End Function

#End Region

#Region "Casting Methods"
    ''' <summary>
    ''' Attempt to cast a raw instance to this wrapper.
    ''' </summary>
    ''' <param name="source">Instance to cast from.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHLine(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Attempt to cast this wrapper to a raw instance.
    ''' </summary>
    ''' <typeparam name="T">Type to cast to.</typeparam>
    ''' <param name="target">Instance of the output type or any assignable type.</param>
    ''' <returns>True on success or false on failure.</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' If you can duplicate the underlying type, the following logic will be sufficient.
      ' It can otherwise be ignored.

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_line) Then
        ' Line is a structure, so the target receives a copy and editing it does not change this
        ' wrapper. This branch also matches Object, which every type is assignable to.
        target = DirectCast(CObj(m_value), T)
        Return True
      End If

      ' If you cannot duplicate the underlying type, you will have to write extra logic and 
      ' add it inbetween these lines. If you cannot cast to the desired type, simply return false.

      Return False
    End Function
#End Region

#Region "I/O methods"
    ''' <summary>
    ''' Writes the underlying Rhino data type to a Grasshopper Binary Writer.
    ''' </summary>
    ''' <param name="writer">Writer to write data to.</param>
    ''' <returns>True on success; false on failure.</returns>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Stored as one item named "Line" holding six coordinates, start point first, then end
      ' point.
      writer.SetLine("Line", New GH_IO.Types.GH_Line(
        m_value.From.X, m_value.From.Y, m_value.From.Z,
        m_value.To.X, m_value.To.Y, m_value.To.Z))
      Return True
    End Function
#End Region

#Region "IGH_BakeAwareData"
    ''' <summary>
    ''' Provides an implementation of IGH_BakeAwareData that allows lines to be 
    ''' baked in Grasshopper.
    ''' </summary>
    ''' <param name="doc">Bake document.</param>
    ''' <param name="att">Bake attributes.</param>
    ''' <param name="obj_guid">Identifier of newly created object.</param>
    ''' <returns>
    ''' True on success; false on error.
    ''' </returns>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then
        Return False
      End If
      ' Segments shorter than 1e-32 are refused as well, so a line with coincident ends is not
      ' added to the document. On either refusal obj_guid is left unchanged.
      If m_value.Length < 1.0E-32 Then
        Return False
      End If

      obj_guid = doc.Objects.AddLine(m_value, att)
      Return True
    End Function

    ''' <summary>
    ''' Gets the clipping box of the line preview.
    ''' </summary>
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box is the untransformed bounding box of the segment.
        Return Boundingbox
      End Get
    End Property

    ''' <summary>
    ''' Lines have no shaded preview.
    ''' </summary>
    ''' <param name="args">Arguments for shade preview.</param>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    ''' <summary>
    ''' Draws the Line
    ''' </summary>
    ''' <param name="args">Arguments for wire preview.</param>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' Colour and thickness come from args; this class keeps no display settings of its own.
      args.Pipeline.DrawLine(m_value, args.Color, args.Thickness)
    End Sub
#End Region

#Region "Scripting Proxies"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      ' The proxy edits this instance directly, not a copy.
      Return New GH_LineProxy(Me)
    End Function

    Public Class GH_LineProxy
      Inherits GH_GooProxy(Of GH_Line)

      Public Sub New(nOwner As GH_Line)
        MyBase.New(nOwner)
      End Sub

      ''' <summary>
      ''' The document editor is faded out while the user picks a line in Rhino. Finally brings it
      ''' back even when picking throws, and a cancelled pick returns Nothing and leaves the value
      ''' unchanged.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim gh_line As GH_Line = GH_LineGetter.GetLine()
          If gh_line IsNot Nothing Then
            Owner.Value = gh_line.Value
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      ''' <summary>
      ''' Each coordinate setter ignores text that does not give a valid double and leaves the
      ''' coordinate as it was. RefreshProperties.All makes the grid re-read every row, so Length
      ''' updates after a coordinate edit.
      ''' </summary>
      <DisplayName("X"), Category("Start"), Description("X-component at start of line")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Ax As String
        Get
          Return NumberToString(Owner.m_value.FromX)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          If Not RhinoMath.IsValidDouble(val) Then Return
          Owner.m_value.FromX = val
        End Set
      End Property

      <DisplayName("Y"), Category("Start"), Description("Y-component at start of line")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Ay As String
        Get
          Return NumberToString(Owner.m_value.FromY)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          If Not RhinoMath.IsValidDouble(val) Then Return
          Owner.m_value.FromY = val
        End Set
      End Property

      <DisplayName("Z"), Category("Start"), Description("Z-component at start of line")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Az As String
        Get
          Return NumberToString(Owner.m_value.FromZ)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          If Not RhinoMath.IsValidDouble(val) Then Return
          Owner.m_value.FromZ = val
        End Set
      End Property

      <DisplayName("X"), Category("End"), Description("X-component at end of line")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Bx As String
        Get
          Return NumberToString(Owner.m_value.ToX)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          If Not RhinoMath.IsValidDouble(val) Then Return
          Owner.m_value.ToX = val
        End Set
      End Property

      <DisplayName("Y"), Category("End"), Description("Y-component at end of line")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property By As String
        Get
          Return NumberToString(Owner.m_value.ToY)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          If Not RhinoMath.IsValidDouble(val) Then Return
          Owner.m_value.ToY = val
        End Set
      End Property

      <DisplayName("Z"), Category("End"), Description("Z-component at end of line")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Bz As String
        Get
          Return NumberToString(Owner.m_value.ToZ)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          If Not RhinoMath.IsValidDouble(val) Then Return
          Owner.m_value.ToZ = val
        End Set
      End Property

      <Category("Properties"), Description("Length of line segment")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property Length As String
        Get
          Return NumberToString(Owner.m_value.Length)
        End Get
        Set(value As String)
          Dim val As Double = StringToNumber(value)
          If Not RhinoMath.IsValidDouble(val) Then Return
          ' The start point and direction are kept and only the end moves. Example: from (0,0,0)
          ' to (3,4,0) with length 10 gives tangent (0.6,0.8,0) and end (6,8,0). A negative length
          ' puts the end on the other side of the start.
          Dim unit As Vector3d = Owner.m_value.UnitTangent
          Owner.m_value.To = Owner.m_value.From + unit * val
        End Set
      End Property
    End Class
#End Region
  End Class

End Namespace
