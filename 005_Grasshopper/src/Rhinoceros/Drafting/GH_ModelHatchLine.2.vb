' Represents one hatch pattern line as Grasshopper model data. The nested Attributes record holds
' the angle, base point, offset and dash segments, and the outer GH_ModelHatchLine exposes them
' read-only. Attributes.From copies a Rhino HatchLine into a record, and ToHatchLine builds a new
' HatchLine from one; the widening operators chain these calls so Rhino hatch lines and wrappers
' convert in either direction. Equality and hashing compare members structurally, so two records
' whose segment arrays hold the same values match even when the arrays are different objects.
' Write and Read handle the base data first and then the hatch keys.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Drafting

  <TypeName("Hatch Line")>
  <TypeDescription("Rhino model hatch line")>
  Public NotInheritable Class GH_ModelHatchLine
    Inherits GH_ModelData

    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

#Region "definitions"

      Private _Angle As Double
      Private _Base As Rhino.Geometry.Point2d
      Private _Offset As Rhino.Geometry.Vector2d
      ''' <summary>
      ''' Dash pattern as returned by GetDashes. Nothing and an empty array are kept apart, and
      ''' ToDetails reports them differently.
      ''' </summary>
      Private _Segments() As Double
#End Region

#Region "properties"
      ''' <summary>
      ''' The first four lines are always present. Base is shown as a point at Z = 0, and Offset is
      ''' split into its X part (Shift) and its Y part (Offset).
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String) From {
          $"Start Point = {GH_Format.FormatPoint(New Rhino.Geometry.Point3d(Base.X, Base.Y, 0D))}",
          $"Direction = {GH_Format.FormatDouble(Angle)}",
          $"Shift = {GH_Format.FormatDouble(Offset.X)}",
          $"Offset = {GH_Format.FormatDouble(Offset.Y)}"
         }
        ' Nothing segments print "Undefined" and an empty array adds no line, while {1, 0.5}
        ' prints "Segments = 1,0.5".
        If Segments IsNot Nothing Then
          If Segments.Count > 0 Then
            details.Add($"Segments = {String.Join(",", Segments)}")
          End If
        Else
          details.Add($"Segments = Undefined")
        End If
        ' Every line gets a two-space indent, and the lines are joined with the platform newline.
        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      Public Property Angle() As Double
        Get
          Return _Angle
        End Get
        Set
          _Angle = Value
        End Set
      End Property

      Public Property Base() As Rhino.Geometry.Point2d
        Get
          Return _Base
        End Get
        Set
          _Base = Value
        End Set
      End Property

      Public Property Offset() As Rhino.Geometry.Vector2d
        Get
          Return _Offset
        End Get
        Set
          _Offset = Value
        End Set
      End Property

      Public Property Segments() As Double()
        Get
          Return _Segments
        End Get
        Set
          _Segments = Value
        End Set
      End Property

#End Region

#Region "operators"

      Public Overrides Function GetHashCode() As Integer
        ' The structural comparer hashes array elements instead of the array reference, so equal
        ' segment lists give equal hashes, consistent with Equals; a Nothing array hashes to 0.
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return comparer.GetHashCode(Angle) _
          Xor comparer.GetHashCode([Base]) _
          Xor comparer.GetHashCode([Offset]) _
          Xor comparer.GetHashCode(Segments)
      End Function
      Public Overloads Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        If other Is Nothing Then Return False
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return comparer.Equals(Angle, other.Angle) _
          AndAlso comparer.Equals([Base], other.Base) _
          AndAlso comparer.Equals([Offset], other.Offset) _
          AndAlso comparer.Equals(Segments, other.Segments)
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelHatchLine(Me)
      End Function

#End Region

#Region "methods"

      ''' <summary>
      ''' Returns Nothing for a Nothing hatch line, and the CType operator from HatchLine then
      ''' passes that through as a Nothing wrapper.
      ''' </summary>
      Public Shared Function From(modelHatchLine As Rhino.DocObjects.HatchLine) As Attributes
        If modelHatchLine Is Nothing Then Return Nothing
        Return New Attributes() With {
          .[Angle] = modelHatchLine.Angle,
          .[Base] = modelHatchLine.BasePoint,
          .Offset = modelHatchLine.Offset,
          .Segments = modelHatchLine.GetDashes.ToArray
        }
      End Function

      Public Function ToHatchLine() As Rhino.DocObjects.HatchLine
        Dim modelHatchLine = New Rhino.DocObjects.HatchLine With {
          .Angle = Angle,
          .BasePoint = [Base],
          .Offset = Offset
        }
        ' SetDashes receives an empty sequence when no segments are defined.
        modelHatchLine.SetDashes(If(Segments Is Nothing, Enumerable.Empty(Of Double), Segments))
        Return modelHatchLine
      End Function

      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

        If Not MyBase.Write(writer) Then
          Return False
        End If

        ' Nothing for a Double, Point2d or Vector2d is its zero value, so zero members are not
        ' written. Read restores zero when a key is absent, so a round trip keeps them.
        If Not Angle = Nothing Then
          writer.SetDouble("Angle", Angle)
        End If

        If Not [Base] = Nothing Then
          writer.SetPoint2D("Base", New GH_IO.Types.GH_Point2D(Base.X, Base.Y))
        End If

        If Not Offset = Nothing Then
          writer.SetPoint2D("Offset", New GH_IO.Types.GH_Point2D(Offset.X, Offset.Y))
        End If

        GH_ModelData.Write(writer, "Segments", Segments)

        Return True
      End Function

      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

        If Not MyBase.Read(reader) Then
          Return False
        End If

        ' Angle is passed ByRef, which VB handles for a property by copying the value read back
        ' through the setter. On a missing key, Angle is reset to 0.
        If Not reader.TryGetDouble("Angle", Angle) Then
          Angle = Nothing
        End If

        Dim base2d As GH_IO.Types.GH_Point2D
        ' A missing Base key leaves the point at (0, 0); otherwise the stored X and Y are copied
        ' into a Point2d.
        If Not reader.TryGetPoint2D("Base", base2d) Then
          [Base] = Nothing
        Else
          [Base] = New Rhino.Geometry.Point2d(base2d.x, base2d.y)
        End If

        Dim offset2d As GH_IO.Types.GH_Point2D
        If Not reader.TryGetPoint2D("Offset", offset2d) Then
          [Offset] = Nothing
        Else
          [Offset] = New Rhino.Geometry.Vector2d(offset2d.x, offset2d.y)
        End If

        GH_ModelData.Read(reader, "Segments", Segments)

        Return True
      End Function

#End Region


    End Class

#Region "properties"

    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes

    ''' <summary>
    ''' Returns what Clone yields, cast to the nested Attributes type.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Shadows the base property with the nested type; the getter's cast expects the stored
    ''' attributes to be of this type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = [Value]
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public ReadOnly Property Angle As Double
      Get
        Return Attribs.Angle
      End Get
    End Property

    Public ReadOnly Property [Base] As Rhino.Geometry.Point2d
      Get
        Return Attribs.Base
      End Get
    End Property

    Public ReadOnly Property [Offset] As Rhino.Geometry.Vector2d
      Get
        Return Attribs.Offset
      End Get
    End Property

    Public ReadOnly Property Segments As IEnumerable(Of Double)
      Get
        Return Attribs.Segments
      End Get
    End Property

#End Region

#Region "constructors"
    ''' <summary>
    ''' Every parameterless instance is built on the one shared default attributes object.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(hatchLine As Rhino.DocObjects.HatchLine)
      MyBase.New(Attributes.From(hatchLine))
    End Sub

#End Region

#Region "operators"

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ModelHatchLine
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelHatchLine(attributes)
    End Operator

    Public Overloads Shared Widening Operator CType(hatchLine As Rhino.DocObjects.HatchLine) As GH_ModelHatchLine
      Return CType(Attributes.From(hatchLine), GH_ModelHatchLine)
    End Operator
    ''' <summary>
    ''' Goes through the wrapped attributes' ToHatchLine, so each conversion produces a new Rhino
    ''' HatchLine.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(hatchLine As GH_ModelHatchLine) As Rhino.DocObjects.HatchLine
      Return hatchLine.Attribs.ToHatchLine
    End Operator

#End Region

  End Class

End Namespace
