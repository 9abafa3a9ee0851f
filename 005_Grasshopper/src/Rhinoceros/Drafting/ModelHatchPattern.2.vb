' Wraps a Rhino hatch pattern as Grasshopper model content. The outer ModelHatchPattern holds one
' nested Attributes instance, and most of its properties, conversions and rendering forward to
' that instance, returning Nothing when it is absent. Attributes come from a document's hatch
' pattern table or a HatchPattern through From, from a string path, or from named presets, and
' ToHatchPattern turns them back into a HatchPattern. The nested content enabler pushes a pattern
' into a document by adding it to the hatch pattern table. Attributes compare strictly with Equals
' and loosely with Equivalents, and WriteData and ReadData persist lines, units and scaling style,
' using -1 to mark unset values.
Imports System.Collections.Immutable
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents the drafting hatch pattern model content value.
''' </summary>
<TypeName("Model Hatch Pattern")>
<TypeDescription("Rhino model hatch pattern")>
Public NotInheritable Class ModelHatchPattern
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData

#Region "Fields"

    ''' <summary>
    ''' The only state of the wrapper; when it is Nothing, the forwarding properties return Nothing
    ''' and IsNone returns False.
    ''' </summary>
    Private _attribs As Attributes

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Returns a duplicate, so callers can edit the result without changing the attributes this
    ''' instance holds.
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
    ''' Gives the base class the same instance that Attribs exposes, so base behavior reads the
    ''' wrapped attributes directly.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
        Get
            Return _attribs
        End Get
    End Property

    Public Overrides ReadOnly Property Name As ModelContentName
        Get
            Return ModelContentName.HatchPattern
        End Get
    End Property

    ''' <summary>
    ''' False when no attributes are held; otherwise IsDefaultNone on the attributes decides.
    ''' </summary>
    Friend ReadOnly Property IsNone As Boolean
        Get
            Return If(_attribs?.IsDefaultNone(), False)
        End Get
    End Property

    Public ReadOnly Property FillType As HatchPatternFillType?
        Get
            Return _attribs?.FillType
        End Get
    End Property

    Public ReadOnly Property Lines As IReadOnlyList(Of ModelHatchLine)
        Get
            Return _attribs?.Lines
        End Get
    End Property

    Public ReadOnly Property Units As ModelUnitSystem.Value?
        Get
            Return _attribs?.Units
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
    ''' Looks up the entry at the index in the document's hatch pattern table and wraps its
    ''' attributes. It returns Nothing when the table yields no pattern and throws only when the
    ''' document is missing.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelHatchPattern
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If

        Dim hatchPattern = document.HatchPatterns(index)
        If hatchPattern Is Nothing Then Return Nothing
        Dim result As New ModelHatchPattern()
        result.Attribs = Attributes.From(hatchPattern)
        Return result
    End Function

    ''' <summary>
    ''' Each preset getter builds a new wrapper around the matching preset attributes, so two reads
    ''' never return the same wrapper object.
    ''' </summary>
    Friend Shared ReadOnly Property None As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.None
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Hollow As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Hollow
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Solid As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Solid
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Hatch1 As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Hatch1
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Hatch2 As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Hatch2
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Hatch3 As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Hatch3
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Dash As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Dash
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Grid As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Grid
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Grid60 As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Grid60
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Plus As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Plus
        }
        End Get
    End Property

    Friend Shared ReadOnly Property Squares As ModelHatchPattern
        Get
            Return New ModelHatchPattern With {
            ._attribs = Attributes.Squares
        }
        End Get
    End Property

    ''' <summary>
    ''' Unset is represented by Nothing rather than by an empty wrapper, and this member hides the
    ''' base member of the same name.
    ''' </summary>
    Public Shared Shadows ReadOnly Property Unset As ModelHatchPattern
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Wraps the given attributes without copying them, so the wrapper and the caller share one
    ''' instance.
    ''' </summary>
    Public Shared Shadows Widening Operator CType(attributes As Attributes) As ModelHatchPattern
        Return New ModelHatchPattern With {
            ._attribs = attributes
        }
    End Operator

    ''' <summary>
    ''' Parses the path into attributes, then reuses the Attributes widening conversion to wrap
    ''' them.
    ''' </summary>
    Public Shared Shadows Widening Operator CType(path As String) As ModelHatchPattern
        Return CType(Attributes.From(path), ModelHatchPattern)
    End Operator

    ''' <summary>
    ''' A Nothing pattern yields a wrapper whose attributes are Nothing, because From returns
    ''' Nothing for it.
    ''' </summary>
    Public Shared Widening Operator CType(pattern As HatchPattern) As ModelHatchPattern
        Return New ModelHatchPattern With {
            ._attribs = Attributes.From(pattern)
        }
    End Operator

    ''' <summary>
    ''' Returns Nothing when no attributes are held; otherwise the attributes build or fill the
    ''' pattern, optionally using target and doc.
    ''' </summary>
    Friend Overloads Function ToHatchPattern(Optional target As HatchPattern = Nothing, Optional doc As RhinoDoc = Nothing) As HatchPattern
        Return _attribs?.ToHatchPattern(target, doc)
    End Function

    ''' <summary>
    ''' Hands recognition of the source to the shared cast helper, giving it From to read
    ''' HatchPattern values and CastWrapInternal to wrap them. Any result that is not a hatch
    ''' pattern wrapper becomes Nothing.
    ''' </summary>
    Public Shared Overloads Function Cast(source As Object) As ModelHatchPattern
        Dim component = ModelComponentContent.CastInternal(source, _
            AddressOf Attributes.From, _
            AddressOf CastWrapInternal)
        Return TryCast(component, ModelHatchPattern)
    End Function

    ''' <summary>
    ''' Walks from the viewport to its parent view, display mode and pipeline attributes. If any
    ''' link is Nothing the scale is 1.0, so callers can multiply by the result unconditionally.
    ''' </summary>
    Friend Function DisplayScale(viewport As RhinoViewport) As Double
        Return If(viewport?.ParentView?.DisplayMode()?.DisplayPipelineAttributes?.DrawingScaleFactor(), 1.0)
    End Function

    ''' <summary>
    ''' Hatch patterns refer to no other model content, so nothing is added to the set.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
        ' Do nothing
    End Sub

#End Region

#Region "Content Enabler"

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
        Get
            Return ModelContentEnabler.Instance
        End Get
    End Property

    ''' <summary>
    ''' Single-instance enabler with a private constructor; the outer ContentEnabler property hands
    ''' out its Instance.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
        Inherits ModelComponentContent.ModelContentEnabler(Of ModelHatchPattern, HatchPattern)

        Private Sub New()
            ' Do nothing
        End Sub

        Public Overrides ReadOnly Property ContentType As ContentType
            Get
                Return ContentType.HatchPattern
            End Get
        End Property

        ''' <summary>
        ''' Gets the pattern to add from PushReference, adds it to the document's hatch pattern
        ''' table, and reports the returned table index as the external id. The index is formatted
        ''' with the invariant culture, so an index of 7 gives "7" under any locale.
        ''' </summary>
        Protected Overrides Function SubPushContent(modelContent As ModelHatchPattern, context As PushContentContext, ByRef externalId As String) As Boolean
            Dim hatchPattern = PushReference(context, modelContent)
            externalId = context.Document.HatchPatterns.Add(hatchPattern).ToString(Globalization.CultureInfo.InvariantCulture)
            Return True
        End Function

    End Class

#End Region

#Region "Render Methods"

    ''' <summary>
    ''' End-user release builds use the base rendering. Other builds draw nothing when no attributes
    ''' are held; otherwise the attributes render themselves with a brush made from their fill
    ''' color, plus the display name.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
#If END_USER_RELEASE Then
        Return MyBase.RenderItem(graphics, area, alpha)
#Else
        If _attribs Is Nothing Then
            Return False
        Else
            Return _attribs.Render(graphics, area, FillBrush(area, _attribs.FillColor, alpha), Nothing, Me.DisplayName, Nothing, alpha)
        End If
#End If
    End Function

#End Region

#Region "Nested Attributes"

    ''' <summary>
    ''' Value object that adds hatch lines, a unit system and a scaling style to the base name data,
    ''' and supports both strict equality and looser equivalence.
    ''' </summary>
    Public NotInheritable Class Attributes
        Inherits ModelComponentContent.Attributes
        Implements IEquatable(Of Attributes)
        Implements Equivalence.IEquivatable(Of Attributes)

#Region "Fields"

        ''' <summary>
        ''' Default (uninitialized) and empty arrays are treated alike throughout: both hash to 0,
        ''' compare equal, print no details and are written as Nothing.
        ''' </summary>
        Private _lines As ImmutableArray(Of ModelHatchLine)
        Private _units As ModelUnitSystem.Value?
        Private _scaling As Display.DisplayScalingStyle?

#End Region

#Region "Constructors"

        Public Sub New()
            ' Do nothing
        End Sub

        ''' <summary>
        ''' Appends a separator after each line's text, then trims the final one; two lines A and B
        ''' give "A, B, " and then "A, B". Returning Nothing when there are no lines also keeps the
        ''' trim from running on an empty builder.
        ''' </summary>
        Public Overrides Function ToDetails() As String
            If _lines.IsDefaultOrEmpty Then Return Nothing
            Dim sep = ", "
            Dim sb As New System.Text.StringBuilder()

            For Each line In _lines
                sb.Append(line.ToString).Append(sep)
            Next
            sb.Length -= sep.Length

            Return sb.ToString()
        End Function

#End Region

#Region "Properties"

        Public Property Lines As IReadOnlyList(Of ModelHatchLine)
            Get
                Return _lines
            End Get
            Set(value As IReadOnlyList(Of ModelHatchLine))
                ' Copies the incoming list into an immutable array, so later edits to the caller's
                ' list don't reach these attributes.
                _lines = value.ToImmutableArray()
            End Set
        End Property

        Public Property Units As ModelUnitSystem.Value?
            Get
                Return _units
            End Get
            Set(value As ModelUnitSystem.Value?)
                _units = value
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

#End Region

#Region "Methods"

        ' equality and equivalence comparers
        Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
            ' Unset or empty parts hash as 0, mirroring Equals, so values that compare equal also
            ' hash alike. Line hashes use the same comparer that Equals uses.
            Dim base = MyBase.GetHashCode(comparer)
            Dim linesHash As Integer
            Dim unitsHash As Integer
            Dim scalingHash As Integer

            If _lines.IsDefaultOrEmpty Then
                linesHash = 0
            Else
                Dim hashes = _lines.Select(Function(line) line.GetHashCode(comparer))
                linesHash = comparer.CombineHashCodes(hashes)
            End If

            If _units Is Nothing Then
                unitsHash = 0
            Else
                unitsHash = _units.GetHashCode()
            End If

            If _scaling Is Nothing Then
                scalingHash = 0
            Else
                scalingHash = _scaling.GetHashCode()
            End If

            Dim hash = comparer.CombineHashCodes(linesHash, unitsHash, scalingHash)
            Return comparer.CombineHashCodes(base, hash)
        End Function

        ''' <summary>
        ''' Strict comparison: base data first, then lines element by element under the given
        ''' comparer, then units and scaling. An unset value only equals another unset value.
        ''' </summary>
        Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
            Dim otherAttributes = TryCast(other, Attributes)
            If otherAttributes Is Nothing Then Return False
            If Not MyBase.Equals(other, comparer) Then Return False
            ' If either side has no lines, both must have none; lines are compared in order only
            ' when both sides have some.
            If _lines.IsDefaultOrEmpty OrElse otherAttributes._lines.IsDefaultOrEmpty Then
                If _lines.IsDefaultOrEmpty <> otherAttributes._lines.IsDefaultOrEmpty Then Return False
            ElseIf Not _lines.SequenceEqual(otherAttributes._lines, Function(x, y) comparer.Equals(x, y)) Then
                Return False
            End If
            If Not Nullable.Equals(_units, otherAttributes._units) Then Return False
            If Not Nullable.Equals(_scaling, otherAttributes._scaling) Then Return False
            Return True
        End Function

        Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
            ' Strict equality uses the current-culture comparer.
            Return Equals(other, EqualityComparer.CurrentCulture)
        End Function

        ''' <summary>
        ''' Looser than Equals: lines are matched by equivalence, and units or scaling are compared
        ''' only when both sides set them, so an unset value on either side counts as a match.
        ''' </summary>
        Friend Overloads Function Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
            If Not MyBase.Equals(TryCast(other, ModelComponentContent.Attributes), comparer) Then Return False
            If _lines.IsDefaultOrEmpty OrElse other._lines.IsDefaultOrEmpty Then
                If _lines.IsDefaultOrEmpty <> other._lines.IsDefaultOrEmpty Then Return False
            ElseIf Not _lines.SequenceEqual(other._lines, Function(x, y) x.Equivalents(y, comparer)) Then
                Return False
            End If
            ' For example, units set on one side and unset on the other pass this check, whereas
            ' Equals rejects them.
            If _units IsNot Nothing AndAlso other._units IsNot Nothing AndAlso _units.Value <> other._units.Value Then Return False
            If _scaling IsNot Nothing AndAlso other._scaling IsNot Nothing AndAlso _scaling.Value <> other._scaling.Value Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Wraps this instance itself, not a copy, in a new hatch pattern wrapper.
        ''' </summary>
        Public Overrides Function ToModelData() As ModelData
            Return New ModelHatchPattern With {
                ._attribs = Me
            }
        End Function

#End Region

#Region "Cast Operators"

        Public Shared Widening Operator CType(path As String) As Attributes
            Return From(path)
        End Operator

#End Region

#Region "Cast Functions"

        ''' <summary>
        ''' Reads name data through CreateNamed, converts each pattern line to a ModelHatchLine, and
        ''' copies the measurement system and scaling style. A Nothing pattern yields Nothing.
        ''' </summary>
        Friend Overloads Shared Function From(hatchPattern As HatchPattern, Optional document As RhinoDoc = Nothing) As Attributes
            If hatchPattern Is Nothing Then Return Nothing
            Dim result As Attributes = CreateNamed(Of Attributes)(ModelContentName.HatchPattern, document, hatchPattern)
            result._lines = hatchPattern.Lines.Select(Function(x) CType(x, ModelHatchLine)).ToImmutableArray()
            result._units = CType(hatchPattern.MeasurementSystem, ModelUnitSystem.Value?)
            result._scaling = hatchPattern.ScalingStyle
            Return result
        End Function

#End Region

#Region "Serialization"

        Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
            Dim result As Boolean = MyBase.WriteData(writer)

            ' Lines are encoded into a flat integer array, and no lines are written as Nothing.
            ' Nullable enums are written as their integer value, with -1 meaning unset, which
            ' ReadData maps back to Nothing.
            Call writer.SetInt32Array("Lines", If(_lines.IsDefaultOrEmpty, Nothing, GH_HatchLineEncoder.GetValues(_lines)))
            Call writer.SetInt32("Units", If(_units Is Nothing, -1, CInt(_units.Value)))
            Call writer.SetInt32("ScalingStyle", If(_scaling Is Nothing, -1, CInt(_scaling.Value)))

            Return result
        End Function

        Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
            Dim result As Boolean = MyBase.ReadData(reader)

            ' The encoder rebuilds the lines from the stored integers. ReadData mirrors WriteData
            ' key for key, so the two must change together.
            Dim lineValues = reader.GetInt32Array("Lines")
            _lines = GH_HatchLineEncoder.GetLines(lineValues).ToImmutableArray()

            Dim unitsValue = reader.GetInt32("Units")
            _units = If(unitsValue = -1, Nothing, CType(unitsValue, ModelUnitSystem.Value?))

            Dim scalingValue = reader.GetInt32("ScalingStyle")
            _scaling = If(scalingValue = -1, Nothing, CType(scalingValue, Display.DisplayScalingStyle?))

            Return result
        End Function

#End Region

    End Class

#End Region

End Class
End Namespace
