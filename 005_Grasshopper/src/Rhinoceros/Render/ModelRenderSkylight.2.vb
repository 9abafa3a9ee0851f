' Exposes a document's render skylight settings as Grasshopper model content. The nested
' Attributes class keeps the enabled flag, the environment override flag and the environment in
' its Properties store, and the outer class only reads them through Attribs. The nested
' ModelContentEnabler moves data in both directions. A pull calls UpdateDefaults on the document's
' render settings, converts that skylight into Attributes and widens the result to a
' ModelRenderSkylight. A push writes the attributes back into that same skylight object. Equality
' and equivalence first ask the base class, then require Properties.Compare to return 0.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
#End Region

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Render Skylight")>
  <TypeDescription("Rhino skylight")>
  Partial Public NotInheritable Class ModelRenderSkylight
    Inherits ModelContent

#Region " Create, Cast, ToString "
    ''' <summary>
    ''' Returns whatever Attribs.Duplicate yields, narrowed to the skylight Attributes type, rather
    ''' than handing out the Attribs instance itself.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Duplicate, Attributes)
    End Function
    ''' <summary>
    ''' Retypes the base attribute storage. The getter narrows MyBase.Attribs and the setter writes
    ''' straight to it, so both views always share one value. The narrowing cast fails if the base
    ''' holds a different Attributes type.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' Each call builds a new Attributes of the nested skylight type with no property set.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        Return New Attributes()
      End Get
    End Property
    Public ReadOnly Property Enabled As Nullable(Of Boolean)
      Get
        Return Attribs.Enabled
      End Get
    End Property
    Public ReadOnly Property EnvironmentOverride As Nullable(Of Boolean)
      Get
        Return Attribs.EnvironmentOverride
      End Get
    End Property
    Public ReadOnly Property Environment As ModelRenderEnvironment
      Get
        Return Attribs.Environment
      End Get
    End Property

    ''' <summary>
    ''' Shared by every skylight instance. The Default setter replaces it, and the getter reads it
    ''' through GH_Upgrade.RenderMisc.ReturnExisting.
    ''' </summary>
    Private Shared g_default As ModelRenderSkylight
    Friend Shared Property [Default]() As ModelRenderSkylight
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_default, True)
      End Get
      Set(ByVal value As ModelRenderSkylight)
        g_default = value
      End Set
    End Property

    ''' <summary>
    ''' Lets any skylight Attributes convert implicitly. This is how SubPullContent turns the
    ''' Attributes returned by Attributes.From into a ModelRenderSkylight.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As ModelRenderSkylight
      Return New ModelRenderSkylight(attributes)
    End Operator

    ''' <summary>
    ''' Only a target type of exactly Attributes succeeds; any other type returns False and leaves
    ''' target untouched. The detour through Object is needed because a generic T cannot be
    ''' converted from Attributes directly.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      If (GetType(T) Is GetType(Attributes)) Then
        target = CType(CType(Attribs.Duplicate(), Object), T)
        Return True
      End If
      Return False
    End Function
    Public Shared Shadows Function Cast(ByVal source As Object) As ModelRenderSkylight
      Return ModelData.Cast(Of ModelRenderSkylight)(source)
    End Function
#End Region

    ''' <summary>
    ''' Adds nothing to the reference set.
    ''' </summary>
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
    End Sub

#Region " ModelContentEnabler "
    ''' <summary>
    ''' One shared enabler instance serves all skylight content.
    ''' </summary>
    Private Shared ReadOnly g_contentEnabler As New ModelContentEnabler()
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return g_contentEnabler
      End Get
    End Property
    Friend Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelRenderSkylight, Rhino.Render.Skylight)

      Public Overrides ReadOnly Property ContentType() As ContentType
        Get
          Return ContentType.RenderSkylight
        End Get
      End Property

      ''' <summary>
      ''' Ignores the skylight argument, so every skylight maps to the same id: the document's
      ''' default render settings id.
      ''' </summary>
      Protected Overrides Function SubId(ByVal content As Rhino.Render.Skylight) As Guid
        Return Rhino.RhinoDoc.DefaultRenderSettingsID
      End Function

      Protected Overrides Function SubPullContent(ByVal reference As ModelContentId) As ModelRenderSkylight
        ' UpdateDefaults is called before Skylight is read, both here and in SubPushContent, so a
        ' pull and a push work on the same settings object.
        Dim settings As Rhino.Render.RenderSettings = reference.Document.RenderSettings.UpdateDefaults()
        Dim skylight As Rhino.Render.Skylight = settings.Skylight

        Return Attributes.From(skylight)
      End Function
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelRenderSkylight, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim document As Rhino.RhinoDoc = context.Document
        Dim settings As Rhino.Render.RenderSettings = document.RenderSettings.UpdateDefaults()
        Dim skylight As Rhino.Render.Skylight = settings.Skylight
        ' The skylight object taken from the document's render settings is handed to ToSkylight,
        ' which puts the attribute values into it.
        modelContent.Attribs.ToSkylight(skylight)

        ' No external id is produced, and the push reports success whenever it reaches this point.
        externalId = String.Empty
        Return True
      End Function
    End Class
#End Region

#Region "Attributes"
    Partial Public NotInheritable Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      Public Overrides Function ToDetails() As String
        ' Builds "Name = value; " pairs and then drops the final two characters. Example: Enabled
        ' True, EnvironmentOverride unset and Environment e give "Enabled = Enabled; Environment =
        ' e".
        Dim b As Text.StringBuilder = New Text.StringBuilder()

        ' Please note do not localize, with the exception of "Enabled" / "Disabled", which are user-facing words.

        If ((Me.Enabled) OrElse (False = Me.Enabled)) Then b.Append($"Enabled = {If(True = Me.Enabled, "Enabled", "Disabled")}; ")
        ' A nullable Boolean used as a condition treats Nothing as False, and False = Nothing is
        ' also Nothing, so the pair is appended only when a value is set. True prints "Enabled"
        ' and False prints "Disabled".
        If ((Me.EnvironmentOverride) OrElse (False = Me.EnvironmentOverride)) Then b.Append($"Environment Override = {If(True = Me.EnvironmentOverride, "Enabled", "Disabled")}; ")
        ' The environment is always written, even when unset; in that case the value part after "=
        ' " is empty.
        If (True) Then b.Append($"Environment = {Me.Environment}; ")

        ' Guards the trim below, so Length never goes negative on an empty builder.
        If (0 = b.Length) Then Return String.Empty
        b.Length -= 2
        Return b.ToString()
      End Function

#Region " Create, Cast, ToString "
      Public Sub New()
      End Sub

      Public Property Enabled As Nullable(Of Boolean)
        Get
          Return Properties.Items.Enabled.Value
        End Get
        Set(ByVal value As Nullable(Of Boolean))
          Properties.Items.Enabled.Value = value
        End Set
      End Property
      Public Property EnvironmentOverride As Nullable(Of Boolean)
        Get
          Return Properties.Items.EnvironmentOverride.Value
        End Get
        Set(ByVal value As Nullable(Of Boolean))
          Properties.Items.EnvironmentOverride.Value = value
        End Set
      End Property
      Public Property Environment As ModelRenderEnvironment
        Get
          Return Properties.Items.Environment.Value
        End Get
        Set(ByVal value As ModelRenderEnvironment)
          Properties.Items.Environment.Value = value
        End Set
      End Property

      ''' <summary>
      ''' An object that is not an Attributes arrives as Nothing through TryCast, and so compares
      ''' unequal.
      ''' </summary>
      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
        Return Equals(TryCast(other, Attributes), comparer)
      End Function
      Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        ' Equality without a comparer forwards Nothing as the comparer argument.
        Return Equals(other, Nothing)
      End Function
      ''' <summary>
      ''' The same reference is equal at once. Otherwise other must be non-null and pass the base
      ''' check, and Properties.Compare must return 0.
      ''' </summary>
      Private Overloads Function Equals(ByVal other As Attributes, ByVal comparer As IEqualityComparer) As Boolean
        If (Not Object.ReferenceEquals(Me, other)) Then
          If (CObj(other) Is Nothing) Then Return False
          If (Not MyBase.Equals(other, comparer)) Then Return False
          Dim result As Boolean
          Dim value As Integer = Properties.Compare(Me, other, comparer, result)
          If (0 <> value) Then Return False
        End If
        Return True
      End Function
      ''' <summary>
      ''' Follows the same steps as Equals but with an equivalence comparer, so base equivalence and
      ''' Properties.Compare decide the result.
      ''' </summary>
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        If (Not Object.ReferenceEquals(Me, other)) Then
          If (CObj(other) Is Nothing) Then Return False
          If (Not MyBase.Equivalents(other, comparer)) Then Return False
          Dim result As Boolean
          Dim value As Integer = Properties.Compare(Me, other, comparer, result)
          If (0 <> value) Then Return False
        End If
        Return True
      End Function

      ''' <summary>
      ''' Reads the skylight from the document's render settings after UpdateDefaults, then
      ''' delegates to the overload that takes a skylight.
      ''' </summary>
      Friend Shared Shadows Function [From](ByVal document As Rhino.RhinoDoc) As Attributes
        Return From(document.RenderSettings.UpdateDefaults().Skylight)
      End Function
      ''' <summary>
      ''' Returns new Attributes with nothing set; the light argument is not read.
      ''' </summary>
      Friend Shared Shadows Function [From](ByVal light As Rhino.Geometry.Light) As Attributes
        Dim result As Attributes = New Attributes()
        Return result
      End Function
#End Region

      ''' <summary>
      ''' Serialization goes entirely through the Properties store, both for writing and for
      ''' reading.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IWriter) As Boolean
        Return Properties.Write(writer)
      End Function
      Protected Overrides Function ReadData(ByVal reader As GH_IReader) As Boolean
        Return Properties.Read(reader)
      End Function

      ''' <summary>
      ''' Wraps these attributes as the content attributes of a new ModelData.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelData() With {
          .ContentAttributes = Me
        }
      End Function
    End Class
#End Region

  End Class
End Namespace
