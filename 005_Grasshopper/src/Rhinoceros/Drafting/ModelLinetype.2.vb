' Wraps a Rhino linetype as Grasshopper model content. The outer ModelLinetype forwards its
' properties and conversions to one nested Attributes instance and returns Nothing when that
' instance is absent. Attributes are extracted from a document's linetype table or a Linetype via
' From, parsed from a path, or taken from named presets, and can be turned back into a Linetype or
' a DisplayPen. Each attribute field is nullable, so an unset value stays distinct from an empty
' or zero one; strict Equals requires both sides to agree on which fields are set, while
' Equivalents skips fields that either side leaves unset. WriteData and ReadData persist the
' fields with -1 sentinels, and pushing a linetype into a document only records a warning.
Imports System.Collections.Immutable
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents the drafting linetype model content value.
''' </summary>
<TypeName("Model Linetype")>
<TypeDescription("Rhino model linetype")>
Public NotInheritable Class ModelLinetype
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData

#Region "Fields"

    ''' <summary>
    ''' Sole state of the wrapper; when it is Nothing, the forwarding properties return Nothing and
    ''' IsNone and IsCustom return False.
    ''' </summary>
    Private _attribs As Attributes

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Returns a duplicate, so editing the result leaves this wrapper's attributes unchanged.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
        Return CType(_attribs.Duplicate(), Attributes)
    End Function

#End Region

#Region "Properties"

    Protected Overloads Property Attribs As Attributes
        Get
            Return _attribs
        End Get
        Set(value As Attributes)
            _attribs = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the base class the very instance held in the field, not a copy.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
        Get
            Return _attribs
        End Get
    End Property

    Public Overrides ReadOnly Property Name As ModelContentName
        Get
            Return ModelContentName.Linetype
        End Get
    End Property

    Friend ReadOnly Property IsNone As Boolean
        Get
            Return If(_attribs?.IsDefaultNone(), False)
        End Get
    End Property

    ''' <summary>
    ''' False when no attributes are held; otherwise IsCustom on the attributes decides, and
    ''' ToDetails uses the same test to decide whether to list segments.
    ''' </summary>
    Friend ReadOnly Property IsCustom As Boolean
        Get
            Return If(_attribs?.IsCustom(), False)
        End Get
    End Property

    ''' <summary>
    ''' Nothing both when no attributes are held and when the segments are unset, so callers can't
    ''' tell those two cases apart here.
    ''' </summary>
    Public ReadOnly Property Segments As IReadOnlyList(Of Double)
        Get
            Return _attribs?.Segments
        End Get
    End Property

    Public ReadOnly Property CapStyle As LineCapStyle?
        Get
            Return _attribs?.CapStyle
        End Get
    End Property

    Public ReadOnly Property JoinStyle As LineJoinStyle?
        Get
            Return _attribs?.JoinStyle
        End Get
    End Property

    Public ReadOnly Property WidthUnits As ModelUnitSystem.Value?
        Get
            Return _attribs?.WidthUnits
        End Get
    End Property

    Public ReadOnly Property Width As Double?
        Get
            Return _attribs?.Width
        End Get
    End Property

    Public ReadOnly Property TaperPoints As IReadOnlyList(Of Point2d)
        Get
            Return _attribs?.TaperPoints
        End Get
    End Property

    Friend ReadOnly Property ScalingStyle As Display.DisplayScalingStyle?
        Get
            Return _attribs?.ScalingStyle
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Throws when the document is missing, then hands the linetype table entry to ExtractFrom,
    ''' which returns Nothing when there is no entry.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelLinetype
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If

        Return ExtractFrom(document.Linetypes(index), document, index)
    End Function

    ''' <summary>
    ''' The document and index are accepted, but the attributes are read from the linetype alone.
    ''' </summary>
    Friend Shared Function ExtractFrom(customStyle As Linetype, document As RhinoDoc, index As Integer) As ModelLinetype
        If customStyle Is Nothing Then Return Nothing
        Dim result As New ModelLinetype With {
            ._attribs = ModelLinetype.Attributes.From(customStyle)
        }
        Return result
    End Function

    ''' <summary>
    ''' Each preset getter returns a new wrapper around the matching preset attributes.
    ''' </summary>
    Friend Shared ReadOnly Property None As ModelLinetype
        Get
            Return New ModelLinetype With {
                ._attribs = Attributes.None
            }
        End Get
    End Property

    Friend Shared ReadOnly Property Continuous As ModelLinetype
        Get
            Return New ModelLinetype With {
            ._attribs = Attributes.Continuous
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Hidden As ModelLinetype
        Get
            Return New ModelLinetype With {
            ._attribs = Attributes.Hidden
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Dashed As ModelLinetype
        Get
            Return New ModelLinetype With {
            ._attribs = Attributes.Dashed
        }
        End Get
    End Property

    Friend Shared ReadOnly Property DashDot As ModelLinetype
        Get
            Return New ModelLinetype With {
            ._attribs = Attributes.DashDot
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Center As ModelLinetype
        Get
            Return New ModelLinetype With {
            ._attribs = Attributes.Center
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Border As ModelLinetype
        Get
            Return New ModelLinetype With {
            ._attribs = Attributes.Border
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Dots As ModelLinetype
        Get
            Return New ModelLinetype With {
            ._attribs = Attributes.Dots
        }
        End Get
    End Property

    ''' <summary>
    ''' Unset is Nothing rather than an empty wrapper, and this member hides the base member of the
    ''' same name.
    ''' </summary>
    Public Shared Shadows ReadOnly Property Unset As ModelLinetype
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Wraps the attributes without copying, so caller and wrapper share one instance.
    ''' </summary>
    Public Shared Shadows Widening Operator CType(attributes As Attributes) As ModelLinetype
        Return New ModelLinetype With {
            ._attribs = attributes
        }
    End Operator

    ''' <summary>
    ''' Parses the path into attributes, then wraps them through the Attributes widening conversion.
    ''' </summary>
    Public Shared Shadows Widening Operator CType(path As String) As ModelLinetype
        Return CType(Attributes.From(path), ModelLinetype)
    End Operator

    Public Shared Widening Operator CType(linetype As Linetype) As ModelLinetype
        Return New ModelLinetype With {
            ._attribs = Attributes.From(linetype)
        }
    End Operator

    ''' <summary>
    ''' Nothing when no attributes are held; otherwise the attributes build a pen for the document,
    ''' filling target when one is given.
    ''' </summary>
    Friend Overloads Function ToDisplayPen(document As RhinoDoc, Optional target As DisplayPen = Nothing) As DisplayPen
        Return _attribs?.ToDisplayPen(document, target)
    End Function

    ''' <summary>
    ''' Nothing when no attributes are held; otherwise the attributes build a linetype or fill
    ''' target.
    ''' </summary>
    Friend Overloads Function ToLinetype(Optional target As Linetype = Nothing) As Linetype
        Return _attribs?.ToLinetype(target)
    End Function

    ''' <summary>
    ''' Compares two linetypes through the attributes extracted from each, so name data, segment
    ''' lengths, styles, width, units, taper points and scaling all take part.
    ''' </summary>
    Friend Shared Function LinetypeEquals(left As Linetype, right As Linetype) As Boolean
        Return Attributes.From(left).Equals(Attributes.From(right))
    End Function

    ''' <summary>
    ''' Unlike the hatch pattern cast, only From is passed to the shared helper. A result that is
    ''' not a linetype wrapper becomes Nothing.
    ''' </summary>
    Public Shared Overloads Function Cast(source As Object) As ModelLinetype
        Dim component = ModelComponentContent.CastInternal(source, _
            AddressOf Attributes.From)
        Return TryCast(component, ModelLinetype)
    End Function

    ''' <summary>
    ''' Linetypes refer to no other model content, so the set is left untouched.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
        ' Do nothing
    End Sub

#End Region

#Region "Methods"

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
        Get
            Return ModelContentEnabler.Instance
        End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler
        Inherits ModelComponentContent.ModelContentEnabler(Of ModelLinetype, Linetype)

        Private Sub New()
            ' Do nothing
        End Sub

        Public Overrides ReadOnly Property ContentType As ContentType
            Get
                Return ContentType.Linetype
            End Get
        End Property

        ''' <summary>
        ''' Adds nothing to the document: it records a warning built from the lowercased content
        ''' type name, still returns True, and leaves externalId unchanged.
        ''' </summary>
        Protected Overrides Function SubPushContent(modelContent As ModelLinetype, context As PushContentContext, ByRef externalId As String) As Boolean
            context.AddWarning("{0} linetypes cannot be added.", ContentType.ToString().ToLower())
            Return True
        End Function

    End Class

#End Region

#Region "Render Methods"

    ''' <summary>
    ''' Same flow as the hatch pattern rendering, but the brush is made from the line color.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
#If END_USER_RELEASE Then
        Return MyBase.RenderItem(graphics, area, alpha)
#Else
        If _attribs Is Nothing Then
            Return False
        Else
            Return _attribs.Render(graphics, area, FillBrush(area, _attribs.LineColor, alpha), Nothing, Me.DisplayName, Nothing, alpha)
        End If
#End If
    End Function

#End Region

#Region "Nested Attributes"

    ''' <summary>
    ''' Value object that adds linetype data to the base name data. Its fields are nullable so that
    ''' "not set" can be told apart from empty or zero.
    ''' </summary>
    Public NotInheritable Class Attributes
        Inherits ModelComponentContent.Attributes
        Implements IEquatable(Of Attributes)
        Implements Equivalence.IEquivatable(Of Attributes)

#Region "Fields"

        ''' <summary>
        ''' Nullable immutable arrays: Nothing means unset, and the list properties then return
        ''' Nothing rather than an empty list.
        ''' </summary>
        Private _segments? As ImmutableArray(Of Double)
        Private _capStyle? As LineCapStyle
        Private _joinStyle? As LineJoinStyle
        Private _width As Double?
        Private _widthUnits As ModelUnitSystem.Value?
        Private _taperPoints? As ImmutableArray(Of Point2d)
        Private _scaling As Display.DisplayScalingStyle?

#End Region

#Region "Constructors"

        Public Sub New()
            ' Do nothing
        End Sub

        ''' <summary>
        ''' Appends a separator after each segment length, then trims the last one, so segments 1
        ''' and 0.5 give "1, 0.5". Linetypes that are not custom print no details.
        ''' </summary>
        Public Overrides Function ToDetails() As String
            If Not Me.IsCustom() Then Return Nothing
            Dim sep = ", "
            Dim sb As New System.Text.StringBuilder()

            For Each segment In Me.Segments
                sb.Append(segment.ToString()).Append(sep)
            Next
            sb.Length -= sep.Length

            Return sb.ToString()
        End Function

#End Region

#Region "Properties"

        Public Property Segments As IReadOnlyList(Of Double)
            Get
                Return _segments
            End Get
            Set(value As IReadOnlyList(Of Double))
                ' Copies into an immutable array; once set here, the segments count as set even
                ' when the list is empty.
                _segments = value.ToImmutableArray()
            End Set
        End Property

        Public Property CapStyle As LineCapStyle?
            Get
                Return _capStyle
            End Get
            Set(value As LineCapStyle?)
                _capStyle = value
            End Set
        End Property

        Public Property JoinStyle As LineJoinStyle?
            Get
                Return _joinStyle
            End Get
            Set(value As LineJoinStyle?)
                _joinStyle = value
            End Set
        End Property

        Public Property Width As Double?
            Get
                Return _width
            End Get
            Set(value As Double?)
                _width = value
            End Set
        End Property

        Public Property WidthUnits As ModelUnitSystem.Value?
            Get
                Return _widthUnits
            End Get
            Set(value As ModelUnitSystem.Value?)
                _widthUnits = value
            End Set
        End Property

        Friend Property ScalingStyle As Display.DisplayScalingStyle?
            Get
                Return _scaling
            End Get
            Set(value As Display.DisplayScalingStyle?)
                _scaling = value
            End Set
        End Property

        Public Property TaperPoints As IReadOnlyList(Of Point2d)
            Get
                Return _taperPoints
            End Get
            Set(value As IReadOnlyList(Of Point2d))
                _taperPoints = value.ToImmutableArray()
            End Set
        End Property

#End Region

#Region "Methods"

        ' equality and equivalence comparers
        Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
            ' Unset fields hash as 0, and the segment and taper arrays hash through the comparer's
            ' sequence helper.
            Dim base = MyBase.GetHashCode(comparer)
            Dim segmentsHash As Integer
            Dim capStyleHash As Integer
            Dim joinStyleHash As Integer
            Dim widthHash As Integer
            Dim widthUnitsHash As Integer
            Dim taperPointsHash As Integer
            Dim scalingHash As Integer

            If _segments Is Nothing Then
                segmentsHash = 0
            Else
                segmentsHash = comparer.GetHashCodes(_segments)
            End If

            If _capStyle Is Nothing Then
                capStyleHash = 0
            Else
                capStyleHash = _capStyle.GetHashCode()
            End If

            If _joinStyle Is Nothing Then
                joinStyleHash = 0
            Else
                joinStyleHash = _joinStyle.GetHashCode()
            End If

            If _width Is Nothing Then
                widthHash = 0
            Else
                widthHash = _width.GetHashCode()
            End If

            If _widthUnits Is Nothing Then
                widthUnitsHash = 0
            Else
                widthUnitsHash = _widthUnits.GetHashCode()
            End If

            If _taperPoints Is Nothing Then
                taperPointsHash = 0
            Else
                taperPointsHash = comparer.GetHashCodes(_taperPoints)
            End If

            If _scaling Is Nothing Then
                scalingHash = 0
            Else
                scalingHash = _scaling.GetHashCode()
            End If

            Dim hash = comparer.CombineHashCodes(segmentsHash, capStyleHash, joinStyleHash, widthHash, widthUnitsHash, taperPointsHash, scalingHash)
            Return comparer.CombineHashCodes(base, hash)
        End Function

        ''' <summary>
        ''' Strict comparison: each field must be set on both sides or on neither, and set values
        ''' must match. Arrays are compared element by element in order.
        ''' </summary>
        Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
            Dim otherAttributes = TryCast(other, Attributes)
            If otherAttributes Is Nothing Then Return False
            If Not MyBase.Equals(other, comparer) Then Return False
            If _segments.HasValue <> otherAttributes._segments.HasValue Then Return False
            ' Segment lengths are compared with default double equality, not with the passed
            ' comparer.
            If _segments.HasValue AndAlso Not _segments.Value.SequenceEqual(otherAttributes._segments.Value) Then Return False
            If Not Nullable.Equals(_capStyle, otherAttributes._capStyle) Then Return False
            If Not Nullable.Equals(_joinStyle, otherAttributes._joinStyle) Then Return False
            If Not Nullable.Equals(_width, otherAttributes._width) Then Return False
            If Not Nullable.Equals(_widthUnits, otherAttributes._widthUnits) Then Return False
            If _taperPoints.HasValue <> otherAttributes._taperPoints.HasValue Then Return False
            If _taperPoints.HasValue AndAlso Not _taperPoints.Value.SequenceEqual(otherAttributes._taperPoints.Value) Then Return False
            If Not Nullable.Equals(_scaling, otherAttributes._scaling) Then Return False
            Return True
        End Function

        Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
            Return Equals(other, EqualityComparer.CurrentCulture)
        End Function

        ''' <summary>
        ''' Looser than Equals: a field is compared only when both sides set it. A width of 2 and an
        ''' unset width are equivalent, while widths 2 and 3 are not. Arrays are matched with the
        ''' equivalence comparer's sequence test.
        ''' </summary>
        Friend Overloads Function Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
            If Not MyBase.Equals(TryCast(other, ModelComponentContent.Attributes), comparer) Then Return False
            If _segments IsNot Nothing AndAlso other._segments IsNot Nothing AndAlso Not comparer.SequenceEquals(_segments, other._segments) Then Return False
            If _capStyle IsNot Nothing AndAlso other._capStyle IsNot Nothing AndAlso _capStyle.Value <> other._capStyle.Value Then Return False
            If _joinStyle IsNot Nothing AndAlso other._joinStyle IsNot Nothing AndAlso _joinStyle.Value <> other._joinStyle.Value Then Return False
            If _width IsNot Nothing AndAlso other._width IsNot Nothing AndAlso _width.Value <> other._width.Value Then Return False
            If _widthUnits IsNot Nothing AndAlso other._widthUnits IsNot Nothing AndAlso _widthUnits.Value <> other._widthUnits.Value Then Return False
            If _taperPoints IsNot Nothing AndAlso other._taperPoints IsNot Nothing AndAlso Not comparer.SequenceEquals(_taperPoints, other._taperPoints) Then Return False
            If _scaling IsNot Nothing AndAlso other._scaling IsNot Nothing AndAlso _scaling.Value <> other._scaling.Value Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Wraps this instance itself, not a copy, in a new linetype wrapper.
        ''' </summary>
        Public Overrides Function ToModelData() As ModelData
            Return New ModelLinetype With {
                ._attribs = Me
            }
        End Function

        ''' <summary>
        ''' Defers to the base text, so the segment list appears only through ToDetails.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function

#End Region

#Region "Cast Operators"

        Public Shared Widening Operator CType(path As String) As Attributes
            Return From(path)
        End Operator

#End Region

#Region "Cast Functions"

        ''' <summary>
        ''' Reads name data via CreateNamed, then keeps only each segment's length, the cap and join
        ''' styles, the width, the width's measurement system and the scaling style. Taper points
        ''' are stored only when the pattern mapping has any, so a linetype without taper keeps them
        ''' unset rather than empty.
        ''' </summary>
        Friend Overloads Shared Function From(linetype As Linetype, Optional document As RhinoDoc = Nothing) As Attributes
            If linetype Is Nothing Then Return Nothing
            Dim result As Attributes = CreateNamed(Of Attributes)(ModelContentName.Linetype, document, linetype)
            result._segments = linetype.Segments.Select(Function(x) x.Length).ToImmutableArray()
            result._capStyle = linetype.LinePatternCapStyle
            result._joinStyle = linetype.JoinStyle
            result._width = linetype.Width
            result._widthUnits = linetype.MeasurementSystem
            If linetype.PatternMapping.TaperPointsCount > 0 Then
                result._taperPoints = linetype.PatternMapping.GetTaperPoints.Select(Function(x) New Point2d(x)).ToImmutableArray()
            End If
            result._scaling = linetype.ScalingStyle
            Return result
        End Function

#End Region

#Region "Serialization"

        Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
            Dim result As Boolean = MyBase.WriteData(writer)

            ' Unset arrays are written as Nothing and unset enums as -1.
            Call writer.SetDoubleArray("Segments", If(_segments Is Nothing, Nothing, _segments.Value.ToArray()))
            Call writer.SetInt32("CapStyle", If(_capStyle Is Nothing, -1, CInt(_capStyle.Value)))
            Call writer.SetInt32("JoinStyle", If(_joinStyle Is Nothing, -1, CInt(_joinStyle.Value)))
            Call writer.SetInt32("WidthUnits", If(_widthUnits Is Nothing, -1, CInt(_widthUnits.Value)))
            ' Width is written as a flag plus a value: flag -1 with NaN when unset, flag 1 with
            ' the width when set. This way no width value, negative ones included, is mistaken for
            ' the unset marker.
            If _width Is Nothing Then
                Call writer.SetInt32("Width", -1)
                Call writer.SetDouble("Width-Value", Double.NaN)
            Else
                Call writer.SetInt32("Width", 1)
                Call writer.SetDouble("Width-Value", _width.Value)
            End If
            ' Taper points are flattened into X, Y pairs, so (0.2, 1) and (0.8, 1) become 0.2, 1,
            ' 0.8, 1.
            Call writer.SetDoubleArray("Taper", If(_taperPoints Is Nothing, Nothing, _taperPoints.Value.SelectMany(Function(x) {x.X, x.Y}).ToArray()))
            Call writer.SetInt32("ScalingStyle", If(_scaling Is Nothing, -1, CInt(_scaling.Value)))

            Return result
        End Function

        Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
            Dim result As Boolean = MyBase.ReadData(reader)

            Dim segmentValues = reader.GetDoubleArray("Segments")
            ' A missing or empty array reads back as unset, so segments written as set but empty
            ' come back as Nothing.
            If ArrayExtensions.IsDefaultOrEmpty(segmentValues) Then
                _segments = Nothing
            Else
                _segments = segmentValues.ToImmutableArray()
            End If

            Dim capStyleValue = reader.GetInt32("CapStyle")
            _capStyle = If(capStyleValue = -1, Nothing, CType(capStyleValue, LineCapStyle?))

            Dim joinStyleValue = reader.GetInt32("JoinStyle")
            _joinStyle = If(joinStyleValue = -1, Nothing, CType(joinStyleValue, LineJoinStyle?))

            Dim widthUnitsValue = reader.GetInt32("WidthUnits")
            _widthUnits = If(widthUnitsValue = -1, Nothing, CType(widthUnitsValue, ModelUnitSystem.Value?))

            Dim widthOrder = reader.GetInt32("Width")
            Dim widthValue = reader.GetDouble("Width-Value")
            ' Only the flag decides whether a width exists; the stored value is ignored when the
            ' flag is -1.
            _width = If(widthOrder = -1, Nothing, CType(widthValue, Double?))
            ' When the cap style read is Square or None and no width was stored, the width
            ' defaults to 0. With an unset cap style the comparison yields Nothing, which If
            ' treats as false, so the width stays unset.
            If (_capStyle = LineCapStyle.Square OrElse _capStyle = LineCapStyle.None) AndAlso _width Is Nothing Then
                _width = 0
            End If

            Dim taperValues = reader.GetDoubleArray("Taper")
            If ArrayExtensions.IsDefaultOrEmpty(taperValues) Then
                _taperPoints = Nothing
            Else
                ' Rebuilds points from consecutive value pairs and drops any point equal to the
                ' origin, so 0.2, 1, 0, 0 yields only (0.2, 1). If only origin points were stored,
                ' the result is an empty but set array.
                _taperPoints = taperValues.Partition(2).Select(Function(x) New Point2d(x(0), x(1))).Where(Function(x) x <> Point2d.Origin).ToImmutableArray()
            End If

            Dim scalingValue = reader.GetInt32("ScalingStyle")
            ' Uses -1 for unset, as WriteData does; every key read here must match a key WriteData
            ' writes.
            _scaling = If(scalingValue = -1, Nothing, CType(scalingValue, Display.DisplayScalingStyle?))

            Return result
        End Function

#End Region

    End Class

#End Region

End Class
End Namespace
