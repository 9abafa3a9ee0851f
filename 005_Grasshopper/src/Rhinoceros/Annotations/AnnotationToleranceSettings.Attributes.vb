' Holds the annotation tolerance fields of a Rhino dimension style as nullable values, where
' Nothing marks a field the source style does not override. From fills an instance from a
' DimensionStyle, and ToDetails renders the set fields as indented text. ToModelData wraps the
' instance in the outer settings type, and Write and Read persist the base attribute data before
' the six tolerance keys. Equality, hashing and equivalence all run over the same six fields. The
' interface entry points are routed to one Equivalents and one GetHashCode, each taking a chosen
' comparer.
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports GH_IO.Serialization

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations
  Partial Public NotInheritable Class AnnotationToleranceSettings

    ''' <summary>
    ''' Attribute set owned by AnnotationToleranceSettings; the outer type only reads these
    ''' properties, so values enter through From, Read or direct property assignment.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelData.Attributes
      Implements System.Collections.IStructuralEquatable
      Implements System.IEquatable(Of Attributes)
      Implements IEquivatable(Of Attributes)

#Region "Tolerance"
      ''' <summary>
      ''' Nothing means not overridden: From leaves it unset, ToDetails omits it and the conversion
      ''' to DimensionStyle skips it.
      ''' </summary>
      Public Property ToleranceFormat As DimensionStyle.ToleranceDisplayFormat?

      Public Property ToleranceResolution As Integer?

      Public Property AlternateToleranceResolution As Integer?

      Public Property ToleranceUpperValue As Double?

      Public Property ToleranceLowerValue As Double?

      Public Property ToleranceHeightScale As Double?
#End Region

#Region "ModelData.Attributes"
      ''' <summary>
      ''' Object equality goes through DefaultEquality, while the typed IEquatable overload below
      ''' uses DefaultEquivalence.
      ''' </summary>
      Public Overrides Function Equals(ByVal other As Object) As Boolean
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      Protected Overloads Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer
        ' Combines the six per-field hashes with Xor over the same fields Equivalents compares, so
        ' objects the comparer treats as equal field by field get equal hashes.
        Return comparer.GetHashCode(ToleranceFormat) Xor
          comparer.GetHashCode(ToleranceResolution) Xor
          comparer.GetHashCode(AlternateToleranceResolution) Xor
          comparer.GetHashCode(ToleranceUpperValue) Xor
          comparer.GetHashCode(ToleranceLowerValue) Xor
          comparer.GetHashCode(ToleranceHeightScale)
      End Function

      ''' <summary>
      ''' Explicit IStructuralEquatable entry point that forwards to the protected overload, keeping
      ''' a single hashing path.
      ''' </summary>
      Private Function iGetHashCode(ByVal comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        Return Me.GetHashCode(comparer)
      End Function

      Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      Protected Overloads Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
        ' TryCast yields Nothing for any argument that is not an Attributes, which Equivalents
        ' turns into False; the plain comparer is adapted to an equivalence comparer first.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Function iEquals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        Return Me.Equals(other, comparer)
      End Function

      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        ' A null other is never equivalent, even when all six fields here are Nothing.
        If other Is Nothing Then Return False

        ' AndAlso stops at the first differing field; the comparer decides how two Nothing values
        ' or two doubles are compared.
        Return comparer.Equivalents(ToleranceFormat, other.ToleranceFormat) AndAlso
          comparer.Equivalents(ToleranceResolution, other.ToleranceResolution) AndAlso
          comparer.Equivalents(AlternateToleranceResolution, other.AlternateToleranceResolution) AndAlso
          comparer.Equivalents(ToleranceUpperValue, other.ToleranceUpperValue) AndAlso
          comparer.Equivalents(ToleranceLowerValue, other.ToleranceLowerValue) AndAlso
          comparer.Equivalents(ToleranceHeightScale, other.ToleranceHeightScale)
      End Function

      Private Function iEquivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function
#End Region

      ''' <summary>
      ''' Builds one line per set field and skips Nothing values, so an instance with no overrides
      ''' yields an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lines = New List(Of String)

        If ToleranceFormat IsNot Nothing Then
          lines.Add($"Tolerance Format = {ToleranceFormat}")
        End If
        If ToleranceResolution IsNot Nothing Then
          lines.Add($"Tolerance Resolution = {GH_Format.FormatInteger(ToleranceResolution.Value)}")
        End If
        If AlternateToleranceResolution IsNot Nothing Then
          lines.Add($"Alt. Tolerance Resolution = {GH_Format.FormatInteger(AlternateToleranceResolution.Value)}")
        End If
        If ToleranceUpperValue IsNot Nothing Then
          lines.Add($"Tolerance Upper Value = {GH_Format.FormatDouble(ToleranceUpperValue.Value)}")
        End If
        If ToleranceLowerValue IsNot Nothing Then
          lines.Add($"Tolerance Lower Value = {GH_Format.FormatDouble(ToleranceLowerValue.Value)}")
        End If
        If ToleranceHeightScale IsNot Nothing Then
          ' Height scale is shown multiplied by 100, so a stored 0.5 prints as the formatted value
          ' of 50.
          lines.Add($"Tolerance Height Scale = {GH_Format.FormatDouble(ToleranceHeightScale.Value * 100)}")
        End If

        ' Each line gets a two-space indent, and lines are joined with the platform newline, with
        ' no trailing newline.
        Return String.Join(Environment.NewLine, From line In lines Where Not String.IsNullOrWhiteSpace(line) Select "  " & line)
      End Function

      Public Overrides Function ToModelData() As ModelData
        Return New AnnotationToleranceSettings(Me)
      End Function

      ''' <summary>
      ''' Returns Nothing for a null style; otherwise copies only the tolerance fields the style
      ''' reports as overridden and leaves the rest Nothing. For example, a style that overrides
      ''' only ToleranceResolution = 2 gives an instance with just that one value set.
      ''' </summary>
      Public Overloads Shared Function [From](ByVal dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing

        Dim Attributes = New Attributes

#Region "Tolerance"
        ' The If operator needs both branches typed as the nullable, hence the CType on the value
        ' and the empty nullable for the not-overridden case.
        Attributes.ToleranceFormat =
          If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceFormat),
            CType(dimStyle.ToleranceFormat, DimensionStyle.ToleranceDisplayFormat?),
            New DimensionStyle.ToleranceDisplayFormat?
          )
        Attributes.ToleranceResolution =
          If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceResolution),
            CType(dimStyle.ToleranceResolution, Integer?),
            New Integer?
          )
        Attributes.AlternateToleranceResolution =
          If(dimStyle.IsFieldOverriden(DimensionStyle.Field.AlternateToleranceResolution),
            CType(dimStyle.AlternateToleranceResolution, Integer?),
            New Integer?
          )

        Attributes.ToleranceUpperValue =
          If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceUpperValue),
            CType(dimStyle.ToleranceUpperValue, Double?),
            New Double?
          )
        Attributes.ToleranceLowerValue =
          If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceLowerValue),
            CType(dimStyle.ToleranceLowerValue, Double?),
            New Double?
          )
        Attributes.ToleranceHeightScale =
          If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceHeightScale),
            CType(dimStyle.ToleranceHeightScale, Double?),
            New Double?
          )
#End Region

        Return Attributes
      End Function


#Region "IO"
      ''' <summary>
      ''' Base attributes are written first, and a failure there stops the write; the six keys here
      ''' must match those used in Read.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False

#Region "Tolerance"
        ModelData.Write(writer, "ToleranceFormat", ToleranceFormat)
        ModelData.Write(writer, "ToleranceResolution", ToleranceResolution)
        ModelData.Write(writer, "AlternateToleranceResolution", AlternateToleranceResolution)
        ModelData.Write(writer, "ToleranceUpperValue", ToleranceUpperValue)
        ModelData.Write(writer, "ToleranceLowerValue", ToleranceLowerValue)
        ModelData.Write(writer, "ToleranceHeightScale", ToleranceHeightScale)
#End Region
        Return True
      End Function

      ''' <summary>
      ''' Mirrors Write: base data is read first, and a failure returns False before any tolerance
      ''' key is touched.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False

#Region "Tolerance"
        ModelData.Read(reader, "ToleranceFormat", ToleranceFormat)
        ModelData.Read(reader, "ToleranceResolution", ToleranceResolution)
        ModelData.Read(reader, "AlternateToleranceResolution", AlternateToleranceResolution)
        ModelData.Read(reader, "ToleranceUpperValue", ToleranceUpperValue)
        ModelData.Read(reader, "ToleranceLowerValue", ToleranceLowerValue)
        ModelData.Read(reader, "ToleranceHeightScale", ToleranceHeightScale)
#End Region
        Return True
      End Function
#End Region
    End Class
  End Class
End Namespace
