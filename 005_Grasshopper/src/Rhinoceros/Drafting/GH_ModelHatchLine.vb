Namespace Grasshopper.Rhinoceros.Drafting
  '''<summary>
  '''Model hatch line.
  '''</summary>
  <Grasshopper.Kernel.Types.TypeName("Hatch Line")>
  <Grasshopper.Kernel.Types.TypeDescription("Rhino model hatch line")>
  Public NotInheritable Class GH_ModelHatchLine
    Inherits GH_ModelValue

    ''' <summary>
    ''' Holds the line as a value. The parameterless constructor leaves default Attributes: angle 0,
    ''' base at the origin, zero offset and Segments Nothing.
    ''' </summary>
    Private _Attributes As Attributes

#Region "serialization"

    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function

    Public Sub New()
    End Sub
    Public Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub
    Public Sub New(hatchLine As Rhino.DocObjects.HatchLine)
      _Attributes = Attributes.From(modelHatchLine:=hatchLine)
    End Sub
    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Attributes
    End Function

#End Region

#Region "properties"

    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return String.Empty
      End Get
    End Property
    Public ReadOnly Property Angle As Double
      Get
        Return _Attributes.Angle
      End Get
    End Property
    Public ReadOnly Property Base As Rhino.Geometry.Point2d
      Get
        Return _Attributes.Base
      End Get
    End Property
    Public ReadOnly Property Offset As Rhino.Geometry.Vector2d
      Get
        Return _Attributes.Offset
      End Get
    End Property
    Public ReadOnly Property Segments As IReadOnlyList(Of Double)
      Get
        Return _Attributes.Segments
      End Get
    End Property

#End Region

#Region "members"

    ''' <summary>
    '''Converts a set of <see cref="Attributes"/> to a <see cref="GH_ModelHatchLine"/> data type.
    '''</summary>
    ''' <param name="attributes">Input attributes.</param>
    ''' <returns>Output model hatch line data type.</returns>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelHatchLine
      Return New GH_ModelHatchLine(attributes)
    End Operator
    ''' <summary>
    '''Converts a Rhino <see cref="Rhino.DocObjects.HatchLine"/> line to a <see cref="GH_ModelHatchLine"/> data type.
    '''</summary>
    ''' <param name="hatchLine">Input HatchLine line.</param>
    ''' <returns>Output model HatchLine line data type.</returns>
    Public Shared Widening Operator CType(hatchLine As Rhino.DocObjects.HatchLine) As GH_ModelHatchLine
      ' Goes through the Attributes operator, so both conversions build the value the same way.
      Return CType(Attributes.From(modelHatchLine:=hatchLine), GH_ModelHatchLine)
    End Operator
    ''' <summary>
    '''Attempts to cast a given object to a <see cref="GH_ModelHatchLine"/> data type.
    '''</summary>
    ''' <param name="source">Source object to cast.</param>
    ''' <returns>Resulting HatchLine or Nothing on failure.</returns>
    Public Shared Function PreferredCast(source As Object) As GH_ModelHatchLine
      ' A boxed Attributes also matches Attributes?, so a plain Attributes value passes this test.
      ' Nothing matches neither branch and yields Nothing.
      If TypeOf source Is Attributes? Then
        Return CType(CType(source, Attributes?).GetValueOrDefault, GH_ModelHatchLine)
      ElseIf TypeOf source Is Rhino.DocObjects.HatchLine Then
        Return CType(CType(source, Rhino.DocObjects.HatchLine), GH_ModelHatchLine)
      Else
        Return Nothing
      End If
    End Function
    Public Function ToHatchLine() As Rhino.DocObjects.HatchLine
      Return _Attributes.ToHatchLine()
    End Function

#End Region

#Region "serialization methods"

    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return WriteValue(writer, _Attributes)
    End Function
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ReadValue(reader, _Attributes)
    End Function

#End Region

#Region "nested types"

    Public Structure Attributes
      Implements GH_IO.GH_ISerializable

#Region "properties"

      '''<summary>
      '''Angle to rotate lines in each repeating pattern.
      '''</summary>
      Public Property Angle As Double
      '''<summary>
      '''Location of a point that lies on at least one of the repeating lines in the hatch.
      '''</summary>
      Public Property Base As Rhino.Geometry.Point2d
      '''<summary>
      '''Distance and direction of repeating lines.
      '''</summary>
      Public Property Offset As Rhino.Geometry.Vector2d
      '''<summary>
      '''Collection of dash and space values for use in creating dashed lines.
      '''A positive value is a pen down position (draws a dash) while a negative value is a pen up position (draws a space).
      '''</summary>
      Public Property Segments As IReadOnlyList(Of Double)

#End Region

#Region "methods"

      Public Overrides Function GetHashCode() As Integer
        ' StructuralEqualityComparer compares arrays element by element, and From stores Segments
        ' as an array, so equal dash lists hash and compare alike. Other list types fall back to
        ' their own Equals, and Nothing Segments hashes to 0.
        Dim e As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return e.GetHashCode(Angle) Xor e.GetHashCode(Base) Xor e.GetHashCode(Offset) Xor e.GetHashCode(Segments)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim e As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return e.Equals(Angle, other.Angle) AndAlso
               e.Equals(Base, other.Base) AndAlso
               e.Equals(Offset, other.Offset) AndAlso
               e.Equals(Segments, other.Segments)
      End Function
      Public Shared Function From(modelHatchLine As Rhino.DocObjects.HatchLine) As Attributes
        If modelHatchLine Is Nothing Then
          ' Returning Nothing from a structure function yields the default Attributes, not a null,
          ' so a missing hatch line becomes an all-default line.
          Return Nothing
        Else
          Return New Attributes With
                 {
                      .Angle = modelHatchLine.Angle,
                      .Base = modelHatchLine.BasePoint,
                      .Offset = modelHatchLine.Offset,
                      .Segments = modelHatchLine.GetDashes.ToArray()
                 }
        End If
      End Function
      Public Function ToHatchLine() As Rhino.DocObjects.HatchLine
        Dim modelHatchLine = New Rhino.DocObjects.HatchLine With
                             {
                                  .Angle = Angle,
                                  .BasePoint = Base,
                                  .Offset = Offset
                             }
        ' Nothing Segments is passed as an empty dash list.
        modelHatchLine.SetDashes(If(Segments, Enumerable.Empty(Of Double)))
        Return modelHatchLine
      End Function

#End Region

#Region "serialization methods"

      Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ' Default values are not written. Read restores the same defaults when an item is missing,
        ' so a write followed by a read gives back the same value.
        If Not Angle = 0.0 Then writer.SetDouble("Angle", Angle)
        If Not Base = Rhino.Geometry.Point2d.Origin Then writer.SetPoint2D("Base", New GH_IO.Types.GH_Point2D(Base.X, Base.Y))
        If Not Offset = Rhino.Geometry.Vector2d.Zero Then writer.SetPoint2D("Offset", New GH_IO.Types.GH_Point2D(Offset.X, Offset.Y))
        GH_ModelData.Write(writer, "Segments", Segments)
        Return True
      End Function
      Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ' Each field is reset when its item is missing, so a reused structure does not keep
        ' earlier values. VB copies each ByRef result back into its property.
        Dim pt0 As GH_IO.Types.GH_Point2D = Nothing
        Dim pt1 As GH_IO.Types.GH_Point2D = Nothing
        If Not reader.TryGetDouble("Angle", Angle) Then Angle = 0.0
        If Not reader.TryGetPoint2D("Base", pt0) Then Base = Rhino.Geometry.Point2d.Origin Else Base = New Rhino.Geometry.Point2d(pt0.x, pt0.y)
        If Not reader.TryGetPoint2D("Offset", pt1) Then Offset = Rhino.Geometry.Vector2d.Zero Else Offset = New Rhino.Geometry.Vector2d(pt1.x, pt1.y)
        GH_ModelData.Read(reader, "Segments", Segments)
        Return True
      End Function

#End Region

    End Structure

#End Region

  End Class
End Namespace
