Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents the drafting section style model content value.
''' </summary>
<TypeName("Model Section Style")>
<TypeDescription("Rhino model section style")>
Public NotInheritable Class ModelSectionStyle
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData

#Region "Fields"

    ''' <summary>
    ''' The only state of the wrapper; every public property below reads through it. It can be
    ''' Nothing, for example after CType of a Nothing Attributes or a failed path lookup, so each
    ''' reader uses ?. or checks for Nothing.
    ''' </summary>
    Private _attribs As Attributes

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Returns the result of Duplicate rather than the stored instance. With no attributes set, the
    ''' call fails.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
        ' CType throws if Duplicate hands back an object that is not this nested Attributes type,
        ' so Duplicate on these attributes must keep their type.
        Return CType(_attribs.Duplicate(), Attributes)
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' The setter replaces the stored instance outright. Setting Nothing leaves the wrapper holding
    ''' no attributes, and IsNone, IsCustom and all the forwarding properties then report their
    ''' empty results.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
        Get
            ' Hands out the stored instance itself, unlike ToAttributes, so callers that change it
            ' change this wrapper.
            Return _attribs
        End Get
        Set(value As Attributes)
            _attribs = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
        Get
            ' The same stored instance as Attribs, not a copy, typed as the base model data
            ' attributes.
            Return _attribs
        End Get
    End Property

    Public Overrides ReadOnly Property Name As ModelContentName
        Get
            ' Always the section style content name, whatever the attributes hold.
            Return ModelContentName.SectionStyle
        End Get
    End Property

    ''' <summary>
    ''' False when no attributes are set.
    ''' </summary>
    Friend ReadOnly Property IsNone As Boolean
        Get
            ' If turns a Nothing result from ?. into False, so a wrapper without attributes is not
            ' None; only attributes that report IsDefaultNone make it True.
            Return If(_attribs?.IsDefaultNone(), False)
        End Get
    End Property

    Friend ReadOnly Property IsCustom As Boolean
        Get
            ' Same pattern as IsNone: Nothing attributes give False rather than Nothing.
            Return If(_attribs?.IsCustom(), False)
        End Get
    End Property

    ''' <summary>
    ''' This and the properties after it forward one field each. A Nothing result means either the
    ''' wrapper has no attributes or that field was never set, and callers cannot tell the two apart
    ''' from here.
    ''' </summary>
    Public ReadOnly Property BackgroundFillMode As SectionBackgroundFillMode?
        Get
            Return _attribs?.BackgroundFillMode
        End Get
    End Property

    Public ReadOnly Property BackgroundFillColor As Color?
        Get
            Return _attribs?.BackgroundFillColor
        End Get
    End Property

    Public ReadOnly Property BackgroundFillPrintColor As Color?
        Get
            Return _attribs?.BackgroundFillPrintColor
        End Get
    End Property

    Public ReadOnly Property IsBoundaryVisible As Boolean?
        Get
            Return _attribs?.IsBoundaryVisible
        End Get
    End Property

    Public ReadOnly Property BoundaryColor As Color?
        Get
            Return _attribs?.BoundaryColor
        End Get
    End Property

    Public ReadOnly Property BoundaryPrintColor As Color?
        Get
            Return _attribs?.BoundaryPrintColor
        End Get
    End Property

    ''' <summary>
    ''' Can be Nothing, either when no attributes are set or when the style has no boundary
    ''' linetype.
    ''' </summary>
    Public ReadOnly Property BoundaryLinetype As ModelLinetype
        Get
            ' Nested content, so it is a reference rather than a nullable value and needs no ?.
            ' unwrap on the field type.
            Return _attribs?.BoundaryLinetype
        End Get
    End Property

    Public ReadOnly Property BoundaryLineWeight As Double?
        Get
            Return _attribs?.BoundaryLineWeight
        End Get
    End Property

    Public ReadOnly Property SectionFillRule As ObjectSectionFillRule?
        Get
            Return _attribs?.SectionFillRule
        End Get
    End Property

    ''' <summary>
    ''' This wrapper can be non-Nothing while holding no attributes of its own. See From below.
    ''' </summary>
    Public ReadOnly Property HatchPattern As ModelHatchPattern
        Get
            ' Example: a style read from a document-less source gets a hatch pattern wrapper whose
            ' own attributes are Nothing, so this returns an object, not Nothing.
            Return _attribs?.HatchPattern
        End Get
    End Property

    Public ReadOnly Property HatchScale As Double?
        Get
            Return _attribs?.HatchScale
        End Get
    End Property

    Public ReadOnly Property HatchRotation As Double?
        Get
            Return _attribs?.HatchRotation
        End Get
    End Property

    Public ReadOnly Property HatchPatternColor As Color?
        Get
            Return _attribs?.HatchPatternColor
        End Get
    End Property

    Public ReadOnly Property HatchPatternPrintColor As Color?
        Get
            Return _attribs?.HatchPatternPrintColor
        End Get
    End Property

    Public ReadOnly Property HatchPatternLineWeight As Double?
        Get
            Return _attribs?.HatchPatternLineWeight
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Unlike the SectionStyle widening operator, this passes the document through, so the hatch
    ''' pattern can be resolved from the document's pattern table.
    ''' </summary>
    Friend Shared Function ExtractFrom(customStyle As SectionStyle, document As RhinoDoc, index As Integer) As ModelSectionStyle
        ' A Nothing style gives a Nothing result.
        If customStyle Is Nothing Then Return Nothing
        ' The object initializer can set the private field because the code runs inside the class.
        Dim result As New ModelSectionStyle With {
            ._attribs = Attributes.From(customStyle, document)
        }
        Return result
    End Function

    ''' <summary>
    ''' Every preset builds a new wrapper on each read, so compare presets with Equals, not Is.
    ''' </summary>
    Friend Shared ReadOnly Property None As ModelSectionStyle
        Get
            ' A new wrapper is built on each read around the shared None attributes value.
            Return New ModelSectionStyle With {
            ._attribs = Attributes.None
        }
        End Get
    End Property

    Friend Shared ReadOnly Property [Default] As ModelSectionStyle
        Get
            Return New ModelSectionStyle With {
            ._attribs = Attributes.Default
        }
        End Get
    End Property

    ''' <summary>
    ''' Unset is plain Nothing, so an unset value is tested with Is Nothing.
    ''' </summary>
    Friend Shared Shadows ReadOnly Property Unset As ModelSectionStyle
        Get
            ' Returning Nothing rather than a wrapper means Unset never reaches the forwarding
            ' properties; callers get Nothing itself.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Wraps the given instance without copying it. A Nothing argument still yields a wrapper, one
    ''' whose attributes are Nothing, not a Nothing result.
    ''' </summary>
    Public Shared Shadows Widening Operator CType(attributes As Attributes) As ModelSectionStyle
        Return New ModelSectionStyle With {
            ._attribs = attributes
        }
    End Operator

    ''' <summary>
    ''' A path string is first resolved to attributes, then wrapped by the attributes conversion
    ''' above.
    ''' </summary>
    Public Shared Shadows Widening Operator CType(path As String) As ModelSectionStyle
        ' If the path cannot be resolved and From returns Nothing, the conversion above still
        ' produces a wrapper around Nothing.
        Return CType(Attributes.From(path), ModelSectionStyle)
    End Operator

    ''' <summary>
    ''' Contrast with ExtractFrom: a Nothing style here gives a wrapper around Nothing attributes,
    ''' because From returns Nothing and that is wrapped rather than returned. No document is
    ''' passed, so no hatch pattern is looked up.
    ''' </summary>
    Public Shared Widening Operator CType(sectionStyle As SectionStyle) As ModelSectionStyle
        Return New ModelSectionStyle With {
            ._attribs = Attributes.From(sectionStyle)
        }
    End Operator

    ''' <summary>
    ''' Returns Nothing when the source does not end up as a ModelSectionStyle.
    ''' </summary>
    Public Shared Overloads Function Cast(source As Object) As ModelSectionStyle
        ' The shared base cast is given the attributes factory so it can build section style
        ' attributes from whatever source it recognises.
        Dim component = ModelComponentContent.CastInternal(source, _
            AddressOf Attributes.From)
        ' TryCast gives Nothing when the base cast yields some other content type or nothing at
        ' all.
        Return TryCast(component, ModelSectionStyle)
    End Function

    ''' <summary>
    ''' No document is passed to From, so the hatch pattern is never looked up on either side. The
    ''' two styles are compared without their pattern.
    ''' </summary>
    Friend Overloads Shared Function Equals(left As SectionStyle, right As SectionStyle) As Boolean
        ' A Nothing style on one side makes From return Nothing there; with Nothing on the left
        ' the call to Equals fails.
        Return Attributes.From(left).Equals(Attributes.From(right))
    End Function

    ''' <summary>
    ''' The set passed in is left unchanged; section styles add no content ids to it.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
        ' Do nothing
    End Sub

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
        Get
            ' The shared enabler instance is reached through the nested class; its constructor is
            ' private, so no other instance is made here.
            Return ModelContentEnabler.Instance
        End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler
        Inherits ModelComponentContent.ModelContentEnabler(Of ModelSectionStyle, SectionStyle)

        ''' <summary>
        ''' Private so that instances come only from within this type.
        ''' </summary>
        Private Sub New()
            ' Do nothing
        End Sub

        Public Overrides ReadOnly Property ContentType As ContentType
            Get
                ' This content type feeds the warning text in SubPushContent.
                Return ContentType.SectionStyle
            End Get
        End Property

        Friend Shared Function PushAttributes(context As PushContentContext, source As ModelSectionStyle) As SectionStyle
            ' Returns Nothing for any source and context, so no SectionStyle object is built from
            ' a wrapper here.
            Return Nothing
        End Function

        ''' <summary>
        ''' Pushing never adds a section style to the document. It records a warning, still reports
        ''' success, and leaves externalId untouched.
        ''' </summary>
        Protected Overrides Function SubPushContent(modelContent As ModelSectionStyle, context As PushContentContext, ByRef externalId As String) As Boolean
            ' The {0} slot gets the content type name in lower case: ContentType.SectionStyle
            ' becomes sectionstyle.
            context.AddWarning("{0} section styles cannot be added.", ContentType.ToString().ToLower())
            Return True
        End Function

    End Class

#End Region

#Region "Render Methods"

    ''' <summary>
    ''' End-user builds use the base preview. Other builds fill the preview with the boundary color.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
#If END_USER_RELEASE Then
        Return MyBase.RenderItem(graphics, area, alpha)
#Else
        ' Without attributes there is nothing to draw, and False is returned with the graphics
        ' untouched.
        If _attribs Is Nothing Then
            Return False
        Else
            ' The brush is built from the boundary color, which may be Nothing, and the wrapper's
            ' display name is passed as the label.
            Return _attribs.Render(graphics, area, FillBrush(area, _attribs.BoundaryColor, alpha), Nothing, Me.DisplayName, Nothing, alpha)
        End If
#End If
    End Function

#End Region

#Region "Nested Attributes"

    ''' <summary>
    ''' Section style data: background fill, boundary and hatch settings. Every field is optional,
    ''' and Nothing means the value was not given.
    ''' </summary>
    Public NotInheritable Class Attributes
        Inherits ModelComponentContent.Attributes
        Implements IEquatable(Of Attributes)
        Implements Equivalence.IEquivatable(Of Attributes)

#Region "Fields"

        ''' <summary>
        ''' Each nullable field is Nothing until set. Equals treats Nothing as a distinct value,
        ''' Equivalents treats it as matching anything, and WriteData and ReadData keep Nothing
        ''' across a save and load.
        ''' </summary>
        Private _backgroundFillMode As SectionBackgroundFillMode?
        Private _backgroundFillColor As Color?
        Private _backgroundFillPrintColor As Color?
        Private _visibleBoundary As Boolean?
        Private _boundaryColor As Color?
        Private _boundaryPrintColor As Color?
        ''' <summary>
        ''' Nested model content, compared in Equals through its own Equals and in Equivalents
        ''' through its own Equivalents.
        ''' </summary>
        Private _boundaryLinetype As ModelLinetype
        Private _boundaryLineWeight As Double?
        Private _sectionFillRule As ObjectSectionFillRule?
        ''' <summary>
        ''' Can hold a wrapper with Nothing attributes after From, which is not the same as this
        ''' field being Nothing.
        ''' </summary>
        Private _hatchPattern As ModelHatchPattern
        Private _hatchScale As Double?
        Private _hatchRotation As Double?
        Private _hatchPatternColor As Color?
        Private _hatchPatternPrintColor As Color?
        Private _hatchPatternLineWeight As Double?

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Every field starts as Nothing, so a new instance is fully unset until From, ReadData or
        ''' the setters fill it.
        ''' </summary>
        Public Sub New()
            ' Do nothing
        End Sub

        ''' <summary>
        ''' Section styles give no detail text.
        ''' </summary>
        Public Overrides Function ToDetails() As String
            ' Callers must handle Nothing, not an empty string.
            Return Nothing
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' This and the setters after it store the value as given; no range or enum check is made.
        ''' </summary>
        Public Property BackgroundFillMode As SectionBackgroundFillMode?
            Get
                Return _backgroundFillMode
            End Get
            Set(value As SectionBackgroundFillMode?)
                _backgroundFillMode = value
            End Set
        End Property

        Public Property BackgroundFillColor As Color?
            Get
                Return _backgroundFillColor
            End Get
            Set(value As Color?)
                _backgroundFillColor = value
            End Set
        End Property

        Public Property BackgroundFillPrintColor As Color?
            Get
                Return _backgroundFillPrintColor
            End Get
            Set(value As Color?)
                _backgroundFillPrintColor = value
            End Set
        End Property

        Public Property IsBoundaryVisible As Boolean?
            Get
                Return _visibleBoundary
            End Get
            Set(value As Boolean?)
                _visibleBoundary = value
            End Set
        End Property

        Public Property BoundaryColor As Color?
            Get
                Return _boundaryColor
            End Get
            Set(value As Color?)
                _boundaryColor = value
            End Set
        End Property

        Public Property BoundaryPrintColor As Color?
            Get
                Return _boundaryPrintColor
            End Get
            Set(value As Color?)
                _boundaryPrintColor = value
            End Set
        End Property

        Public Property BoundaryLinetype As ModelLinetype
            Get
                Return _boundaryLinetype
            End Get
            Set(value As ModelLinetype)
                _boundaryLinetype = value
            End Set
        End Property

        Public Property BoundaryLineWeight As Double?
            Get
                Return _boundaryLineWeight
            End Get
            Set(value As Double?)
                _boundaryLineWeight = value
            End Set
        End Property

        Public Property SectionFillRule As ObjectSectionFillRule?
            Get
                Return _sectionFillRule
            End Get
            Set(value As ObjectSectionFillRule?)
                _sectionFillRule = value
            End Set
        End Property

        Public Property HatchPattern As ModelHatchPattern
            Get
                Return _hatchPattern
            End Get
            Set(value As ModelHatchPattern)
                _hatchPattern = value
            End Set
        End Property

        Public Property HatchScale As Double?
            Get
                Return _hatchScale
            End Get
            Set(value As Double?)
                _hatchScale = value
            End Set
        End Property

        Public Property HatchRotation As Double?
            Get
                Return _hatchRotation
            End Get
            Set(value As Double?)
                _hatchRotation = value
            End Set
        End Property

        Public Property HatchPatternColor As Color?
            Get
                Return _hatchPatternColor
            End Get
            Set(value As Color?)
                _hatchPatternColor = value
            End Set
        End Property

        Public Property HatchPatternPrintColor As Color?
            Get
                Return _hatchPatternPrintColor
            End Get
            Set(value As Color?)
                _hatchPatternPrintColor = value
            End Set
        End Property

        Public Property HatchPatternLineWeight As Double?
            Get
                Return _hatchPatternLineWeight
            End Get
            Set(value As Double?)
                _hatchPatternLineWeight = value
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Besides the names the base class allows, dimension style names are accepted here as
        ''' well.
        ''' </summary>
        Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Boolean?) As Boolean
            ' The parent flag goes only to the base check; the DimStyle name is accepted whatever
            ' parent says.
            Return MyBase.IsValidContentName(value, parent) OrElse value = ModelContentName.DimStyle
        End Function

        ' equality and equivalence comparers
        Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
            ' The base hash covers the shared content data and is combined last with the section
            ' field hash, so two instances that differ only in base data still hash apart.
            Dim base = MyBase.GetHashCode(comparer)
            Dim backgroundFillModeHash As Integer
            Dim backgroundFillColorHash As Integer
            Dim backgroundFillPrintColorHash As Integer
            Dim visibleBoundaryHash As Integer
            Dim boundaryColorHash As Integer
            Dim boundaryPrintColorHash As Integer
            Dim boundaryLinetypeHash As Integer
            Dim boundaryLineWeightHash As Integer
            Dim sectionFillRuleHash As Integer
            Dim hatchPatternHash As Integer
            Dim hatchScaleHash As Integer
            Dim hatchRotationHash As Integer
            Dim hatchPatternColorHash As Integer
            Dim hatchPatternPrintColorHash As Integer
            Dim hatchPatternLineWeightHash As Integer

            ' An unset field adds 0. Every field that Equals compares is hashed here, and a new
            ' field needs adding to both or equal objects could hash differently.
            If _backgroundFillMode Is Nothing Then
                backgroundFillModeHash = 0
            Else
                backgroundFillModeHash = _backgroundFillMode.GetHashCode()
            End If

            If _backgroundFillColor Is Nothing Then
                backgroundFillColorHash = 0
            Else
                ' Color's own hash, consistent with the Color equality that Equals uses for these
                ' fields.
                backgroundFillColorHash = _backgroundFillColor.GetHashCode()
            End If

            If _backgroundFillPrintColor Is Nothing Then
                backgroundFillPrintColorHash = 0
            Else
                backgroundFillPrintColorHash = _backgroundFillPrintColor.GetHashCode()
            End If

            If _visibleBoundary Is Nothing Then
                visibleBoundaryHash = 0
            Else
                visibleBoundaryHash = _visibleBoundary.GetHashCode()
            End If

            If _boundaryColor Is Nothing Then
                boundaryColorHash = 0
            Else
                boundaryColorHash = _boundaryColor.GetHashCode()
            End If

            If _boundaryPrintColor Is Nothing Then
                boundaryPrintColorHash = 0
            Else
                boundaryPrintColorHash = _boundaryPrintColor.GetHashCode()
            End If

            ' The boundary linetype and hatch pattern are model content, so they are hashed with
            ' the comparer. All other fields are hashed by value.
            If _boundaryLinetype Is Nothing Then
                boundaryLinetypeHash = 0
            Else
                ' The comparer is passed down so nested content hashes under the same rules as the
                ' outer comparison.
                boundaryLinetypeHash = _boundaryLinetype.GetHashCode(comparer)
            End If

            If _boundaryLineWeight Is Nothing Then
                boundaryLineWeightHash = 0
            Else
                boundaryLineWeightHash = _boundaryLineWeight.GetHashCode()
            End If

            If _sectionFillRule Is Nothing Then
                sectionFillRuleHash = 0
            Else
                sectionFillRuleHash = _sectionFillRule.GetHashCode()
            End If

            If _hatchPattern Is Nothing Then
                hatchPatternHash = 0
            Else
                hatchPatternHash = _hatchPattern.GetHashCode(comparer)
            End If

            If _hatchScale Is Nothing Then
                hatchScaleHash = 0
            Else
                hatchScaleHash = _hatchScale.GetHashCode()
            End If

            If _hatchRotation Is Nothing Then
                hatchRotationHash = 0
            Else
                hatchRotationHash = _hatchRotation.GetHashCode()
            End If

            If _hatchPatternColor Is Nothing Then
                hatchPatternColorHash = 0
            Else
                hatchPatternColorHash = _hatchPatternColor.GetHashCode()
            End If

            If _hatchPatternPrintColor Is Nothing Then
                hatchPatternPrintColorHash = 0
            Else
                hatchPatternPrintColorHash = _hatchPatternPrintColor.GetHashCode()
            End If

            If _hatchPatternLineWeight Is Nothing Then
                hatchPatternLineWeightHash = 0
            Else
                hatchPatternLineWeightHash = _hatchPatternLineWeight.GetHashCode()
            End If

            ' The fifteen field hashes are combined in declaration order. Reordering the arguments
            ' changes every hash value, but equal objects still agree because both sides use the
            ' same order.
            Dim hash = comparer.CombineHashCodes(backgroundFillModeHash, backgroundFillColorHash, backgroundFillPrintColorHash, _
                                         visibleBoundaryHash, boundaryColorHash, boundaryPrintColorHash, boundaryLinetypeHash, boundaryLineWeightHash, _
                                         sectionFillRuleHash, hatchPatternHash, hatchScaleHash, hatchRotationHash, hatchPatternColorHash, hatchPatternPrintColorHash, hatchPatternLineWeightHash)
            ' Second combine step: the base hash with the section hash computed above.
            Return comparer.CombineHashCodes(base, hash)
        End Function

        Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
            ' Other Attributes types, and Nothing, fail the TryCast and compare unequal.
            Dim otherAttributes = TryCast(other, Attributes)
            If otherAttributes Is Nothing Then Return False
            ' Base data such as the name is checked before any section field, so a name mismatch
            ' ends the comparison early.
            If Not MyBase.Equals(other, comparer) Then Return False
            ' Nullable.Equals counts two Nothing values as equal, but Nothing against a set value
            ' as unequal. Example: mode Nothing vs Nothing passes; Nothing vs a set mode returns
            ' False here, though Equivalents would accept it.
            If Not Nullable.Equals(_backgroundFillMode, otherAttributes._backgroundFillMode) Then Return False
            ' Colors are compared with Color equality, which also looks at the color's name. A
            ' named color and an unnamed color with the same ARGB are not equal here, though
            ' Equivalents treats them as the same.
            If Not Nullable.Equals(_backgroundFillColor, otherAttributes._backgroundFillColor) Then Return False
            If Not Nullable.Equals(_backgroundFillPrintColor, otherAttributes._backgroundFillPrintColor) Then Return False
            If Not Nullable.Equals(_visibleBoundary, otherAttributes._visibleBoundary) Then Return False
            If Not Nullable.Equals(_boundaryColor, otherAttributes._boundaryColor) Then Return False
            If Not Nullable.Equals(_boundaryPrintColor, otherAttributes._boundaryPrintColor) Then Return False
            ' Object.Equals treats two Nothing values as equal. Otherwise it defers to the nested
            ' content's own Equals.
            If Not Object.Equals(_boundaryLinetype, otherAttributes._boundaryLinetype) Then Return False
            ' Weights, scale and rotation are compared exactly, with no tolerance: 0.25 and
            ' 0.2500001 differ.
            If Not Nullable.Equals(_boundaryLineWeight, otherAttributes._boundaryLineWeight) Then Return False
            If Not Nullable.Equals(_sectionFillRule, otherAttributes._sectionFillRule) Then Return False
            If Not Object.Equals(_hatchPattern, otherAttributes._hatchPattern) Then Return False
            If Not Nullable.Equals(_hatchScale, otherAttributes._hatchScale) Then Return False
            If Not Nullable.Equals(_hatchRotation, otherAttributes._hatchRotation) Then Return False
            If Not Nullable.Equals(_hatchPatternColor, otherAttributes._hatchPatternColor) Then Return False
            If Not Nullable.Equals(_hatchPatternPrintColor, otherAttributes._hatchPatternPrintColor) Then Return False
            If Not Nullable.Equals(_hatchPatternLineWeight, otherAttributes._hatchPatternLineWeight) Then Return False
            Return True
        End Function

        Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
            ' The typed overload forwards to the comparer overload with the current-culture
            ' comparer, so both Equals forms agree for that comparer.
            Return Equals(other, EqualityComparer.CurrentCulture)
        End Function

        ''' <summary>
        ''' Equivalence is looser than Equals: a field left as Nothing on either side matches any
        ''' value. Colors are compared by ARGB only, and nested content through its own Equivalents.
        ''' </summary>
        Friend Overloads Function Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
            ' Runs the shared content checks through the base class first; a mismatch there ends
            ' the comparison before any section field is looked at.
            If Not MyBase.Equals(TryCast(other, ModelComponentContent.Attributes), comparer) Then Return False
            If _backgroundFillMode IsNot Nothing AndAlso other._backgroundFillMode IsNot Nothing AndAlso _backgroundFillMode.Value <> other._backgroundFillMode.Value Then Return False
            ' Worked case: left color Nothing, right red, the test is skipped and the fields
            ' match. Both set, red against black, ToArgb differs (-65536 vs -16777216) and the
            ' result is False. Because Nothing matches anything, equivalence is not transitive:
            ' Nothing matches red and blue, but red and blue do not match each other.
            If _backgroundFillColor IsNot Nothing AndAlso other._backgroundFillColor IsNot Nothing AndAlso _backgroundFillColor.Value.ToArgb() <> other._backgroundFillColor.Value.ToArgb() Then Return False
            If _backgroundFillPrintColor IsNot Nothing AndAlso other._backgroundFillPrintColor IsNot Nothing AndAlso _backgroundFillPrintColor.Value.ToArgb() <> other._backgroundFillPrintColor.Value.ToArgb() Then Return False
            If _visibleBoundary IsNot Nothing AndAlso other._visibleBoundary IsNot Nothing AndAlso _visibleBoundary.Value <> other._visibleBoundary.Value Then Return False
            If _boundaryColor IsNot Nothing AndAlso other._boundaryColor IsNot Nothing AndAlso _boundaryColor.Value.ToArgb() <> other._boundaryColor.Value.ToArgb() Then Return False
            If _boundaryPrintColor IsNot Nothing AndAlso other._boundaryPrintColor IsNot Nothing AndAlso _boundaryPrintColor.Value.ToArgb() <> other._boundaryPrintColor.Value.ToArgb() Then Return False
            ' A linetype that is set on both sides is compared with the same equivalence comparer,
            ' so nested rules follow the caller's settings.
            If _boundaryLinetype IsNot Nothing AndAlso other._boundaryLinetype IsNot Nothing AndAlso Not _boundaryLinetype.Equivalents(other._boundaryLinetype, comparer) Then Return False
            If _boundaryLineWeight IsNot Nothing AndAlso other._boundaryLineWeight IsNot Nothing AndAlso _boundaryLineWeight.Value <> other._boundaryLineWeight.Value Then Return False
            If _sectionFillRule IsNot Nothing AndAlso other._sectionFillRule IsNot Nothing AndAlso _sectionFillRule.Value <> other._sectionFillRule.Value Then Return False
            ' A hatch pattern wrapper with Nothing attributes counts as set here and goes into its
            ' own Equivalents call.
            If _hatchPattern IsNot Nothing AndAlso other._hatchPattern IsNot Nothing AndAlso Not _hatchPattern.Equivalents(other._hatchPattern, comparer) Then Return False
            ' Scale and rotation use exact inequality, so 1.0 and 1.0000001 are not equivalent.
            If _hatchScale IsNot Nothing AndAlso other._hatchScale IsNot Nothing AndAlso _hatchScale.Value <> other._hatchScale.Value Then Return False
            If _hatchRotation IsNot Nothing AndAlso other._hatchRotation IsNot Nothing AndAlso _hatchRotation.Value <> other._hatchRotation.Value Then Return False
            If _hatchPatternColor IsNot Nothing AndAlso other._hatchPatternColor IsNot Nothing AndAlso _hatchPatternColor.Value.ToArgb() <> other._hatchPatternColor.Value.ToArgb() Then Return False
            If _hatchPatternPrintColor IsNot Nothing AndAlso other._hatchPatternPrintColor IsNot Nothing AndAlso _hatchPatternPrintColor.Value.ToArgb() <> other._hatchPatternPrintColor.Value.ToArgb() Then Return False
            If _hatchPatternLineWeight IsNot Nothing AndAlso other._hatchPatternLineWeight IsNot Nothing AndAlso _hatchPatternLineWeight.Value <> other._hatchPatternLineWeight.Value Then Return False
            Return True
        End Function

        Public Overrides Function ToModelData() As ModelData
            ' Wraps this instance, not a copy, so later changes to these attributes show through
            ' the returned wrapper.
            Return New ModelSectionStyle With {
            ._attribs = Me
        }
        End Function

        Public Overrides Function ToString() As String
            ' No section fields appear in the text; it is the base class's text only.
            Return MyBase.ToString()
        End Function

#End Region

#Region "Cast Operators"

        Public Shared Widening Operator CType(path As String) As Attributes
            ' Resolves through the string From available on this type; the result may be Nothing
            ' if the path does not resolve.
            Return From(path)
        End Operator

#End Region

#Region "Cast Methods"

        Friend Overloads Shared Function From(sectionStyle As SectionStyle, Optional document As RhinoDoc = Nothing) As Attributes
            ' A Nothing style gives Nothing, which the widening operator then wraps.
            If sectionStyle Is Nothing Then Return Nothing
            ' The base part, including the name, is built from the style and document before any
            ' section field is copied.
            Dim result As Attributes = CreateNamed(Of Attributes)(ModelContentName.SectionStyle, document, sectionStyle)
            ' Values read from the style are stored as set, so after extraction these fields are
            ' not Nothing.
            result._backgroundFillMode = sectionStyle.BackgroundFillMode
            result._backgroundFillColor = sectionStyle.BackgroundFillColor
            result._backgroundFillPrintColor = sectionStyle.BackgroundFillPrintColor
            ' Boundary and hatch settings are read from the style's sub-objects, so Boundary and
            ' Hatch must be present.
            result._visibleBoundary = sectionStyle.Boundary.Visible
            result._boundaryColor = sectionStyle.Boundary.Color
            result._boundaryPrintColor = sectionStyle.Boundary.PrintColor
            ' The boundary linetype is extracted without a document or table index.
            result._boundaryLinetype = ModelLinetype.ExtractFrom(sectionStyle.Boundary.Linetype, Nothing, -1)
            result._boundaryLineWeight = sectionStyle.Boundary.PrintWidth
            result._sectionFillRule = sectionStyle.SectionFillRule
            Dim pattern As Global.Rhino.DocObjects.HatchPattern = Nothing
            ' The pattern is looked up only when a document is given and the index is not
            ' negative. Otherwise it stays Nothing.
            If document IsNot Nothing AndAlso sectionStyle.Hatch.Pattern.Index >= 0 Then
                ' The document's hatch pattern table is indexed with the style's pattern index;
                ' the result then goes through the widening conversion on the next assignment.
                pattern = document.HatchPatterns(sectionStyle.Hatch.Pattern.Index)
            End If

            ' The widening conversion runs even for a Nothing pattern. The field then holds a
            ' wrapper whose attributes are Nothing, so the Is Nothing checks elsewhere do not see
            ' it as absent.
            result._hatchPattern = pattern
            ' The scale and angle hints are stored as the hatch scale and rotation.
            result._hatchScale = sectionStyle.Hatch.ScaleHint
            result._hatchRotation = sectionStyle.Hatch.AngleHint
            result._hatchPatternColor = sectionStyle.Hatch.Pattern.Color
            result._hatchPatternPrintColor = sectionStyle.Hatch.Pattern.PrintColor
            ' The hatch pattern's print width becomes the hatch pattern line weight.
            result._hatchPatternLineWeight = sectionStyle.Hatch.Pattern.PrintWidth
            Return result
        End Function

#End Region

#Region "Serialization"

        Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
            ' The returned flag comes from the base write only; the section writes below do not
            ' change it.
            Dim result As Boolean = MyBase.WriteData(writer)

            ' -1 marks an unset enum, and ReadData turns -1 back into Nothing. An unset colour is
            ' not written, as -1 is also opaque white.
            Call writer.SetInt32("BackgroundFillMode", If(_backgroundFillMode Is Nothing, -1, CInt(_backgroundFillMode.Value)))
            ' Colors are stored as their signed ARGB integer: opaque black is stored as -16777216.
            If _backgroundFillColor IsNot Nothing Then Call writer.SetInt32("BackgroundFillColor", _backgroundFillColor.Value.ToArgb())
            If _backgroundFillPrintColor IsNot Nothing Then Call writer.SetInt32("BackgroundFillPrintColor", _backgroundFillPrintColor.Value.ToArgb())
            ' An unset flag is not written, so ReadData tells Nothing apart from False.
            If _visibleBoundary IsNot Nothing Then Call writer.SetBoolean("IsBoundaryVisible", _visibleBoundary.Value)
            If _boundaryColor IsNot Nothing Then Call writer.SetInt32("BoundaryColor", _boundaryColor.Value.ToArgb())
            If _boundaryPrintColor IsNot Nothing Then Call writer.SetInt32("BoundaryPrintColor", _boundaryPrintColor.Value.ToArgb())
            ' Nested content is written as an item and read back with TryGetCustom under the same
            ' key.
            Call writer.SetItem("BoundaryLinetype", _boundaryLinetype)
            ' Weights and scale are stored as a flag plus a value. Flag -1 means unset, and
            ' ReadData looks only at the flag.
            If _boundaryLineWeight Is Nothing Then
                ' Example: Nothing writes flag -1 and value NaN; 0.35 writes flag 1 and value
                ' 0.35, and ReadData returns 0.35.
                Call writer.SetInt32("BoundaryLineWeight", -1)
                Call writer.SetDouble("BoundaryLineWeight-Value", Double.NaN)
            Else
                Call writer.SetInt32("BoundaryLineWeight", 1)
                Call writer.SetDouble("BoundaryLineWeight-Value", _boundaryLineWeight.Value)
            End If
            ' Same -1 marker as the background fill mode, read back in ReadData by comparing with
            ' -1.
            Call writer.SetInt32("SectionFillRule", If(_sectionFillRule Is Nothing, -1, CInt(_sectionFillRule.Value)))
            Call writer.SetItem("HatchPattern", _hatchPattern)
            If _hatchScale Is Nothing Then
                Call writer.SetInt32("HatchScale", -1)
                Call writer.SetDouble("HatchScale-Value", Double.NaN)
            Else
                Call writer.SetInt32("HatchScale", 1)
                Call writer.SetDouble("HatchScale-Value", _hatchScale.Value)
            End If
            ' Rotation has no flag. NaN alone marks it unset, and ReadData checks for NaN.
            Call writer.SetDouble("HatchRotation", If(_hatchRotation Is Nothing, Double.NaN, _hatchRotation.Value))
            If _hatchPatternColor IsNot Nothing Then Call writer.SetInt32("HatchPatternColor", _hatchPatternColor.Value.ToArgb())
            If _hatchPatternPrintColor IsNot Nothing Then Call writer.SetInt32("HatchPatternPrintColor", _hatchPatternPrintColor.Value.ToArgb())
            If _hatchPatternLineWeight Is Nothing Then
                Call writer.SetInt32("HatchPatternLineWeight", -1)
                Call writer.SetDouble("HatchPatternLineWeight-Value", Double.NaN)
            Else
                Call writer.SetInt32("HatchPatternLineWeight", 1)
                Call writer.SetDouble("HatchPatternLineWeight-Value", _hatchPatternLineWeight.Value)
            End If

            Return result
        End Function

        Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
            ' Keys read here must match WriteData exactly; a renamed key on one side loses that
            ' field on load.
            Dim result As Boolean = MyBase.ReadData(reader)

            Dim backgroundFillModeValue = reader.GetInt32("BackgroundFillMode")
            ' Any value other than -1 is cast to the enum without a range check.
            _backgroundFillMode = If(backgroundFillModeValue = -1, Nothing, CType(backgroundFillModeValue, SectionBackgroundFillMode?))

            Dim backgroundFillColorValue As Integer
            ' A loaded color is rebuilt from ARGB only, so a named color such as Color.Black comes
            ' back unnamed: Equals then sees it as different from the original, while Equivalents
            ' sees it as the same.
            _backgroundFillColor = If(reader.TryGetInt32("BackgroundFillColor", backgroundFillColorValue), CType(Color.FromArgb(backgroundFillColorValue), Color?), Nothing)

            Dim backgroundFillPrintColorValue As Integer
            _backgroundFillPrintColor = If(reader.TryGetInt32("BackgroundFillPrintColor", backgroundFillPrintColorValue), CType(Color.FromArgb(backgroundFillPrintColorValue), Color?), Nothing)

            Dim visibleBoundaryValue As Boolean
            ' A flag that was not written loads as Nothing.
            _visibleBoundary = If(reader.TryGetBoolean("IsBoundaryVisible", visibleBoundaryValue), CType(visibleBoundaryValue, Boolean?), Nothing)

            Dim boundaryColorValue As Integer
            _boundaryColor = If(reader.TryGetInt32("BoundaryColor", boundaryColorValue), CType(Color.FromArgb(boundaryColorValue), Color?), Nothing)

            Dim boundaryPrintColorValue As Integer
            _boundaryPrintColor = If(reader.TryGetInt32("BoundaryPrintColor", boundaryPrintColorValue), CType(Color.FromArgb(boundaryPrintColorValue), Color?), Nothing)

            ' The linetype field is filled through the ByRef argument when the item is found.
            Call reader.TryGetCustom("BoundaryLinetype", reader, _boundaryLinetype)

            Dim boundaryLineWeightValue = reader.GetInt32("BoundaryLineWeight")
            ' The value is read even when the flag is -1, but it is used only when the flag is not
            ' -1, so the NaN written for unset values is discarded.
            Dim boundaryLineWeightValue2 = reader.GetDouble("BoundaryLineWeight-Value")
            _boundaryLineWeight = If(boundaryLineWeightValue = -1, Nothing, CType(boundaryLineWeightValue2, Double?))

            Dim sectionFillRuleValue = reader.GetInt32("SectionFillRule")
            _sectionFillRule = If(sectionFillRuleValue = -1, Nothing, CType(sectionFillRuleValue, ObjectSectionFillRule?))

            ' Like the linetype, the hatch pattern is filled through the ByRef argument.
            Call reader.TryGetCustom("HatchPattern", reader, _hatchPattern)

            Dim hatchScaleValue = reader.GetInt32("HatchScale")
            Dim hatchScaleValue2 = reader.GetDouble("HatchScale-Value")
            _hatchScale = If(hatchScaleValue = -1, Nothing, CType(hatchScaleValue2, Double?))

            Dim hatchRotationValue = reader.GetDouble("HatchRotation")
            ' Example: a stored 45.0 loads as 45.0; a stored NaN loads as Nothing.
            _hatchRotation = If(Double.IsNaN(hatchRotationValue), Nothing, CType(hatchRotationValue, Double?))

            Dim hatchPatternColorValue As Integer
            _hatchPatternColor = If(reader.TryGetInt32("HatchPatternColor", hatchPatternColorValue), CType(Color.FromArgb(hatchPatternColorValue), Color?), Nothing)

            Dim hatchPatternPrintColorValue As Integer
            _hatchPatternPrintColor = If(reader.TryGetInt32("HatchPatternPrintColor", hatchPatternPrintColorValue), CType(Color.FromArgb(hatchPatternPrintColorValue), Color?), Nothing)

            Dim hatchPatternLineWeightValue = reader.GetInt32("HatchPatternLineWeight")
            Dim hatchPatternLineWeightValue2 = reader.GetDouble("HatchPatternLineWeight-Value")
            ' Flag 1 with value 0.5 loads as 0.5; flag -1 loads as Nothing whatever the value.
            _hatchPatternLineWeight = If(hatchPatternLineWeightValue = -1, Nothing, CType(hatchPatternLineWeightValue2, Double?))

            Return result
        End Function

#End Region

#Region "Duplicate Methods"

        ''' <summary>
        ''' All section fields go into a new instance. The boundary linetype and hatch pattern are
        ''' shared by reference, not duplicated.
        ''' </summary>
        Friend Overrides Function AsFrozen() As ModelContent.Attributes
            ' MemberwiseClone makes a shallow copy of every field, base fields included; nullable
            ' values copy by value and nested content by reference.
            Dim result = CType(MemberwiseClone(), Attributes)
            result._backgroundFillMode = _backgroundFillMode
            result._backgroundFillColor = _backgroundFillColor
            result._backgroundFillPrintColor = _backgroundFillPrintColor
            result._visibleBoundary = _visibleBoundary
            result._boundaryColor = _boundaryColor
            result._boundaryPrintColor = _boundaryPrintColor
            ' The frozen copy and the original share this linetype object.
            result._boundaryLinetype = _boundaryLinetype
            result._boundaryLineWeight = _boundaryLineWeight
            result._sectionFillRule = _sectionFillRule
            ' The hatch pattern is shared by reference with the original, like the linetype.
            result._hatchPattern = _hatchPattern
            result._hatchScale = _hatchScale
            result._hatchRotation = _hatchRotation
            result._hatchPatternColor = _hatchPatternColor
            result._hatchPatternPrintColor = _hatchPatternPrintColor
            result._hatchPatternLineWeight = _hatchPatternLineWeight
            ' The new instance is returned typed as the base content attributes.
            Return result
        End Function

#End Region

    End Class

#End Region

End Class
End Namespace
