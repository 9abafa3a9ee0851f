' Carries an optional set of leader formatting values for Rhino dimension styles as Grasshopper
' model data. Each of the six leader fields is nullable, and Nothing means the field is not set.
' Values come in from a DimensionStyle through Attributes.From, which keeps only the fields that
' the style reports as overridden. They go back out through the narrowing conversion to
' DimensionStyle and through GetDimensionStyle, which copies them onto a base style. The nested
' Attributes class holds the actual state, formats it for display and reads or writes it through
' GH_IO.
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations

  ''' <summary>
  ''' Represents data/formatting for Leaders
  ''' </summary>
  <TypeName("Annotation Leader Settings")>
  <TypeDescription("Rhino model annotation leader settings")>
  Public NotInheritable Class GH_AnnotationLeaderSettings
    Inherits GH_ModelData

#Region "Private"

    ''' <summary>
    ''' One shared instance serves every settings object built with the parameterless constructor
    ''' and backs DefaultAttributes. Its leader fields are all Nothing, and changing it would change
    ''' the defaults of all those objects.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

#End Region

#Region "Properties"
    ''' <summary>
    ''' Gives the base attributes their concrete nested type. Every constructor in this class passes
    ''' that type, so the DirectCast holds for them. A base value of any other Attributes subtype
    ''' would make it throw InvalidCastException.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' This and the following read-only properties pass the stored nullable value straight through,
    ''' so Nothing means the leader field is unset.
    ''' </summary>
    Public ReadOnly Property LeaderCurveType As DimensionStyle.LeaderCurveStyle?
      Get
        Return Attribs.LeaderCurveType
      End Get
    End Property

    Public ReadOnly Property LeaderHasLanding As Boolean?
      Get
        Return Attribs.LeaderHasLanding
      End Get
    End Property

    Public ReadOnly Property LeaderLandingLength As Double?
      Get
        Return Attribs.LeaderLandingLength
      End Get
    End Property

    Public ReadOnly Property LeaderContentAngleType As DimensionStyle.LeaderContentAngleStyle?
      Get
        Return Attribs.LeaderContentAngleType
      End Get
    End Property

    Public ReadOnly Property LeaderTextHorizontalAlignment As TextHorizontalAlignment?
      Get
        Return Attribs.LeaderTextHorizontalAlignment
      End Get
    End Property

    Public ReadOnly Property LeaderTextVerticalAlignment As TextVerticalAlignment?
      Get
        Return Attribs.LeaderTextVerticalAlignment
      End Get
    End Property
#End Region

#Region "Construction"

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Only the leader fields that the style marks as overridden are carried over. All other fields
    ''' stay Nothing.
    ''' </summary>
    Public Sub New(ByVal dimStyle As Rhino.DocObjects.DimensionStyle)
      MyBase.New(Attributes.From(dimStyle))
    End Sub

#End Region

#Region "Casting"
    ''' <summary>
    ''' A null attributes object converts to Nothing rather than to an empty wrapper.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As GH_AnnotationLeaderSettings

      If attributes Is Nothing Then Return Nothing

      Return New GH_AnnotationLeaderSettings(attributes)
    End Operator

    ''' <summary>
    ''' Builds a fresh DimensionStyle and assigns only the fields that have a value. Unset fields
    ''' keep the defaults of the new style. For example, if only LeaderLandingLength is 2.5, the
    ''' result has a landing length of 2.5 and every other leader field at its default.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal settings As GH_AnnotationLeaderSettings) As DimensionStyle
      If settings Is Nothing Then Return Nothing

      Dim result = New DimensionStyle

      If settings.LeaderCurveType IsNot Nothing Then
        result.LeaderCurveType = settings.LeaderCurveType.Value
      End If

      If settings.LeaderHasLanding IsNot Nothing Then
        result.LeaderHasLanding = settings.LeaderHasLanding.Value
      End If

      If settings.LeaderLandingLength IsNot Nothing Then
        result.LeaderLandingLength = settings.LeaderLandingLength.Value
      End If

      If settings.LeaderContentAngleType IsNot Nothing Then
        result.LeaderContentAngleType = settings.LeaderContentAngleType.Value
      End If

      If settings.LeaderTextHorizontalAlignment IsNot Nothing Then
        result.LeaderTextHorizontalAlignment = settings.LeaderTextHorizontalAlignment.Value
      End If

      If settings.LeaderTextVerticalAlignment IsNot Nothing Then
        result.LeaderTextVerticalAlignment = settings.LeaderTextVerticalAlignment.Value
      End If

      Return result
    End Operator

#End Region

#Region "General"
    ''' <summary>
    ''' The argument is ByRef. If the caller passes Nothing or omits it, a new style is created. The
    ''' settings are first converted to a DimensionStyle, and the copy helper is asked to take only
    ''' the fields that this converted style reports as overridden. The helper's return value is
    ''' assigned back to the argument, so the caller receives the updated style.
    ''' </summary>
    Public Sub GetDimensionStyle(Optional ByRef baseDimensionStyle As DimensionStyle = Nothing)
      If baseDimensionStyle Is Nothing Then
        baseDimensionStyle = New DimensionStyle()
      End If
      Dim settingsStyle = CType(Me, DimensionStyle)
      baseDimensionStyle = GH_AnnotationBase.CopyDimensionStyleFields(settingsStyle, baseDimensionStyle, Function(field As DimensionStyle.Field) settingsStyle.IsFieldOverriden(field))
    End Sub
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Holds the six leader values. Each one is nullable so that a missing value can be told apart
    ''' from a real default, such as a landing length of zero.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelData.Attributes

      Private _LeaderCurveType As DimensionStyle.LeaderCurveStyle?
      Public Property LeaderCurveType As DimensionStyle.LeaderCurveStyle?
        Get
          Return _LeaderCurveType
        End Get
        Set(value As DimensionStyle.LeaderCurveStyle?)
          _LeaderCurveType = value
        End Set
      End Property

      Private _LeaderHasLanding As Boolean?
      Public Property LeaderHasLanding As Boolean?
        Get
          Return _LeaderHasLanding
        End Get
        Set(value As Boolean?)
          _LeaderHasLanding = value
        End Set
      End Property

      Private _LeaderLandingLength As Double?
      Public Property LeaderLandingLength As Double?
        Get
          Return _LeaderLandingLength
        End Get
        Set(value As Double?)
          _LeaderLandingLength = value
        End Set
      End Property

      Private _LeaderContentAngleType As DimensionStyle.LeaderContentAngleStyle?
      Public Property LeaderContentAngleType As DimensionStyle.LeaderContentAngleStyle?
        Get
          Return _LeaderContentAngleType
        End Get
        Set(value As DimensionStyle.LeaderContentAngleStyle?)
          _LeaderContentAngleType = value
        End Set
      End Property

      Private _LeaderTextHorizontalAlignment As TextHorizontalAlignment?
      Public Property LeaderTextHorizontalAlignment As TextHorizontalAlignment?
        Get
          Return _LeaderTextHorizontalAlignment
        End Get
        Set(value As TextHorizontalAlignment?)
          _LeaderTextHorizontalAlignment = value
        End Set
      End Property

      Private _LeaderTextVerticalAlignment As TextVerticalAlignment?
      Public Property LeaderTextVerticalAlignment As TextVerticalAlignment?
        Get
          Return _LeaderTextVerticalAlignment
        End Get
        Set(value As TextVerticalAlignment?)
          _LeaderTextVerticalAlignment = value
        End Set
      End Property


      ''' <summary>
      ''' Emits one line for each field that has a value and skips the unset ones. Every line is
      ''' indented by two spaces, and the lines are joined with the platform newline. For example,
      ''' if only LeaderHasLanding is True and LeaderLandingLength is 3, the result has two lines,
      ''' one for the landing flag and one for the length. When all fields are Nothing, the result
      ''' is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim parts As New List(Of String)
        If LeaderCurveType IsNot Nothing Then
          parts.Add(String.Format("Leader Curve Type = {0}", LeaderCurveType))
        End If
        If LeaderHasLanding IsNot Nothing Then
          parts.Add(String.Format("Has Landing = {0}", Grasshopper.Kernel.GH_Format.FormatBoolean(LeaderHasLanding.Value)))
        End If
        If LeaderLandingLength IsNot Nothing Then
          parts.Add(String.Format("Landing Length = {0}", Grasshopper.Kernel.GH_Format.FormatDouble(LeaderLandingLength.Value)))
        End If
        If LeaderContentAngleType IsNot Nothing Then
          parts.Add(String.Format("Leader Text Orientation = {0}", LeaderContentAngleType))
        End If
        If LeaderTextHorizontalAlignment IsNot Nothing Then
          parts.Add(String.Format("Horiztonal Text Alignment = {0}", LeaderTextHorizontalAlignment))
        End If
        If LeaderTextVerticalAlignment IsNot Nothing Then
          parts.Add(String.Format("Vertical Text Alignment = {0}", LeaderTextVerticalAlignment))
        End If

        Return String.Join(System.Environment.NewLine, (From x In parts Where Not String.IsNullOrWhiteSpace(x) Select "  " & x))
      End Function

      ''' <summary>
      ''' Passes this attributes object itself to the settings constructor.
      ''' </summary>
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_AnnotationLeaderSettings(Me)
      End Function

      ''' <summary>
      ''' Returns Nothing for a null style. Otherwise each field becomes Nothing unless the style
      ''' reports that field as overridden, and then it takes the style's current value. Note that
      ''' the content-angle field is checked through Field.LeaderContentAngleStyle.
      ''' </summary>
      Public Shared Function From(ByVal dimStyle As DimensionStyle) As Attributes
        If dimStyle Is Nothing Then Return Nothing
        Return New Attributes With {
          .LeaderCurveType = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderCurveType), New DimensionStyle.LeaderCurveStyle?(),
                                                New DimensionStyle.LeaderCurveStyle?(dimStyle.LeaderCurveType)),
          .LeaderHasLanding = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderHasLanding), New Boolean?(),
                                                New Boolean?(dimStyle.LeaderHasLanding)),
          .LeaderLandingLength = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderLandingLength), New Double?(),
                                                New Double?(dimStyle.LeaderLandingLength)),
          .LeaderContentAngleType = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderContentAngleStyle), New DimensionStyle.LeaderContentAngleStyle?(),
                                                New DimensionStyle.LeaderContentAngleStyle?(dimStyle.LeaderContentAngleType)),
          .LeaderTextHorizontalAlignment = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderTextHorizontalAlignment), New TextHorizontalAlignment?(),
                                                New TextHorizontalAlignment?(dimStyle.LeaderTextHorizontalAlignment)),
          .LeaderTextVerticalAlignment = If(Not dimStyle.IsFieldOverriden(DimensionStyle.Field.LeaderTextVerticalAlignment), New TextVerticalAlignment?(),
                                                New TextVerticalAlignment?(dimStyle.LeaderTextVerticalAlignment))
          }
      End Function

      ''' <summary>
      ''' The base data is written first. If the base write fails, this method returns False and
      ''' writes none of the leader fields. Each field is then stored under its own key, and these
      ''' keys must match the ones used in Read.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False

        GH_ModelData.Write(writer, "LeaderCurveType", LeaderCurveType)
        GH_ModelData.Write(writer, "LeaderHasLanding", LeaderHasLanding)
        GH_ModelData.Write(writer, "LeaderLandingLength", LeaderLandingLength)
        GH_ModelData.Write(writer, "LeaderContentAngleType", LeaderContentAngleType)
        GH_ModelData.Write(writer, "LeaderTextHorizontalAlignment", LeaderTextHorizontalAlignment)
        GH_ModelData.Write(writer, "LeaderTextVerticalAlignment", LeaderTextVerticalAlignment)
        Return True
      End Function

      ''' <summary>
      ''' Mirrors Write. The base data is read first and failure stops early with False. The leader
      ''' fields are then read under the same keys that Write used, so a round trip restores each
      ''' field by name.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        GH_ModelData.Read(reader, "LeaderCurveType", LeaderCurveType)
        GH_ModelData.Read(reader, "LeaderHasLanding", LeaderHasLanding)
        GH_ModelData.Read(reader, "LeaderLandingLength", LeaderLandingLength)
        GH_ModelData.Read(reader, "LeaderContentAngleType", LeaderContentAngleType)
        GH_ModelData.Read(reader, "LeaderTextHorizontalAlignment", LeaderTextHorizontalAlignment)
        GH_ModelData.Read(reader, "LeaderTextVerticalAlignment", LeaderTextVerticalAlignment)
        Return True
      End Function

    End Class

#End Region

  End Class

End Namespace
