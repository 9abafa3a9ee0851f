' Wraps the six tolerance fields of a Rhino DimensionStyle as Grasshopper model data, storing each
' as a nullable value. Attributes.From reads a style and keeps only the fields the style reports
' as overridden, leaving the others null. The outer class exposes those values read-only through
' its Attribs. Converting back to a DimensionStyle sets only the fields that hold values, and
' GetDimensionStyle merges that result into a base style through
' GH_AnnotationBase.CopyDimensionStyleFields. Attributes also writes and reads each field under a
' fixed key, and formats the present fields as text.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations
  <TypeName("Annotation Tolerance Settings")>
  <TypeDescription("Rhino model annotation tolerance settings")>
  Public NotInheritable Class GH_AnnotationToleranceSettings
    Inherits GH_ModelData

    ''' <summary>
    ''' One Attributes object with every field null, shared by every instance made with the
    ''' parameterless constructor and returned by DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New GH_AnnotationToleranceSettings.Attributes

#Region "Replacements"

    ''' <summary>
    ''' Shadows the base property with the derived Attributes type. DirectCast throws if the base
    ''' holds an attributes object of another type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Each public property passes the nullable value straight from Attribs, so null means the
    ''' source style did not override that field.
    ''' </summary>
    Public ReadOnly Property ToleranceFormat() As DimensionStyle.ToleranceDisplayFormat?
      Get
        Return Attribs.ToleranceFormat
      End Get
    End Property

    Public ReadOnly Property ToleranceResolution() As Integer?
      Get
        Return Attribs.ToleranceResolution
      End Get
    End Property

    Public ReadOnly Property AlternateToleranceResolution() As Integer?
      Get
        Return Attribs.AlternateToleranceResolution
      End Get
    End Property

    Public ReadOnly Property ToleranceUpperValue() As Double?
      Get
        Return Attribs.ToleranceUpperValue
      End Get
    End Property

    Public ReadOnly Property ToleranceLowerValue() As Double?
      Get
        Return Attribs.ToleranceLowerValue
      End Get
    End Property

    Public ReadOnly Property ToleranceHeightScale() As Double?
      Get
        Return Attribs.ToleranceHeightScale
      End Get
    End Property

#End Region

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Only the fields that dimStyle reports as overridden are carried into the new attributes.
    ''' </summary>
    Public Sub New(dimStyle As DimensionStyle)
      MyBase.New(Attributes.From(dimStyle))
    End Sub

#Region "Conversions"

    Public Shared Widening Operator CType(attributes As Attributes) As GH_AnnotationToleranceSettings
      ' A Nothing attributes object converts to Nothing, not to an instance with default
      ' attributes.
      Return If(attributes Is Nothing, Nothing, New GH_AnnotationToleranceSettings(attributes))
    End Operator

    ''' <summary>
    ''' The conversion is narrowing because only the tolerance fields carry over. A new
    ''' DimensionStyle receives just the fields that have values, and every other field keeps its
    ''' DimensionStyle default. For example, settings holding only ToleranceUpperValue = 0.1 yield a
    ''' new style with that upper value and defaults everywhere else.
    ''' </summary>
    Public Shared Narrowing Operator CType(settings As GH_AnnotationToleranceSettings) As DimensionStyle
      If (settings Is Nothing) Then
        Return Nothing
      End If

      Dim dimStyle As New DimensionStyle()

      If (settings.ToleranceFormat.HasValue) Then
        dimStyle.ToleranceFormat = settings.ToleranceFormat.Value
      End If

      If (settings.ToleranceResolution.HasValue) Then
        dimStyle.ToleranceResolution = settings.ToleranceResolution.Value
      End If

      If (settings.AlternateToleranceResolution.HasValue) Then
        dimStyle.AlternateToleranceResolution = settings.AlternateToleranceResolution.Value
      End If

      If (settings.ToleranceUpperValue.HasValue) Then
        dimStyle.ToleranceUpperValue = settings.ToleranceUpperValue.Value
      End If

      If (settings.ToleranceLowerValue.HasValue) Then
        dimStyle.ToleranceLowerValue = settings.ToleranceLowerValue.Value
      End If

      If (settings.ToleranceHeightScale.HasValue) Then
        dimStyle.ToleranceHeightScale = settings.ToleranceHeightScale.Value
      End If

      Return dimStyle
    End Operator

    ''' <summary>
    ''' The caller's variable is replaced by the result of CopyDimensionStyleFields. When it is
    ''' Nothing, a new DimensionStyle serves as the base. The filter lambda asks the converted style
    ''' which fields it reports as overridden.
    ''' </summary>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      If (baseDimensionStyle Is Nothing) Then
        baseDimensionStyle = New DimensionStyle()
      End If

      Dim dimStyle As DimensionStyle = CType(Me, DimensionStyle)
      baseDimensionStyle = GH_AnnotationBase.CopyDimensionStyleFields(dimStyle, baseDimensionStyle, Function([field]) dimStyle.IsFieldOverriden([field]))
    End Sub

#End Region

    ''' <summary>
    ''' Holds the nullable field values that the outer class reads, and handles display formatting,
    ''' factory creation and serialization.
    ''' </summary>
    Public Shadows Class Attributes
      Inherits GH_ModelData.Attributes

      Public Sub New()
        MyBase.New()
      End Sub

#Region "Public Properties"

      Public Property ToleranceFormat() As DimensionStyle.ToleranceDisplayFormat?

      Public Property ToleranceResolution() As Integer?

      Public Property AlternateToleranceResolution() As Integer?

      Public Property ToleranceUpperValue() As Double?

      Public Property ToleranceLowerValue() As Double?

      Public Property ToleranceHeightScale() As Double?

#End Region

      ''' <summary>
      ''' Builds one labelled line for each field that has a value, indents each line by two spaces
      ''' and joins the lines with newlines. When every field is null, the result is an empty
      ''' string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)

        If (Me.ToleranceFormat.HasValue) Then
          details.Add(String.Format("Tolerance Format = {0}", Me.ToleranceFormat))
        End If

        If (Me.ToleranceResolution.HasValue) Then
          details.Add(String.Format("Tolerance Resolution = {0}", GH_Format.FormatInteger(Me.ToleranceResolution.Value)))
        End If

        If (Me.AlternateToleranceResolution.HasValue) Then
          details.Add(String.Format("Alt. Tolerance Resolution = {0}", GH_Format.FormatInteger(Me.AlternateToleranceResolution.Value)))
        End If

        If (Me.ToleranceUpperValue.HasValue) Then
          details.Add(String.Format("Tolerance Upper Value = {0}", GH_Format.FormatDouble(Me.ToleranceUpperValue.Value)))
        End If

        If (Me.ToleranceLowerValue.HasValue) Then
          details.Add(String.Format("Tolerance Lower Value = {0}", GH_Format.FormatDouble(Me.ToleranceLowerValue.Value)))
        End If

        If (Me.ToleranceHeightScale.HasValue) Then
          ' The height scale is shown multiplied by 100. For example, a stored 0.5 is displayed as
          ' 50.
          details.Add(String.Format("Tolerance Height Scale = {0}", GH_Format.FormatDouble(Me.ToleranceHeightScale.Value * 100#)))
        End If

        ' Blank entries are dropped before indenting, so an indented empty line cannot appear.
        Dim details_filtered = details.Where(Function(x) Not String.IsNullOrWhiteSpace(x))

        Dim details_indexed = details_filtered.Select(Function(x) "  " + x)

        Return String.Join(System.Environment.NewLine, details_indexed)
      End Function

      Public Overrides Function ToModelData() As GH_ModelData
        ' Passes this Attributes instance itself to the constructor of the outer class.
        Return New GH_AnnotationToleranceSettings(Me)
      End Function

#Region "Factory"

      ''' <summary>
      ''' Returns Nothing for a Nothing style. Otherwise each field is null unless the style reports
      ''' it as overridden, in which case the style's value is copied. For example, a style that
      ''' overrides only ToleranceResolution with a value of 3 gives attributes with
      ''' ToleranceResolution = 3 and the other five fields null.
      ''' </summary>
      Public Shared Function From(dimStyle As DimensionStyle) As Attributes
        If (dimStyle Is Nothing) Then
          Return Nothing
        End If

        Dim result As New GH_AnnotationToleranceSettings.Attributes()

        result.ToleranceFormat = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceFormat) = False, New Nullable(Of DimensionStyle.ToleranceDisplayFormat)(), dimStyle.ToleranceFormat)
        result.ToleranceResolution = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceResolution) = False, New Nullable(Of Integer)(), dimStyle.ToleranceResolution)
        result.AlternateToleranceResolution = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.AlternateToleranceResolution) = False, New Nullable(Of Integer)(), dimStyle.AlternateToleranceResolution)
        result.ToleranceUpperValue = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceUpperValue) = False, New Nullable(Of Double)(), dimStyle.ToleranceUpperValue)
        result.ToleranceLowerValue = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceLowerValue) = False, New Nullable(Of Double)(), dimStyle.ToleranceLowerValue)
        result.ToleranceHeightScale = If(dimStyle.IsFieldOverriden(DimensionStyle.Field.ToleranceHeightScale) = False, New Nullable(Of Double)(), dimStyle.ToleranceHeightScale)

        Return result
      End Function

#End Region

#Region "Serialization"

      ''' <summary>
      ''' The base data is written first, and a base failure returns False before any tolerance
      ''' field is written. The six keys must stay identical to those in Read.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If (Not MyBase.Write(writer)) Then
          Return False
        End If

        GH_ModelData.Write(writer, "ToleranceFormat", Me.ToleranceFormat)
        GH_ModelData.Write(writer, "ToleranceResolution", Me.ToleranceResolution)
        GH_ModelData.Write(writer, "AlternateToleranceResolution", Me.AlternateToleranceResolution)
        GH_ModelData.Write(writer, "ToleranceUpperValue", Me.ToleranceUpperValue)
        GH_ModelData.Write(writer, "ToleranceLowerValue", Me.ToleranceLowerValue)
        GH_ModelData.Write(writer, "ToleranceHeightScale", Me.ToleranceHeightScale)

        Return True
      End Function

      ''' <summary>
      ''' Mirrors Write. The base data is read first, and a base failure returns False. Each field
      ''' is then read back under the same key that Write used.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If (Not MyBase.Read(reader)) Then
          Return False
        End If

        GH_ModelData.Read(reader, "ToleranceFormat", Me.ToleranceFormat)
        GH_ModelData.Read(reader, "ToleranceResolution", Me.ToleranceResolution)
        GH_ModelData.Read(reader, "AlternateToleranceResolution", Me.AlternateToleranceResolution)
        GH_ModelData.Read(reader, "ToleranceUpperValue", Me.ToleranceUpperValue)
        GH_ModelData.Read(reader, "ToleranceLowerValue", Me.ToleranceLowerValue)
        GH_ModelData.Read(reader, "ToleranceHeightScale", Me.ToleranceHeightScale)

        Return True
      End Function

#End Region

    End Class

  End Class
End Namespace
