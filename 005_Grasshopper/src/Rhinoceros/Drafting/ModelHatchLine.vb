' Wraps a Rhino hatch line as a Grasshopper value whose only state is the nested Attributes
' structure: angle, base point, row offset and the dash/gap lengths. Conversion runs from
' HatchLine through Attributes.From into a ModelHatchLine, and back out through ToHatchLine. Cast
' accepts either a boxed Attributes or a HatchLine. Equality and hashing defer to Attributes,
' which compares field by field, so two wrappers holding equal values are equal. Persistence hands
' the structure to ModelValue, and the structure implements GH_ISerializable itself, writing only
' fields that differ from their defaults.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Collections.Immutable
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Grasshopper model hatch line wrapper class.
  ''' </summary>
  <TypeName("Hatch Line")> <TypeDescription("Rhino model hatch line")>
  Public NotInheritable Class ModelHatchLine
    Inherits ModelValue

#Region "common"
    Public Overrides Function ToString() As String
      Return TypeName
    End Function
    Public Overrides Function GetHashCode() As Integer
      Return _Attributes.GetHashCode()
    End Function
    Public Overrides Overloads Function Equals(other As Object) As Boolean
      Dim _other As ModelHatchLine = TryCast(other, ModelHatchLine)
      If _other Is Nothing Then Return False
      Return _other._Attributes.Equals(_Attributes)
    End Function
#End Region

#Region "members"
    ''' <summary>
    ''' Attributes is a value type, so the parameterless constructor leaves a zero angle, origin
    ''' base, zero offset and empty Segments rather than Nothing.
    ''' </summary>
    Private _Attributes As Attributes
    ''' <summary>
    ''' Gets any represented attribute data.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function
#End Region

#Region "constructors"
    Public Sub New()
    End Sub
    Public Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub
    Public Sub New(hatchLine As HatchLine)
      _Attributes = Attributes.From(hatchLine)
    End Sub
#End Region

#Region "model value properties"
    ''' <summary>
    ''' Internal access to scripting variable for overrides.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Attributes
    End Function
    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return String.Empty
      End Get
    End Property
#End Region

#Region "model hatch line properties"
    ''' <summary>
    ''' Gets the angle in radians.
    ''' </summary>
    Public ReadOnly Property Angle As Double
      Get
        Return _Attributes.Angle
      End Get
    End Property
    ''' <summary>
    ''' Gets the base point.
    ''' </summary>
    Public ReadOnly Property Base As Point2d
      Get
        Return _Attributes.Base
      End Get
    End Property
    ''' <summary>
    ''' Gets the translation offset between rows.
    ''' </summary>
    Public ReadOnly Property Offset As Vector2d
      Get
        Return _Attributes.Offset
      End Get
    End Property
    ''' <summary>
    ''' Gets the even-index pen dash deltas followed by odd-index pen gap deltas.
    ''' </summary>
    Public ReadOnly Property Segments As IReadOnlyList(Of Double)
      Get
        Return _Attributes.Segments
      End Get
    End Property
#End Region

#Region "model hatch line casting"
    ''' <summary>
    ''' Creates a new model hatch line from attributes.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelHatchLine
      Return New ModelHatchLine(attributes)
    End Operator
    ''' <summary>
    ''' Creates a new model hatch line from another hatch line.
    ''' </summary>
    Public Shared Widening Operator CType(hatchLine As HatchLine) As ModelHatchLine
      ' Goes through the Attributes widening operator above; a Nothing hatch line yields a wrapper
      ' around default attributes, because From returns the default structure.
      Return Attributes.From(hatchLine)
    End Operator
    ''' <summary>
    ''' Casts a supplied object to a model hatch line if possible.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelHatchLine
      ' A boxed nullable Attributes boxes as a plain Attributes, so this test matches boxed
      ' structures; any source that is neither Attributes nor HatchLine gives Nothing.
      If TypeOf source Is Attributes? Then
        Return DirectCast(source, Attributes?).GetValueOrDefault()
      ElseIf TypeOf source Is HatchLine Then
        Return DirectCast(source, HatchLine)
      End If
      Return Nothing
    End Function
    Public Function ToHatchLine() As HatchLine
      Return _Attributes.ToHatchLine()
    End Function
#End Region

#Region "model hatch line structures"
    ''' <summary>
    ''' Lightweight representation of a Rhino hatch line.
    ''' </summary>
    Public Structure Attributes
      Implements GH_IO.GH_ISerializable

      Public Property Angle As Double
      Public Property Base As Point2d
      Public Property Offset As Vector2d

      ''' <summary>
      ''' Nothing here stands for "no segments"; the property below never exposes that Nothing.
      ''' </summary>
      Private _Segments As IReadOnlyList(Of Double)
      Public Property Segments As IReadOnlyList(Of Double)
        Get
          ' An unset list reads as an empty array, so callers can enumerate Segments without a
          ' null check.
          Return If(_Segments, Array.Empty(Of Double)())
        End Get
        Set(value As IReadOnlyList(Of Double))
          ' An empty list is stored as Nothing, so an explicitly empty list and a never-set one
          ' behave the same in equality and in Write.
          If value.Count = 0 Then
            _Segments = Nothing
            Return
          End If
          _Segments = value
        End Set
      End Property

      Public Overrides Function GetHashCode() As Integer
        ' StructuralEqualityComparer compares arrays element by element, so two separately built
        ' Segments arrays with the same values hash and compare equal.
        Dim cmp = StructuralComparisons.StructuralEqualityComparer
        Return _
          cmp.GetHashCode(Angle) Xor
          cmp.GetHashCode(Base) Xor
          cmp.GetHashCode(Offset) Xor
          cmp.GetHashCode(Segments)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim cmp = StructuralComparisons.StructuralEqualityComparer
        Return _
          cmp.Equals(Angle, other.Angle) AndAlso
          cmp.Equals(Base, other.Base) AndAlso
          cmp.Equals(Offset, other.Offset) AndAlso
          cmp.Equals(Segments, other.Segments)
      End Function

      Public Shared Function From(modelHatchLine As HatchLine) As Attributes
        ' In a function returning a structure, Nothing gives the default Attributes, not a null
        ' reference.
        If modelHatchLine Is Nothing Then Return Nothing
        Return New Attributes() With {
          .Angle = modelHatchLine.Angle,
          .Base = modelHatchLine.BasePoint,
          .Offset = modelHatchLine.Offset,
          .Segments = modelHatchLine.GetDashes().ToArray()
        }
      End Function

      Public Function ToHatchLine() As HatchLine
        Dim hatchLine As New HatchLine()
        With hatchLine
          .Angle = Angle
          .BasePoint = Base
          .Offset = Offset
        End With
        hatchLine.SetDashes(If(Segments, Enumerable.Empty(Of Double)()))
        Return hatchLine
      End Function

      ''' <summary>
      ''' Scales only lengths; the angle is unchanged. Example: factor 2 turns Base (1, 3) into (2,
      ''' 6) and Segments {1, 0.5} into {2, 1}. A factor of exactly 1 returns early and skips
      ''' reallocating the array.
      ''' </summary>
      Friend Sub Scale(factor As Double)
        If factor = 1.0 Then Return
        Base *= factor
        Offset *= factor
        If Segments Is Nothing Then Return
        ' Assigns through the setter, so an empty result is still stored as Nothing.
        Segments = (From value In Segments Select value * factor).ToArray()
      End Sub

      ''' <summary>
      ''' Skipping default values keeps the archive small; Read restores the same defaults when a
      ''' key is missing, so the round trip is preserved.
      ''' </summary>
      Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        If Angle <> 0.0 Then writer.SetDouble("Angle", Angle)
        If Base <> Point2d.Origin Then writer.SetPoint2D("Base", New GH_IO.Types.GH_Point2D(Base.X, Base.Y))
        If Offset <> Vector2d.Zero Then writer.SetPoint2D("Offset", New GH_IO.Types.GH_Point2D(Offset.X, Offset.Y))
        ' Passes the backing field rather than the property, so an absent list is written as
        ' Nothing instead of an empty array.
        ModelData.Write(writer, "Segments", _Segments)
        Return True
      End Function
      Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        If Not reader.TryGetDouble("Angle", Angle) Then Angle = 0.0
        Dim basePoint As GH_IO.Types.GH_Point2D, offsetPoint As GH_IO.Types.GH_Point2D
        If Not reader.TryGetPoint2D("Base", basePoint) Then
          Me.Base = Point2d.Origin
        Else
          Me.Base = New Point2d(basePoint.x, basePoint.y)
        End If
        If Not reader.TryGetPoint2D("Offset", offsetPoint) Then
          Me.Offset = Vector2d.Zero
        Else
          Me.Offset = New Vector2d(offsetPoint.x, offsetPoint.y)
        End If
        ' Reads straight into the backing field, which bypasses the setter's empty-to-Nothing
        ' rule.
        ModelData.Read(reader, "Segments", _Segments)
        Return True
      End Function
    End Structure
#End Region

#Region "model hatch line serialzation"
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return ModelValue.WriteValue(writer, _Attributes)
    End Function
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ModelValue.ReadValue(reader, _Attributes)
    End Function
#End Region

  End Class

End Namespace
