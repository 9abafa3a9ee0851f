' Represents the leader part of a Rhino DimensionStyle as a set of nullable values, where Nothing
' means the value is not specified. The nested Attributes class holds the values. From fills it
' only with the fields a DimensionStyle reports as overridden. The narrowing cast and
' GetDimensionStyle turn the set values back into a DimensionStyle. Equality and hashing go
' through pluggable comparers over all seven fields, and Write and Read serialize the same fields
' by name after the base data.
Imports System.Linq
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence

Imports Rhino.DocObjects


Namespace Grasshopper.Rhinoceros.Annotations
    ''' <summary>
    ''' Stores Rhino DimStyles' leaders attributes.
    ''' </summary>
    <TypeName("Leader Settings")>
    <TypeDescription("Rhino annotation leader settings")>
    Public NotInheritable Class AnnotationLeaderSettings
        Inherits ModelData

#Region "Attributes"

        ''' <summary>
        ''' Shared empty bag used by the parameterless constructor and reported as
        ''' DefaultAttributes, so every instance built with New() starts from this same object.
        ''' ToAttributes hands out the result of Clone rather than the stored bag itself.
        ''' </summary>
        Private Shared ReadOnly _DefaultAttribs As New Attributes()
        Public Function ToAttributes() As Attributes
            Return DirectCast(Attribs.Clone(), Attributes)
        End Function

        ''' <summary>
        ''' Bag of Parameters
        ''' </summary>
        Protected Shadows Property Attribs As Attributes
            Get
                ' Every constructor and the setter supply an Attributes instance, so this cast
                ' succeeds for any bag set through this class.
                Return DirectCast(MyBase.Attribs, Attributes)
            End Get
            Set(value As Attributes)
                MyBase.Attribs = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the shared instance rather than a new one on each call, so comparing against the
        ''' default compares against a single object.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
            Get
                Return _DefaultAttribs
            End Get
        End Property

#End Region

#Region "Properties"

        ''' <summary>
        ''' Each read-only property forwards to the bag; Nothing means the leader setting was not
        ''' overridden in the source style, or was never set.
        ''' </summary>
        Public ReadOnly Property CurveType As DimensionStyle.LeaderCurveStyle?
            Get
                Return Attribs.CurveType
            End Get
        End Property

        Public ReadOnly Property HasLanding As Boolean?
            Get
                Return Attribs.HasLanding
            End Get
        End Property

        Public ReadOnly Property LandingLength As Double?
            Get
                Return Attribs.LandingLength
            End Get
        End Property

        Public ReadOnly Property TextOrientation As TextOrientation?
            Get
                Return Attribs.TextOrientation
            End Get
        End Property

        Public ReadOnly Property TextHorizontalAlignment As TextHorizontalAlignment?
            Get
                Return Attribs.TextHorizontalAlignment
            End Get
        End Property

        Public ReadOnly Property TextVerticalAlignment As TextVerticalAlignment?
            Get
                Return Attribs.TextVerticalAlignment
            End Get
        End Property

        Public ReadOnly Property ContentAngleType As DimensionStyle.LeaderContentAngleStyle?
            Get
                Return Attribs.ContentAngleType
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New(_DefaultAttribs)
        End Sub

        Public Sub New(attributes As Attributes)
            MyBase.New(attributes)
        End Sub

        ''' <summary>
        ''' Captures only the leader fields that dimStyle marks as overridden; the rest stay
        ''' Nothing.
        ''' </summary>
        Public Sub New(dimStyle As DimensionStyle)
            MyBase.New(Attributes.From(dimStyle))
        End Sub

#End Region

#Region "Casts"

        ''' <summary>
        ''' Widening because no information is lost; a Nothing bag maps to a Nothing settings object
        ''' instead of one wrapping Nothing.
        ''' </summary>
        Public Shared Widening Operator CType(attributes As Attributes) As AnnotationLeaderSettings
            If attributes Is Nothing Then
                Return Nothing
            End If

            Return New AnnotationLeaderSettings(attributes)
        End Operator

        ''' <summary>
        ''' Builds a fresh DimensionStyle and assigns only the values that are set, so unset fields
        ''' keep the defaults of a new DimensionStyle. Example: settings with only LandingLength =
        ''' 2.5 yield a style whose LeaderLandingLength is 2.5 and whose other leader fields are
        ''' whatever New DimensionStyle() gives.
        ''' </summary>
        Public Shared Narrowing Operator CType(settings As AnnotationLeaderSettings) As DimensionStyle
            If settings Is Nothing Then
                Return Nothing
            End If

            Dim dimStyle As New DimensionStyle()
            If settings.TextOrientation.HasValue Then dimStyle.LeaderTextOrientation = settings.TextOrientation.Value
            If settings.CurveType.HasValue Then dimStyle.LeaderCurveType = settings.CurveType.Value
            If settings.HasLanding.HasValue Then dimStyle.LeaderHasLanding = settings.HasLanding.Value
            If settings.LandingLength.HasValue Then dimStyle.LeaderLandingLength = settings.LandingLength.Value
            If settings.ContentAngleType.HasValue Then dimStyle.LeaderContentAngleType = settings.ContentAngleType.Value
            If settings.TextHorizontalAlignment.HasValue Then dimStyle.LeaderTextHorizontalAlignment = settings.TextHorizontalAlignment.Value
            If settings.TextVerticalAlignment.HasValue Then dimStyle.LeaderTextVerticalAlignment = settings.TextVerticalAlignment.Value

            Return dimStyle
        End Operator

#End Region

#Region "Methods"

        ''' <summary>
        ''' Merges these settings into baseDimensionStyle, replacing the caller's variable with the
        ''' result of FieldsCopy. When the argument is Nothing, a new DimensionStyle is used as the
        ''' base.
        ''' </summary>
        Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
            If baseDimensionStyle Is Nothing Then baseDimensionStyle = New DimensionStyle()
            ' The narrowing cast is the single place that maps the nullable values onto
            ' DimensionStyle properties.
            Dim dimStyle As DimensionStyle = CType(Me, DimensionStyle)
            ' The predicate limits the copy to the fields the converted style reports as
            ' overridden, so the base keeps its own values for the other fields.
            baseDimensionStyle = ModelAnnotationStyle.FieldsCopy(dimStyle, baseDimensionStyle, Function(field) dimStyle.IsFieldOverriden(field))
        End Sub

#End Region

#Region "Attributes"

        ''' <summary>
        ''' Value bag behind AnnotationLeaderSettings. The same comparison logic serves three
        ''' interfaces: IStructuralEquatable, IEquatable and IEquivatable.
        ''' </summary>
        Public NotInheritable Class Attributes
            Inherits ModelData.Attributes
            Implements IStructuralEquatable, IEquatable(Of Attributes), IEquivatable(Of Attributes)

#Region "Properties"

            ''' <summary>
            ''' Nullable so that From can record "not overridden" as Nothing, distinct from an
            ''' explicit value such as False or 0.
            ''' </summary>
            Public Property CurveType As DimensionStyle.LeaderCurveStyle?
            Public Property HasLanding As Boolean?
            Public Property LandingLength As Double?
            Public Property TextOrientation As TextOrientation?
            Public Property TextHorizontalAlignment As TextHorizontalAlignment?
            Public Property TextVerticalAlignment As TextVerticalAlignment?
            Public Property ContentAngleType As DimensionStyle.LeaderContentAngleStyle?

#End Region

#Region "Methods"

            ''' <summary>
            ''' Object equality uses DefaultEquality, while IEquatable(Of Attributes).Equals uses
            ''' DefaultEquivalence. The two Equals paths can therefore disagree for the same pair of
            ''' bags.
            ''' </summary>
            Public Overloads Overrides Function Equals(other As Object) As Boolean
                Return Equals(other, EquivalenceComparisons.DefaultEquality)
            End Function

            Public Overloads Overrides Function GetHashCode() As Integer
                Return Me.GetHashCode(EquivalenceComparisons.DefaultEquality)
            End Function

            ''' <summary>
            ''' XORs the comparer's hash of each of the seven fields, so the hash does not depend on
            ''' field order. It stays consistent with Equals only while both use the same comparer
            ''' and the same field list.
            ''' </summary>
            Protected Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer

                Return comparer.GetHashCode(CurveType) Xor
                comparer.GetHashCode(HasLanding) Xor
                comparer.GetHashCode(LandingLength) Xor
                comparer.GetHashCode(TextOrientation) Xor
                comparer.GetHashCode(TextHorizontalAlignment) Xor
                comparer.GetHashCode(TextVerticalAlignment) Xor
                comparer.GetHashCode(ContentAngleType)
            End Function

            Private Function StructuralGetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
                Return Me.GetHashCode(comparer)
            End Function

            ''' <summary>
            ''' Uses the equivalence comparer rather than the equality one.
            ''' </summary>
            Private Function EquatableEquals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
                Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
            End Function

            Protected Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
                ' TryCast turns any non-Attributes argument into Nothing, which Equivalents
                ' rejects with False.
                Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
            End Function

            Private Function StructuralEquals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
                Return Equals(other, comparer)
            End Function

            ''' <summary>
            ''' All other comparison paths end here. A Nothing other is never equivalent. AndAlso
            ''' stops at the first field the comparer reports as different, so the fields are
            ''' checked in declaration order.
            ''' </summary>
            Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean

                If other Is Nothing Then Return False
                Return comparer.Equivalents(CurveType, other.CurveType) AndAlso
                comparer.Equivalents(HasLanding, other.HasLanding) AndAlso
                comparer.Equivalents(LandingLength, other.LandingLength) AndAlso
                comparer.Equivalents(TextOrientation, other.TextOrientation) AndAlso
                comparer.Equivalents(TextHorizontalAlignment, other.TextHorizontalAlignment) AndAlso
                comparer.Equivalents(TextVerticalAlignment, other.TextVerticalAlignment) AndAlso
                comparer.Equivalents(ContentAngleType, other.ContentAngleType)
            End Function

            ''' <summary>
            ''' Explicit IEquivatable implementation, kept private so callers use Equivalents
            ''' directly or go through the interface.
            ''' </summary>
            Private Function EquivatableEquivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
                Return Equivalents(other, comparer)
            End Function

            ''' <summary>
            ''' Produces one line per set field, each indented by two spaces and joined with
            ''' Environment.NewLine. A bag with every field Nothing gives an empty string. Booleans
            ''' and doubles go through GH_Format, while enums use their default string form.
            ''' </summary>
            Public Overrides Function ToDetails() As String
                Dim components As New List(Of String)

                If CurveType.HasValue Then components.Add($"Curve Type = {CurveType}")
                If HasLanding.HasValue Then components.Add($"Has Landing = {GH_Format.FormatBoolean(HasLanding.Value)}")
                If LandingLength.HasValue Then components.Add($"Landing Length = {GH_Format.FormatDouble(LandingLength.Value)}")
                If TextOrientation.HasValue Then components.Add($"Text Orientation = {TextOrientation}")
                If TextHorizontalAlignment.HasValue Then components.Add($"Horiztonal Text Alignment = {TextHorizontalAlignment}")
                If TextVerticalAlignment.HasValue Then components.Add($"Vertical Text Alignment = {TextVerticalAlignment}")
                If ContentAngleType.HasValue Then components.Add($"Leader Text Orientation = {ContentAngleType}")

                ' Drops entries that are null or whitespace before indenting them.
                Dim nonWhiteComponents As IEnumerable(Of String) = components.Where(Function(x) Not String.IsNullOrWhiteSpace(x))
                Dim details As IEnumerable(Of String) = nonWhiteComponents.Select(Function(x) $"  {x}")
                Return String.Join(Environment.NewLine, details)
            End Function

            ''' <summary>
            ''' Wraps this bag itself, passing Me rather than a clone, in a new settings object.
            ''' </summary>
            Public Overrides Function ToModelData() As ModelData
                Return New AnnotationLeaderSettings(Me)
            End Function

            ''' <summary>
            ''' Returns Nothing for a Nothing style. Otherwise each field takes the style's value
            ''' only when IsFieldOverriden reports that field. Example: a style that overrides only
            ''' LeaderHasLanding, set to True, yields HasLanding = True and Nothing for the other
            ''' six.
            ''' </summary>
            Public Shared Shadows Function [From](dimStyle As DimensionStyle) As Attributes
                If dimStyle Is Nothing Then Return Nothing

                Dim settings As New Attributes()
                settings.CurveType = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderCurveType), New DimensionStyle.LeaderCurveStyle?(), New DimensionStyle.LeaderCurveStyle?(dimStyle.LeaderCurveType))
                settings.HasLanding = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderHasLanding), New Boolean?(), New Boolean?(dimStyle.LeaderHasLanding))
                settings.LandingLength = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderLandingLength), New Double?(), New Double?(dimStyle.LeaderLandingLength))
                settings.TextOrientation = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderTextOrientation), New TextOrientation?(), New TextOrientation?(dimStyle.LeaderTextOrientation))
                settings.TextHorizontalAlignment = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderTextHorizontalAlignment), New TextHorizontalAlignment?(), New TextHorizontalAlignment?(dimStyle.LeaderTextHorizontalAlignment))
                settings.TextVerticalAlignment = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderTextVerticalAlignment), New TextVerticalAlignment?(), New TextVerticalAlignment?(dimStyle.LeaderTextVerticalAlignment))
                ' The field flag checked here is LeaderContentAngleStyle, while the value is read
                ' from LeaderContentAngleType.
                settings.ContentAngleType = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderContentAngleStyle), New DimensionStyle.LeaderContentAngleStyle?(), New DimensionStyle.LeaderContentAngleStyle?(dimStyle.LeaderContentAngleType))

                Return settings
            End Function

            ''' <summary>
            ''' Writes the base data first and returns False without writing the leader fields if
            ''' that fails. The key names must stay identical to those in Read, or saved values will
            ''' not be found when read back.
            ''' </summary>
            Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
                If Not MyBase.Write(writer) Then Return False

                ModelData.Write(writer, "CurveType", CurveType)
                ModelData.Write(writer, "HasLanding", HasLanding)
                ModelData.Write(writer, "LandingLength", LandingLength)
                ModelData.Write(writer, "TextOrientation", TextOrientation)
                ModelData.Write(writer, "TextHorizontalAlignment", TextHorizontalAlignment)
                ModelData.Write(writer, "TextVerticalAlignment", TextVerticalAlignment)
                ModelData.Write(writer, "ContentAngleType", ContentAngleType)

                Return True
            End Function

            ''' <summary>
            ''' Mirrors Write: it reads the base data first, then looks up each field under the same
            ''' key that Write used. Changing a key here without changing it in Write, or the
            ''' reverse, leaves that field unread.
            ''' </summary>
            Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
                If Not MyBase.Read(reader) Then Return False

                ModelData.Read(reader, "CurveType", CurveType)
                ModelData.Read(reader, "HasLanding", HasLanding)
                ModelData.Read(reader, "LandingLength", LandingLength)
                ModelData.Read(reader, "TextOrientation", TextOrientation)
                ModelData.Read(reader, "TextHorizontalAlignment", TextHorizontalAlignment)
                ModelData.Read(reader, "TextVerticalAlignment", TextVerticalAlignment)
                ModelData.Read(reader, "ContentAngleType", ContentAngleType)

                Return True
            End Function

#End Region

        End Class

#End Region

    End Class
End Namespace
