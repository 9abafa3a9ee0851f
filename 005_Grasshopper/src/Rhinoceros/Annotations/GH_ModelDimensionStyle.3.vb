' Wraps a Rhino dimension style as model content for Grasshopper. All state lives in a nested
' Attributes object that the outer class reads through a shadowed Attribs property, and the
' widening conversions from a name, an Attributes or a DimensionStyle just build or store
' attributes. In the other direction, ToDimensionStyle copies name and scale into a Rhino style,
' and CastTo hands out attributes or a style. Pushing into a document goes through the nested
' ModelContentEnabler, which calls PushReference with the attribute id. Attributes also handles
' serialisation, writing only the values that are set.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports System
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Annotations

  ''' <summary>
  ''' Represents a Rhino Model Dimension Style in Grasshopper.
  ''' </summary>
  <Kernel.Types.TypeName("Model Annotation Style")>
  <Kernel.Types.TypeDescription("Rhino model annotations style")>
  Public NotInheritable Class GH_ModelDimensionStyle
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

#Region "Declarations"

    ''' <summary>
    ''' Builds a heading with the display name in quotes, then adds, on a new line, the result of
    ''' GetSpecificTypeParams for the constant below formatted with "f"; a style named Main starts
    ''' with: Dimension Style "Main".
    ''' </summary>
    Public Overrides Function ToDetails() As String
      Dim annoStyle = ToAttributes()
      Const dimension = 1

      Dim str = "Dimension Style"
      ' The null-conditional means an unset name, or no attributes at all, adds nothing, and the
      ' heading stays "Dimension Style".
      If Not String.IsNullOrEmpty(Attribs?.DisplayName) Then
        str &= String.Concat(" """, Attribs.DisplayName, """")
      End If

      Dim typeParams = annoStyle.GetSpecificTypeParams(dimension)
      Return str & Environment.NewLine & typeParams.ToString("f")
    End Function

    Public Function ToAttributes() As Attributes
      Return Attribs
    End Function

#End Region

#Region "Protected Properties"

    Protected Shadows Property Attribs As Attributes
      Get
        ' DirectCast throws InvalidCastException when the base holds attributes of any other type.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        ' Returns the derived Attributes type, which is the type Attribs casts to.
        Return New GH_ModelDimensionStyle.Attributes
      End Get
    End Property

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Nothing means no scale was given; ToDimensionStyle and WriteData then leave the scale out.
    ''' </summary>
    Public ReadOnly Property DimensionScale As Double?
      Get
        Return Attribs.DimensionScale
      End Get
    End Property

    ''' <summary>
    ''' These settings accessors return whatever the attributes hold, Nothing when unset; no
    ''' defaults are filled in.
    ''' </summary>
    Public ReadOnly Property TextSettings As GH_AnnotationTextSettings
      Get
        Return Attribs.TextSettings
      End Get
    End Property

    Public Readonly Property ArrowSettings As GH_AnnotationArrowSettings
      Get
        Return Attribs.ArrowSettings
      End Get
    End Property

    Public Readonly Property DimensionSettings As GH_AnnotationDimensionSettings
      Get
        Return Attribs.DimensionSettings
      End Get
    End Property

    Public Readonly Property UnitsSettings As GH_AnnotationUnitsSettings
      Get
        Return Attribs.UnitsSettings
      End Get
    End Property

    Public Readonly Property LeaderSettings As GH_AnnotationLeaderSettings
      Get
        Return Attribs.LeaderSettings
      End Get
    End Property

    Public Readonly Property ToleranceSettings As GH_AnnotationToleranceSettings
      Get
        Return Attribs.ToleranceSettings
      End Get
    End Property

#End Region

#Region "Public Operators"

    ''' <summary>
    ''' Cast from <see cref="Attributes"/> to <see cref="GH_ModelDimensionStyle"/>
    ''' </summary>
    ''' <param name="attributes">Attributes that define the style</param>
    ''' <returns>A new dimension style based on <paramref name="attributes"/></returns>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelDimensionStyle
      ' The given attributes object is stored as-is, not copied, so later edits to it show through
      ' this style.
      Return New GH_ModelDimensionStyle With {
        .Attribs = attributes
      }
    End Operator

    ''' <summary>
    ''' Cast from <see cref="String"/> to <see cref="GH_ModelDimensionStyle"/>
    ''' </summary>
    ''' <param name="name">The display name of the dimension style</param>
    ''' <returns>A new dimension style named <paramref name="name"/></returns>
    Public Shared Widening Operator CType(name As String) As GH_ModelDimensionStyle
      ' Only the display name is set; id, scale and all settings stay unset.
      Return New GH_ModelDimensionStyle With {
        .Attribs = New Attributes With {.DisplayName = name}
      }
    End Operator

    ''' <summary>
    ''' Cast from <see cref="DimensionStyle"/> to <see cref="GH_ModelDimensionStyle"/>
    ''' </summary>
    ''' <param name="dimStyle">The dimension style</param>
    ''' <returns>A new dimension style as defined by <paramref name="dimStyle"/></returns>
    Public Shared Widening Operator CType(dimStyle As DimensionStyle) As GH_ModelDimensionStyle
      ' Attributes.From copies only id, name and scale; no other DimensionStyle settings are read.
      Return New GH_ModelDimensionStyle With {
        .Attribs = Attributes.From(dimStyle)
      }
    End Operator

#End Region

#Region "Type Conversion"

    Friend Function ToDimensionStyle(Optional target As DimensionStyle = Nothing) As DimensionStyle
      ' A supplied target is edited in place and returned, so the caller's style object itself
      ' changes.
      Dim result = If(target, New DimensionStyle)

      ' The name is always overwritten, even with Nothing, while the scale is written only when
      ' set, so a target keeps its own scale when none is given.
      result.Name = Attribs.DisplayName
      If DimensionScale.HasValue Then result.DimensionScale = DimensionScale.Value

      Return result
    End Function

    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Checks run from the most general type to the most specific: T = Object or the base
      ' Attributes type matches here and gets a new base Attributes built from Me, so this order
      ' decides what an Object request returns.
      If GetType(T).IsAssignableFrom(GetType(GH_ModelComponentContent.Attributes)) Then
        target = CType(CType(New GH_ModelComponentContent.Attributes(Me), Object), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GetType(GH_ModelDimensionStyle.Attributes)) Then
        ' Hands out the live attributes object, not a copy; edits through it change this style.
        target = CType(CType(Attribs, Object), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GetType(DimensionStyle)) Then
        ' Each request builds a fresh DimensionStyle carrying only name and scale.
        target = CType(CType(ToDimensionStyle(), Object), T)
        Return True
      End If

      Return MyBase.CastTo(target)
    End Function

#End Region

#Region "IGH_Preview"
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <[Out]> ByRef obj_guid As Guid) As Boolean _
        Implements IGH_BakeAwareData.BakeGeometry
      ' Baking is left entirely to the attributes.
      Return Attribs.BakeGeometry(doc, att, obj_guid)
    End Function

#End Region

#Region "I/O"
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelDimensionStyle) As DimensionStyle
      ' Nothing in gives Nothing out, without touching the context.
      If value Is Nothing Then Return Nothing
      ' Asks the context to push a reference to the style by its attribute id, using the
      ' attributes' push objects and a new enabler.
      Return context.PushReference(
          doc:=context.Target,
          value.Attribs.Id,
          GH_ModelDimensionStyle.Attributes.PushObjects,
          New ModelContentEnabler)
    End Function

#End Region

#Region "Child Classes"

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        ' A new enabler is created on every access; the class holds no state of its own.
        Return New ModelContentEnabler
      End Get
    End Property

    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Sub New()
        MyBase.New()
      End Sub

      ''' <inheritdoc cref="GH_ModelDimensionStyle.DimensionScale" />
      Public Property DimensionScale As Double?

      ''' <inheritdoc cref="GH_ModelDimensionStyle.TextSettings" />
      Public Property TextSettings As GH_AnnotationTextSettings

      ''' <inheritdoc cref="GH_ModelDimensionStyle.ArrowSettings" />
      Public Property ArrowSettings As GH_AnnotationArrowSettings

      ''' <inheritdoc cref="GH_ModelDimensionStyle.DimensionSettings" />
      Public Property DimensionSettings As GH_AnnotationDimensionSettings

      ''' <inheritdoc cref="GH_ModelDimensionStyle.UnitsSettings" />
      Public Property UnitsSettings As GH_AnnotationUnitsSettings

      ''' <inheritdoc cref="GH_ModelDimensionStyle.LeaderSettings" />
      Public Property LeaderSettings As GH_AnnotationLeaderSettings

      ''' <inheritdoc cref="GH_ModelDimensionStyle.ToleranceSettings" />
      Public Property ToleranceSettings As GH_AnnotationToleranceSettings

      ''' <summary>
      ''' Hashing defers to the base, in line with Equals, which also compares base data only.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        If (ReferenceEquals(Me, other)) Then Return True
        If (Not TypeOf other Is Attributes) Then Return False
        Return Equals(other:=DirectCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        ' The scale and settings properties take no part in equality: two attributes that differ
        ' only in them compare equal.
        If (Not MyBase.Equals(other)) Then Return False
        Return True
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        ' Wraps this same Attributes instance, so the goo and the attributes share state.
        Return New GH_ModelDimensionStyle With {
          .Attribs = Me
        }
      End Function

      Public Shared Widening Operator CType(name As String) As Attributes
        Return New Attributes With {.DisplayName = name}
      End Operator

      ''' <summary>
      ''' Id, name and scale come from the Rhino style; every settings property stays Nothing.
      ''' </summary>
      Public Shared Function [From](dimStyle As DimensionStyle) As Attributes
        Dim result = New Attributes With {
          .Id = dimStyle.Id,
          .DisplayName = dimStyle.Name,
          .DimensionScale = dimStyle.DimensionScale
        }

        Return result
      End Function

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Base data is written first; if that fails, nothing from this class is written and False
        ' is returned.
        If Not MyBase.WriteData(writer) Then Return False

        ' Unset values are skipped rather than written as defaults, which lets ReadData restore
        ' them as Nothing.
        If DimensionScale.HasValue Then writer.SetDouble(NameOf(DimensionScale), DimensionScale.Value)

        ' Each settings object goes into its own chunk named after the property through NameOf, so
        ' renaming a property changes the stored key and files written earlier no longer match.
        If TextSettings IsNot Nothing Then WriteNonTrivialContent(writer.CreateChunk(NameOf(TextSettings)), TextSettings)

        If ArrowSettings IsNot Nothing Then WriteNonTrivialContent(writer.CreateChunk(NameOf(ArrowSettings)), ArrowSettings)

        If DimensionSettings IsNot Nothing Then WriteNonTrivialContent(writer.CreateChunk(NameOf(DimensionSettings)), DimensionSettings)

        If UnitsSettings IsNot Nothing Then WriteNonTrivialContent(writer.CreateChunk(NameOf(UnitsSettings)), UnitsSettings)

        If LeaderSettings IsNot Nothing Then WriteNonTrivialContent(writer.CreateChunk(NameOf(LeaderSettings)), LeaderSettings)

        If ToleranceSettings IsNot Nothing Then WriteNonTrivialContent(writer.CreateChunk(NameOf(ToleranceSettings)), ToleranceSettings)

        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        ' Everything is cleared before reading, so an item missing from the stream ends up Nothing
        ' instead of keeping its value from before the read.
        DimensionScale = Nothing
        TextSettings = Nothing
        ArrowSettings = Nothing
        DimensionSettings = Nothing
        UnitsSettings = Nothing
        LeaderSettings = Nothing
        ToleranceSettings = Nothing

        If reader.ItemExists(NameOf(DimensionScale)) Then DimensionScale = reader.GetDouble(NameOf(DimensionScale))

        Dim textSettingsChunk = reader.FindChunk(NameOf(TextSettings))
        ' Each chunk is read into a new settings instance; a missing chunk leaves the property
        ' Nothing.
        If textSettingsChunk IsNot Nothing Then TextSettings = ReadNonTrivialContent(textSettingsChunk, New GH_AnnotationTextSettings)

        Dim arrowSettingsChunk = reader.FindChunk(NameOf(ArrowSettings))
        If arrowSettingsChunk IsNot Nothing Then ArrowSettings = ReadNonTrivialContent(arrowSettingsChunk, New GH_AnnotationArrowSettings)

        Dim dimSettingsChunk = reader.FindChunk(NameOf(DimensionSettings))
        If dimSettingsChunk IsNot Nothing Then DimensionSettings = ReadNonTrivialContent(dimSettingsChunk, New GH_AnnotationDimensionSettings)

        Dim unitSettingsChunk = reader.FindChunk(NameOf(UnitsSettings))
        If unitSettingsChunk IsNot Nothing Then UnitsSettings = ReadNonTrivialContent(unitSettingsChunk, New GH_AnnotationUnitsSettings)

        Dim leaderSettingsChunk = reader.FindChunk(NameOf(LeaderSettings))
        If leaderSettingsChunk IsNot Nothing Then LeaderSettings = ReadNonTrivialContent(leaderSettingsChunk, New GH_AnnotationLeaderSettings)

        Dim toleranceSettingsChunk = reader.FindChunk(NameOf(ToleranceSettings))
        If toleranceSettingsChunk IsNot Nothing Then ToleranceSettings = ReadNonTrivialContent(toleranceSettingsChunk, New GH_AnnotationToleranceSettings)

        Return True
      End Function

    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelDimensionStyle)

      Protected Overrides Function _
            SubPushContent(modelContent As GH_ModelDimensionStyle, context As PushContentContext, <[Out]> ByRef externalId As String) As Boolean

        ' Delegates to the context, passing the push objects, the content, this enabler, the out
        ' id and a generic error detail, with PushReference as the callback that performs the
        ' push.
        Return context.TryPushAndCaptureIdOrPushFailure(modelContent.Attribs.PushObjects,
                                                        modelContent,
                                                        Me,
                                                        externalId,
                                                        GenericErrorDetail(modelContent),
                                                        Function(p) GH_ModelDimensionStyle.PushReference(p, modelContent))
      End Function
    End Class

#End Region
  End Class
End Namespace
