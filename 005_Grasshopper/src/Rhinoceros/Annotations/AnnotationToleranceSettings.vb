' Wraps a tolerance Attributes instance as Grasshopper model data and converts it to and from a
' Rhino DimensionStyle. Read-only properties forward to the cast base attributes, and constructors
' accept defaults, an Attributes instance or a DimensionStyle via Attributes.From. The narrowing
' conversion builds a fresh DimensionStyle holding only the set fields. GetDimensionStyle merges
' that result into a caller-supplied style through ModelAnnotationStyle.FieldsCopy.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects

Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Annotations
  <Grasshopper.Kernel.Types.TypeName("Tolerance Settings")>
  <Grasshopper.Kernel.Types.TypeDescription("Rhino annotation tolerance settings")>
  Public NotInheritable Class AnnotationToleranceSettings
    Inherits ModelData
    ''' <summary>
    ''' One shared default instance, used both as DefaultAttributes and by the parameterless
    ''' constructor, so default-built settings all start from this same object.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes
    Public Function ToAttributes() As Attributes
      ' Returns Clone of the current attributes rather than the stored reference.
      Return Attribs.Clone
    End Function

    Protected Shadows Property Attribs As Attributes
      Get
        ' Narrows the base attribute object to this type's Attributes; the forwarding properties
        ' below rely on this cast.
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public ReadOnly Property ToleranceFormat As DimensionStyle.ToleranceDisplayFormat?
      Get
        Return Attribs.ToleranceFormat
      End Get
    End Property

    Public ReadOnly Property ToleranceResolution As Integer?
      Get
        Return Attribs.ToleranceResolution
      End Get
    End Property

    Public ReadOnly Property AlternateToleranceResolution As Integer?
      Get
        Return Attribs.AlternateToleranceResolution
      End Get
    End Property

    Public ReadOnly Property ToleranceUpperValue As Double?
      Get
        Return Attribs.ToleranceUpperValue
      End Get
    End Property

    Public ReadOnly Property ToleranceLowerValue As Double?
      Get
        Return Attribs.ToleranceLowerValue
      End Get
    End Property

    Public ReadOnly Property ToleranceHeightScale As Double?
      Get
        Return Attribs.ToleranceHeightScale
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(ByVal dimStyle As DimensionStyle)
      ' From returns Nothing for a null style, and that Nothing is what reaches the base
      ' constructor.
      MyBase.New(Attributes.From(dimStyle))
    End Sub

    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As AnnotationToleranceSettings
      ' Maps a null attribute set to a null settings object instead of wrapping it.
      Return If(attributes Is Nothing, Nothing, New AnnotationToleranceSettings(attributes))
    End Operator

    Public Overloads Shared Narrowing Operator CType(ByVal settings As AnnotationToleranceSettings) As DimensionStyle
      If settings Is Nothing Then Return Nothing

      ' Starts from a new style and assigns only fields that are not Nothing, so unset fields keep
      ' the new style's own values.
      Dim dimStyle = New DimensionStyle
      If settings.ToleranceFormat IsNot Nothing Then
        dimStyle.ToleranceFormat = settings.ToleranceFormat.Value
      End If
      If settings.ToleranceResolution IsNot Nothing Then
        dimStyle.ToleranceResolution = settings.ToleranceResolution.Value
      End If
      If settings.AlternateToleranceResolution IsNot Nothing Then
        dimStyle.AlternateToleranceResolution = settings.AlternateToleranceResolution.Value
      End If
      If settings.ToleranceUpperValue IsNot Nothing Then
        dimStyle.ToleranceUpperValue = settings.ToleranceUpperValue.Value
      End If
      If settings.ToleranceLowerValue IsNot Nothing Then
        dimStyle.ToleranceLowerValue = settings.ToleranceLowerValue.Value
      End If
      If settings.ToleranceHeightScale IsNot Nothing Then
        dimStyle.ToleranceHeightScale = settings.ToleranceHeightScale.Value
      End If

      Return dimStyle
    End Operator

    Public Sub GetDimensionStyle(
        Optional ByRef baseDimensionStyle As DimensionStyle = Nothing
      )
      ' With no argument or a Nothing argument, the merge target is a new style.
      If baseDimensionStyle Is Nothing Then
        baseDimensionStyle = New DimensionStyle
      End If

      Dim dimStyle = CType(Me, DimensionStyle)
      ' FieldsCopy receives the converted style, the target and a predicate that selects fields
      ' the converted style reports as overridden; its result replaces the caller's reference
      ' through ByRef.
      baseDimensionStyle = ModelAnnotationStyle.FieldsCopy(
        dimStyle,
        baseDimensionStyle,
        Function(ByVal field)
          Return dimStyle.IsFieldOverriden(field)
        End Function
      )
    End Sub
  End Class
End Namespace
