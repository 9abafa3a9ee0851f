Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
Imports A = Rhino.DocObjects.DimensionStyle.AngleDisplayFormat
Imports DS = Rhino.DocObjects.DimensionStyle
Imports L = Rhino.DocObjects.DimensionStyle.LengthDisplay
Imports Z = Rhino.DocObjects.DimensionStyle.ZeroSuppression
Imports SDF = Rhino.DocObjects.DimensionStyle.StackDisplayFormat

Namespace Grasshopper.Rhinoceros.Annotations
''' <summary>
''' Holds display overrides for annotation units. Each value is either set or Nothing, where Nothing
''' means "not overridden". Lengths and angles keep separate resolution, roundoff and
''' zero-suppression settings.
''' </summary>
<TypeName("Annotation Units Settings")>
<TypeDescription("Rhino model annotation units settings")>
Public NotInheritable Class GH_AnnotationUnitsSettings
  Inherits GH_ModelData

#Region "constructors"

  ''' <summary>
  ''' Every instance built with the parameterless constructor shares this one Attributes object, so
  ''' changing it affects all of them.
  ''' </summary>
  Private Shared ReadOnly _DefaultAttribs As New Attributes

  Protected Shadows Property Attribs As Attributes
    Get
      ' The cast assumes the base holds this type's Attributes. Every constructor here passes one,
      ' or passes Nothing when From is given Nothing.
      Return DirectCast(MyBase.Attribs, Attributes)
    End Get
    Set
      MyBase.Attribs = Value
    End Set
  End Property

  Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
    Get
      Return _DefaultAttribs
    End Get
  End Property

  ''' <summary>
  ''' Get the Prefix placed before the dimension text.
  ''' </summary>
  Public ReadOnly Property Prefix As String
    Get
      Return Attribs.Prefix
    End Get
  End Property

  ''' <summary>
  ''' Get the Suffix placed after the dimension text.
  ''' </summary>
  Public ReadOnly Property Suffix As String
    Get
      Return Attribs.Suffix
    End Get
  End Property

  ''' <summary>
  ''' Returns the <see cref="DimensionStyle.ZeroSuppression"/>. Only applies to lengths.
  ''' For angles, use <see cref="AngleZeroSuppression"/>.
  ''' </summary>
  Public ReadOnly Property ZeroSuppression As Nullable(Of Z)
    Get
      Return Attribs.ZeroSuppression
    End Get
  End Property

  ''' <summary>
  ''' Returns the <see cref="DimensionStyle.LengthDisplay"/> used for lengths.
  ''' </summary>
  Public ReadOnly Property LengthDisplay As Nullable(Of L)
    Get
      Return Attribs.LengthDisplay
    End Get
  End Property

  ''' <summary>
  ''' Gets the factor that multiplies the actual object measurement object. 
  ''' </summary>
  Public ReadOnly Property LengthFactor As Nullable(Of Double)
    Get
      Return Attribs.LengthFactor
    End Get
  End Property

  ''' <summary>
  ''' Gets the number of decimal places presented in the distance text. Non-negative integer. 
  ''' </summary>
  Public ReadOnly Property LinearResolution As Nullable(Of Integer)
    Get
      Return Attribs.LinearResolution
    End Get
  End Property

  ''' <summary>
  ''' Gets a positive value to use as the smallest increment displayed. For example, to display 
  ''' numbers rounded to the nearest hundredth set roundoff to 0.01.
  ''' </summary>
  Public ReadOnly Property Roundoff As Nullable(Of Double)
    Get
      Return Attribs.Roundoff
    End Get
  End Property

  ''' <summary>
  ''' Gets the <see cref="DimensionStyle.StackDisplayFormat"/> used for stacked fractions.
  ''' </summary>
  Public ReadOnly Property StackFractionFormat As Nullable(Of SDF)
    Get
      Return Attribs.StackFractionFormat
    End Get
  End Property

  ''' <summary>
  ''' Gets a number that determines relative height of the fraction to
  ''' the text height.
  ''' </summary>
  Public ReadOnly Property StackHeightScale As Nullable(Of Double)
    Get
      Return Attribs.StackHeightScale
    End Get
  End Property

  ''' <summary>
  ''' Gets <see cref="DimensionStyle.AngleDisplayFormat"/> which determine how angles are
  ''' represented in the text.
  ''' </summary>
  Public ReadOnly Property AngleFormat As Nullable(Of A)
    Get
      Return Attribs.AngleFormat
    End Get
  End Property

  ''' <summary>
  ''' Gets the number of decimal places presented in the angle text. Non-negative integer. 
  ''' </summary>
  Public ReadOnly Property AngleResolution As Nullable(Of Integer)
    Get
      Return Attribs.AngleResolution
    End Get
  End Property

  ''' <summary>
  ''' Gets the smallest increment displayed for angles.
  ''' </summary>
  Public ReadOnly Property AngularRoundoff As Nullable(Of Double)
    Get
      Return Attribs.AngularRoundoff
    End Get
  End Property

  ''' <summary>
  ''' Returns the <see cref="DimensionStyle.ZeroSuppression"/> for angles.
  ''' </summary>
  Public ReadOnly Property AngleZeroSuppression As Nullable(Of Z)
    Get
      Return Attribs.AngleZeroSuppression
    End Get
  End Property

  ''' <summary>
  ''' Initializes a new instance of the <see cref="GH_AnnotationUnitsSettings"/> class.
  ''' </summary>
  Public Sub New()
    ' Starts with every setting unset.
    MyBase.New(_DefaultAttribs)
  End Sub

  ''' <summary>
  ''' Initializes a new instance of the <see cref="GH_AnnotationUnitsSettings"/> class.
  ''' </summary>
  ''' <param name="attributes">The attributes.</param>
  Public Sub New(attributes As Attributes)
    MyBase.New(attributes)
  End Sub

  ''' <summary>
  ''' Initializes a new instance of the <see cref="GH_AnnotationUnitsSettings"/> class.
  ''' </summary>
  ''' <param name="dimStyle">The dimStyle.</param>
  Public Sub New(dimStyle As DimensionStyle)
    ' Only the overridden annotation-unit fields of the style are taken over.
    MyBase.New(Attributes.From(dimStyle))
  End Sub

  ''' <summary>
  ''' A Nothing Attributes converts to Nothing instead of to an empty settings object.
  ''' </summary>
  Public Shared Widening Operator CType(attributes As Attributes) As GH_AnnotationUnitsSettings
    If attributes Is Nothing Then Return Nothing
    Return New GH_AnnotationUnitsSettings(attributes)
  End Operator

  ''' <summary>
  ''' Converts a <see cref="GH_AnnotationUnitsSettings"/> object to a <see cref="DimensionStyle"/>.
  ''' Only annotation units settings are applied to the dimStyle.
  ''' </summary>
  ''' <param name="settings"></param>
  Public Shared Narrowing Operator CType(settings As GH_AnnotationUnitsSettings) As DimensionStyle
    ' Settings left as Nothing are skipped, so the new DimensionStyle keeps its own value for
    ' them. An empty Prefix or Suffix is still applied; only Nothing is skipped.
    If settings Is Nothing Then Return Nothing
    Dim dimStyle = New DimensionStyle()

    If settings.LengthDisplay.HasValue Then
      dimStyle.DimensionLengthDisplay = settings.LengthDisplay.Value
    End If
    If settings.LengthFactor.HasValue Then
      dimStyle.LengthFactor = settings.LengthFactor.Value
    End If
    If settings.LinearResolution.HasValue Then
      dimStyle.LengthResolution = settings.LinearResolution.Value
    End If
    If settings.Roundoff.HasValue Then
      dimStyle.Roundoff = settings.Roundoff.Value
    End If
    If Not settings.Prefix Is Nothing Then
      dimStyle.Prefix = settings.Prefix
    End If
    If Not settings.Suffix Is Nothing Then
      dimStyle.Suffix = settings.Suffix
    End If
    If settings.ZeroSuppression.HasValue Then
      dimStyle.ZeroSuppress = settings.ZeroSuppression.Value
    End If
    If settings.StackFractionFormat.HasValue Then
      dimStyle.StackFractionFormat = settings.StackFractionFormat.Value
    End If
    If settings.StackHeightScale.HasValue Then
      dimStyle.StackHeightScale = settings.StackHeightScale.Value
    End If
    If settings.AngleFormat.HasValue Then
      dimStyle.AngleFormat = settings.AngleFormat.Value
    End If
    If settings.AngleResolution.HasValue Then
      dimStyle.AngleResolution = settings.AngleResolution.Value
    End If
    If settings.AngularRoundoff.HasValue Then
      dimStyle.AngularRoundoff = settings.AngularRoundoff.Value
    End If
    If settings.AngleZeroSuppression.HasValue Then
      dimStyle.AngleZeroSuppress = settings.AngleZeroSuppression.Value
    End If
    Return dimStyle
  End Operator

#End Region

#Region "methods"

  ''' <summary>
  ''' Gets a baseline settings object
  ''' </summary>
  ''' <param name="baseDimensionStyle">if <c>Nothing</c>, then a new empty <see cref="DimensionStyle"/> will be created; the overridden
  ''' annotation units settings are copied into it.</param>
  Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
    If baseDimensionStyle Is Nothing Then
      baseDimensionStyle = New DimensionStyle()
    End If
    ' The narrowing conversion applies only the settings that hold a value.
    Dim settingsStyle = CType(Me, DimensionStyle)
    ' Only fields that the converted style reports as overridden are copied onto the base style.
    ' The ByRef argument is then replaced by the style that CopyDimensionStyleFields returns, so
    ' the caller's variable may end up holding a different instance.
    baseDimensionStyle = GH_AnnotationBase.CopyDimensionStyleFields(settingsStyle, baseDimensionStyle, Function(field) settingsStyle.IsFieldOverriden(field))
  End Sub

#End Region

#Region "attributes"

  ''' <summary>
  ''' Holds the stored values; every setting is optional. Prefix and Suffix use Nothing for "unset",
  ''' and the other settings use Nullable.
  ''' </summary>
  Public Class Attributes
    Inherits GH_ModelData.Attributes

    ''' <summary>
    ''' Gets or sets a value indicating the Prefix placed before the dimension text.
    ''' </summary>
    Public Property Prefix As String

    ''' <summary>
    ''' Gets or sets a value indicating the Suffix placed after the dimension text.
    ''' </summary>
    Public Property Suffix As String

    ''' <summary>
    ''' Gets or sets a value indicating the <see cref="DimensionStyle.ZeroSuppression"/>. Only applies to lengths.
    ''' For angles, use <see cref="AngleZeroSuppression"/>.
    ''' </summary>
    Public Property ZeroSuppression As Nullable(Of Z)

    ''' <summary>
    ''' Gets or sets a value indicating the <see cref="L"/>. 
    ''' </summary>
    Public Property LengthDisplay As Nullable(Of L)

    ''' <summary>
    ''' Gets or sets a value indicating the factor that multiplies the actual object measurement object. 
    ''' </summary>
    Public Property LengthFactor As Nullable(Of Double)

    ''' <summary>
    ''' Gets or sets a value indicating  the number of decimal places presented in the distance text. Non-negative integer. 
    ''' </summary>
    Public Property LinearResolution As Nullable(Of Integer)

    ''' <summary>
    ''' Gets or sets a value indicating the smallest increment displayed. For example, to display 
    ''' numbers rounded to the nearest hundredth set roundoff to 0.01.
    ''' </summary>
    Public Property Roundoff As Nullable(Of Double)

    ''' <summary>
    ''' Gets or sets a value indicating the <see cref="DimensionStyle.StackDisplayFormat"/> used for stacked fractions.
    ''' </summary>
    Public Property StackFractionFormat As Nullable(Of SDF)

    ''' <summary>
    ''' Gets or sets a value indicating the relative height of the fraction to
    ''' the text height.
    ''' </summary>
    Public Property StackHeightScale As Nullable(Of Double)

    ''' <summary>
    ''' Gets or sets a value indicating the <see cref="A"/> which determine how angles are
    ''' represented in the text.
    ''' </summary>
    Public Property AngleFormat As Nullable(Of A)

    ''' <summary>
    ''' Gets or sets a value indicating the number of decimal places presented in the angle text. Non-negative integer. 
    ''' </summary>
    Public Property AngleResolution As Nullable(Of Integer)

    ''' <summary>
    ''' Gets or sets a value indicating the smallest increment displayed for angles.
    ''' </summary>
    Public Property AngularRoundoff As Nullable(Of Double)

    ''' <summary>
    ''' Gets or sets a value indicating the <see cref="DimensionStyle.ZeroSuppression"/> for angles.
    ''' </summary>
    Public Property AngleZeroSuppression As Nullable(Of Z)

    Public Overrides Function ToDetails() As String
      Dim items = New List(Of String)
      If LengthDisplay.HasValue Then items.Add($"Length Units Format = {LengthDisplay}")
      If LengthFactor.HasValue Then items.Add($"Length Factor = {GH_Format.FormatDouble(LengthFactor.Value)}")
      If LinearResolution.HasValue Then items.Add($"Linear Resolution = {GH_Format.FormatInteger(LinearResolution.Value)}")
      If Roundoff.HasValue Then items.Add($"Roundoff = {GH_Format.FormatDouble(Roundoff.Value)}")

      ' Prefix and Suffix are listed only when they contain visible text. A whitespace-only value
      ' is left out here, even though it is still saved and applied to a style.
      If Not String.IsNullOrWhiteSpace(Prefix) Then items.Add($"Prefix = {Prefix}")
      If Not String.IsNullOrWhiteSpace(Suffix) Then items.Add($"Suffix = {Suffix}")
      If ZeroSuppression.HasValue Then items.Add($"Zero Suppression = {ZeroSuppression}")

      If StackFractionFormat.HasValue Then items.Add($"Fraction Format = {StackFractionFormat}")
      If StackHeightScale.HasValue Then items.Add($"Fraction Height Scale = {GH_Format.FormatDouble(StackHeightScale.Value)}")

      If AngleFormat.HasValue Then items.Add($"Angular Units Format = {AngleFormat}")
      If AngleResolution.HasValue Then items.Add($"Angle Resolution = {GH_Format.FormatInteger(AngleResolution.Value)}")
      If AngularRoundoff.HasValue Then items.Add($"Angle Roundoff = {GH_Format.FormatDouble(AngularRoundoff.Value)}")
      If AngleZeroSuppression.HasValue Then items.Add($"Angle Zero Suppression = {AngleZeroSuppression}")
      ' Each entry becomes its own line, indented by two spaces. For example, with only
      ' LengthFactor and AngleResolution set, the result is two lines, each starting with two
      ' spaces. With nothing set, the result is an empty string.
      Return String.Join(System.Environment.NewLine, items.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
    End Function

    ''' <summary>
    ''' Wraps this object rather than copying it, so later changes to these attributes show through
    ''' the returned settings.
    ''' </summary>
    Public Overrides Function ToModelData() As GH_ModelData
      Return New GH_AnnotationUnitsSettings(Me)
    End Function

    ''' <summary>
    ''' A field the style does not report as overridden becomes Nothing. Converting back to a
    ''' DimensionStyle then skips it, so the set of overridden fields survives a round trip. Returns
    ''' Nothing for a Nothing style.
    ''' </summary>
    Public Shared Function From(dimStyle As DimensionStyle) As Attributes
      If dimStyle Is Nothing Then Return Nothing
      Dim attribs = New Attributes()

      attribs.Prefix = If(dimStyle.IsFieldOverriden(DS.Field.Prefix), dimStyle.Prefix, Nothing)
      attribs.Suffix = If(dimStyle.IsFieldOverriden(DS.Field.Suffix), dimStyle.Suffix, Nothing)
      attribs.ZeroSuppression =
        If(dimStyle.IsFieldOverriden(DS.Field.ZeroSuppress), CType(dimStyle.ZeroSuppress, Z?), Nothing)
      attribs.LengthDisplay =
        If(dimStyle.IsFieldOverriden(DS.Field.DimensionLengthDisplay), CType(dimStyle.DimensionLengthDisplay, L?), Nothing)
      attribs.LengthFactor =
         If(dimStyle.IsFieldOverriden(DS.Field.LengthFactor), CType(dimStyle.LengthFactor, Double?), Nothing)
      attribs.LinearResolution =
        If(dimStyle.IsFieldOverriden(DS.Field.LengthResolution), CType(dimStyle.LengthResolution, Integer?), Nothing)
      ' The field flag is named Round, while the style property is named Roundoff.
      attribs.Roundoff =
        If(dimStyle.IsFieldOverriden(DS.Field.Round), CType(dimStyle.Roundoff, Double?), Nothing)
      attribs.StackFractionFormat =
        If(dimStyle.IsFieldOverriden(DS.Field.StackFormat), CType(dimStyle.StackFractionFormat, SDF?), Nothing)
      ' The field flag is named StackTextheightScale, while the style property is named
      ' StackHeightScale.
      attribs.StackHeightScale =
        If(dimStyle.IsFieldOverriden(DS.Field.StackTextheightScale), CType(dimStyle.StackHeightScale, Double?), Nothing)
      attribs.AngleFormat =
        If(dimStyle.IsFieldOverriden(DS.Field.AngleFormat), CType(dimStyle.AngleFormat, A?), Nothing)
      attribs.AngleResolution =
        If(dimStyle.IsFieldOverriden(DS.Field.AngleResolution), CType(dimStyle.AngleResolution, Integer?), Nothing)
      attribs.AngularRoundoff =
        If(dimStyle.IsFieldOverriden(DS.Field.AngularRound), CType(dimStyle.AngularRoundoff, Double?), Nothing)
      attribs.AngleZeroSuppression =
        If(dimStyle.IsFieldOverriden(DS.Field.AngleZeroSuppress), CType(dimStyle.AngleZeroSuppress, Z?), Nothing)

      Return attribs
    End Function

    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Nothing of this type is written if the base part fails.
      If Not MyBase.Write(writer) Then Return False

      ' Each value is stored under its property name, so renaming a property changes its key.
      ' Files written under the old name would then no longer load that value.
      GH_ModelData.Write(writer, NameOf(Prefix), Prefix)
      GH_ModelData.Write(writer, NameOf(Suffix), Suffix)
      GH_ModelData.Write(writer, NameOf(ZeroSuppression), ZeroSuppression)
      GH_ModelData.Write(writer, NameOf(LengthDisplay), LengthDisplay)
      GH_ModelData.Write(writer, NameOf(LengthFactor), LengthFactor)
      GH_ModelData.Write(writer, NameOf(LinearResolution), LinearResolution)
      GH_ModelData.Write(writer, NameOf(Roundoff), Roundoff)
      GH_ModelData.Write(writer, NameOf(StackFractionFormat), StackFractionFormat)
      GH_ModelData.Write(writer, NameOf(StackHeightScale), StackHeightScale)
      GH_ModelData.Write(writer, NameOf(AngleFormat), AngleFormat)
      GH_ModelData.Write(writer, NameOf(AngleResolution), AngleResolution)
      GH_ModelData.Write(writer, NameOf(AngularRoundoff), AngularRoundoff)
      GH_ModelData.Write(writer, NameOf(AngleZeroSuppression), AngleZeroSuppression)
      Return True
    End Function

    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' If the base part fails, nothing of this type is read and the properties keep their current
      ' values.
      If Not MyBase.Read(reader) Then Return False

      ' Keys must match the NameOf names used in Write.
      GH_ModelData.Read(reader, NameOf(Prefix), Prefix)
      GH_ModelData.Read(reader, NameOf(Suffix), Suffix)
      GH_ModelData.Read(reader, NameOf(ZeroSuppression), ZeroSuppression)
      GH_ModelData.Read(reader, NameOf(LengthDisplay), LengthDisplay)
      GH_ModelData.Read(reader, NameOf(LengthFactor), LengthFactor)
      GH_ModelData.Read(reader, NameOf(LinearResolution), LinearResolution)
      GH_ModelData.Read(reader, NameOf(Roundoff), Roundoff)
      GH_ModelData.Read(reader, NameOf(StackFractionFormat), StackFractionFormat)
      GH_ModelData.Read(reader, NameOf(StackHeightScale), StackHeightScale)
      GH_ModelData.Read(reader, NameOf(AngleFormat), AngleFormat)
      GH_ModelData.Read(reader, NameOf(AngleResolution), AngleResolution)
      GH_ModelData.Read(reader, NameOf(AngularRoundoff), AngularRoundoff)
      GH_ModelData.Read(reader, NameOf(AngleZeroSuppression), AngleZeroSuppression)

      Return True
    End Function
  End Class

#End Region

End Class
End Namespace
