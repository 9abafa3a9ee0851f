' Wraps the Rhino document's skylight render settings as Grasshopper model content, with an
' enabled flag, an environment-override flag and an optional environment. The nested Attributes
' class holds these values. It compares and serializes them, and it can read them from a document
' or a light. ToModelData or the widening operator turns the attributes into a
' ModelRenderSkylight, which exposes the values read-only. Cast accepts anything the general
' content cast handles, and it also accepts ambient GH_Light values. The nested enabler ties the
' type to Rhino.Render.Skylight: pulling reads the document's render settings under one fixed
' skylight id, and pushing writes the flags and environment back.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Render
<Kernel.Types.TypeName("Render Skylight")>
<Kernel.Types.TypeDescription("Rhino skylight")>
Public NotInheritable Class ModelRenderSkylight : Inherits ModelContent

  ''' <summary>
  ''' One shared instance serves both the parameterless constructor and DefaultAttributes; it
  ''' carries the fixed runtime id and path "Skylight" with all three values unset.
  ''' </summary>
  Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes

  Public Function ToAttributes() As Attributes
    ' Returns a clone, so callers can change the copy without touching this instance's attributes.
    Return CType(Attribs.Clone, Attributes)
  End Function

  ''' <summary>
  ''' Typed view of the base attributes; the cast holds because both constructors pass the nested
  ''' Attributes type.
  ''' </summary>
  Protected Overloads Property Attribs As Attributes
    Get
      Return CType(MyBase.Attribs, Attributes)
    End Get
    Set(value As Attributes)
      MyBase.Attribs = value
    End Set
  End Property

  Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
    Get
      Return _DefaultAttribs
    End Get
  End Property

  ''' <summary>
  ''' Nothing means unset, and pushing then leaves the document's enabled state unchanged.
  ''' </summary>
  Public ReadOnly Property Enabled As Boolean?
    Get
      Return Attribs.Enabled
    End Get
  End Property

  Public ReadOnly Property EnvironmentOverride As Boolean?
    Get
      Return Attribs.EnvironmentOverride
    End Get
  End Property

  Public ReadOnly Property Environment As ModelRenderEnvironment
    Get
      Return Attribs.Environment
    End Get
  End Property

  Public Sub New()
    MyBase.New(_DefaultAttribs)
  End Sub
  Protected Friend Sub New(attributes As Attributes)
    MyBase.New(attributes)
  End Sub

  ''' <summary>
  ''' Enabled, no override, no environment; the enabler uses this instance's Id as the identity of
  ''' the single document skylight.
  ''' </summary>
  Friend Shared Property [Default] As ModelRenderSkylight = New Attributes With
 {
   .Enabled = True,
   .EnvironmentOverride = False,
   .Environment = Nothing
 }

  ''' <summary>
  ''' Registered once for Rhino.Render.Skylight when the type initializes and returned by
  ''' ContentEnabler for every instance.
  ''' </summary>
  Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(Rhino.Render.Skylight), New ModelContentEnabler())

  Public Shared Widening Operator CType(attributes As Attributes) As ModelRenderSkylight
    ' Nothing maps to Nothing, so absent attributes do not become empty content.
    Return If(attributes Is Nothing, Nothing, New ModelRenderSkylight(attributes))
  End Operator

  Public Shared Shadows Function Cast(source As Object) As ModelRenderSkylight
    If source Is Nothing Then Return Nothing

    ' The general content cast is tried first; GH_Light is only the fallback.
    Dim result = ModelContent.Cast(Of Attributes, ModelRenderSkylight)(source)
    If result IsNot Nothing Then Return result

    If GetType(Grasshopper.Kernel.Types.GH_Light).IsAssignableFrom(source.GetType) Then
      Dim light = DirectCast(source, Grasshopper.Kernel.Types.GH_Light).Value
      ' Only ambient lights are converted; Cast returns Nothing for other styles.
      If light.LightStyle <> Rhino.Geometry.LightStyle.Ambient Then Return Nothing
      ' A light with a zero ARGB diffuse colour yields attributes with just Enabled set, leaving
      ' the override and environment unset.
      Dim _Attribs = New Attributes With
 {
   .Enabled = light.IsEnabled
 }
      ' A non-zero diffuse colour becomes a colour environment named after the light, with
      ' override switched on so that pushing applies it.
      If light.Diffuse.ToArgb <> 0 Then
        Dim envAttribs = ModelRenderEnvironment.Attributes.From(CType(light.Diffuse, Rhino.Display.ColorRGBA))
        envAttribs.Path = light.Name
        _Attribs.Environment = envAttribs
        _Attribs.EnvironmentOverride = True
      End If
      ' The widening operator turns these attributes into the returned skylight.
      Return _Attribs
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Builds an ambient light whose three colours come from the environment's "background-color"
  ''' field, staying Color.Empty when there is no environment or no such field; an unset Enabled
  ''' becomes true.
  ''' </summary>
  Private Function ToLight() As Rhino.Geometry.Light
    Dim backgroundColor = System.Drawing.Color.Empty
    If Environment IsNot Nothing Then
      If Environment.AsRenderEnvironment.Fields.TryGetValue("background-color", backgroundColor) = False Then
        backgroundColor = System.Drawing.Color.Empty
      End If
    End If
    Return New Rhino.Geometry.Light With {
      .Id = Id.GetValueOrDefault,
      .Name = If(Path.ToString, String.Empty),
      .LightStyle = Rhino.Geometry.LightStyle.Ambient,
      .IsEnabled = Enabled.GetValueOrDefault(True),
      .Ambient = backgroundColor,
      .Diffuse = backgroundColor,
      .Specular = backgroundColor
    }
  End Function

  Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
    ' Reports the skylight's own runtime id, then the environment's references, so dependents
    ' include any environment pushed with it.
    If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    Environment?.GetReferences(references)
  End Sub

  Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
    Get
      Return SharedContentEnabler
    End Get
  End Property

  Public NotInheritable Class Attributes : Inherits ModelContent.Attributes

    Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

    ''' <summary>
    ''' Drops blank entries, indents the rest by two spaces and joins them with new lines.
    ''' </summary>
    Public Overrides Function ToDetails() As String

      Dim details As New List(Of String)

      Dim detailLines As IEnumerable(Of String)
      detailLines = details.Where(Function(x) Not String.IsNullOrWhiteSpace(x))
      detailLines = detailLines.Select(Function(x)
                                         Return "  " & x
                                       End Function)

      Return String.Join(System.Environment.NewLine, detailLines)

    End Function

    Public Sub New()
      ' Every instance gets the same runtime id, because a document has one skylight.
      RuntimeId = CType(New Guid("02D785F6-370F-4925-8C03-560D3D33071C"), ModelContentId)
      Path = "Skylight"
    End Sub

    Public Property Enabled As Boolean?
    Public Property EnvironmentOverride As Boolean?
    Public Property Environment As ModelRenderEnvironment

    Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
      ' Xors the base hash with the three values the Equivalents method compares, so equivalent
      ' attributes hash alike under the same comparer.
      Return MyBase.GetHashCode(comparer) Xor
        comparer.GetHashCode(Enabled) Xor
        comparer.GetHashCode(EnvironmentOverride) Xor
        comparer.GetHashCode(Environment)
    End Function

    Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
      ' Both equality paths route to Equivalents and differ only in the comparer they pass.
      Return Equivalents(TryCast(other, Attributes), Kernel.Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
    End Function

    Private Function IEquatable_Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
      Return Equivalents(other, Kernel.Equivalence.EquivalenceComparisons.DefaultEquivalence)
    End Function

    Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean
      ' Base fields are checked first; the first mismatch returns False.
      If Not MyBase.Equivalents(other, comparer) Then Return False

      If Not comparer.Equivalents(Of Boolean)(Me.Enabled, other.Enabled) Then Return False
      If Not comparer.Equivalents(Of Boolean)(Me.EnvironmentOverride, other.EnvironmentOverride) Then Return False

      If Not comparer.Equivalents(Of ModelRenderEnvironment)(Me.Environment, other.Environment) Then Return False

      Return True
    End Function

    Private Overloads Function Kernel_Equivalence_IEquivatable_Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
      Return Me.Equivalents(other, comparer)
    End Function

    Friend Overloads Shared Function From(document As Rhino.RhinoDoc) As Attributes
      If document Is Nothing Then Return Nothing

      ' The settings object is disposed when the Using block ends, so every value is read into the
      ' new attributes inside it.
      Using settings = document.RenderSettings
        Return New Attributes With
        {
          .Enabled = settings.Skylight.Enabled,
          .EnvironmentOverride = settings.RenderEnvironmentOverride(Rhino.Render.RenderSettings.EnvironmentUsage.Skylighting),
          .Environment = If(settings.RenderEnvironment(Rhino.Render.RenderSettings.EnvironmentUsage.Skylighting, Rhino.Render.RenderSettings.EnvironmentPurpose.ForLighting), settings.RenderEnvironment(Rhino.Render.RenderSettings.EnvironmentUsage.Background, Rhino.Render.RenderSettings.EnvironmentPurpose.ForLighting))
        }
      End Using
    End Function

    ''' <summary>
    ''' Only the enabled state carries over from a light.
    ''' </summary>
    Friend Overloads Shared Function From(light As Rhino.Geometry.Light) As Attributes
      Return New Attributes With
      {
        .Enabled = light.IsEnabled
      }
    End Function

    Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Keys and order must match ReadData, or saved values will not read back.
      MyBase.WriteData(writer)
      ModelData.Write(writer, "Enabled", Me.Enabled)
      ModelData.Write(writer, "EnvironmentOverride", Me.EnvironmentOverride)
      ModelData.Write(Of ModelRenderEnvironment)(writer, "Environment", Me.Environment)
      Return True
    End Function
    Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
      MyBase.ReadData(reader)
      ModelData.Read(reader, "Enabled", Me.Enabled)
      ModelData.Read(reader, "EnvironmentOverride", Me.EnvironmentOverride)
      ModelData.Read(Of ModelRenderEnvironment)(reader, "Environment", Me.Environment)
      Return True
    End Function

    Public Overrides Function ToModelData() As ModelData
      ' Wraps these attributes in a new skylight.
      Return New ModelRenderSkylight(Me)
    End Function

  End Class

  Friend Class ModelContentEnabler : Inherits ModelContent.ModelContentEnabler(Of ModelRenderSkylight, Rhino.Render.Skylight)
    Public Overrides ReadOnly Property ContentType As ContentType
      Get
        Return ContentType.None
      End Get
    End Property
    Protected Overrides Function SubId(content As Rhino.Render.Skylight) As Guid
      ' Every Rhino skylight maps to the same default id, since there is one per document.
      Return [Default].Id.Value
    End Function
    Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelRenderSkylight
      ' Any other content id gives Nothing; a match reads the current settings from the
      ' reference's document.
      If reference.ContentId <> [Default].Id Then Return Nothing

      Return CType(ModelRenderSkylight.Attributes.From(reference.Document), ModelRenderSkylight)
    End Function

    Protected Overrides Function SubPushContent(modelContent As ModelRenderSkylight, context As PushContentContext, ByRef externalId As String) As Boolean
      ' Either Add or Modify permits writing the skylight.
      Dim add = context.Permisions.HasFlag(Grasshopper.Rhinoceros.PushContentPermissions.Add)
      Dim replace = context.Permisions.HasFlag(Grasshopper.Rhinoceros.PushContentPermissions.Modify)
      Dim runtimeId = modelContent.RuntimeId(context.Target)

      If context.Permisions.HasFlag(PushContentPermissions.Find) Then
        ' With Find and Modify, content already tied to a different runtime id in the target is
        ' rejected.
        If replace AndAlso runtimeId.HasValue AndAlso runtimeId.Value <> ModelRenderSkylight.Default.Id Then Return False
      End If
      If add OrElse replace Then
        With context.Target.RenderSettings.Skylight
          ' Written only when set and different from the document's value.
          If modelContent.Enabled.HasValue AndAlso modelContent.Enabled <> .Enabled Then .Enabled = modelContent.Enabled.Value
        End With
        ' A second RenderSettings is taken here for the environment changes and disposed when the
        ' Using block ends.
        Using settings = context.Target.RenderSettings
          With settings
            ' The override is written whenever it is specified, true or false.
            If modelContent.EnvironmentOverride.HasValue Then
              .SetRenderEnvironmentOverride(Rhino.Render.RenderSettings.EnvironmentUsage.Skylighting, modelContent.EnvironmentOverride.Value)
            End If
            ' The environment is pushed only when the override is on and an environment exists; if
            ' the push returns Nothing, Guid.Empty is set.
            If modelContent.EnvironmentOverride.GetValueOrDefault Then
              If modelContent.Environment IsNot Nothing Then
                Dim env As ModelRenderEnvironment
                env = ModelRenderEnvironment.PushReference(context, modelContent.Environment)
                .SetRenderEnvironmentId(Rhino.Render.RenderSettings.EnvironmentUsage.Skylighting, If(env?.Id, Guid.Empty))
              End If
            End If
          End With
        End Using
      End If

      ' Reached also when neither Add nor Modify is allowed; nothing is written then, yet the
      ' fixed id and True are returned.
      externalId = [Default].Id.ToString
      Return True
    End Function
  End Class
End Class
End Namespace
