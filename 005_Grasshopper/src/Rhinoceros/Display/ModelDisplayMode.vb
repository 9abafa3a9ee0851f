' Wraps a Rhino display mode as Grasshopper model content, converting to and from display mode
' descriptions, ids and names, and pushing it into a Rhino document. Conversions first consult a
' table of installed modes captured once at type initialization, then fall back to a live Rhino
' lookup whose result goes through the description operator. Baking and reference resolution both
' go through the content enabler, whose push step finds a mode by id or name or, when allowed,
' adds a copy of the shaded mode. The nested attributes add no fields of their own, so equality
' and serialization defer to the base.
Imports System.ComponentModel
Imports System.Linq
Imports System.Runtime.CompilerServices

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents the data structure to support a Rhino <see cref="Rhino.Display.DisplayModeDescription" />.
  ''' <para>See <see cref="ModelDisplayMode.Attributes"/> for all user specifiable properties.</para>
  ''' </summary>
  <TypeName("Display Mode")>
  <TypeDescription("Rhino display mode")>
  Public NotInheritable Class ModelDisplayMode : Inherits ModelContent : Implements IGH_BakeAwareData

    ''' <summary>
    ''' Returns a clone so callers can edit the copy without altering the attributes this instance
    ''' holds.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Narrows the base attributes to this type; the cast assumes every constructor and setter
    ''' stores a ModelDisplayMode.Attributes.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, ModelDisplayMode.Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As ModelDisplayMode.Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(ByVal displayMode As Rhino.Display.DisplayModeDescription)
      ' Attributes.From keeps only the English name, not the id, so a later push with Find
      ' resolves this mode by name.
      MyBase.New(Attributes.From(displayMode))
    End Sub
    Public Sub New(ByVal id As System.Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

    ''' <summary>
    ''' Shared initializers run in textual order: ByView must exist before Unset copies it, and
    ''' InstalledDisplayModes must exist before Wireframe and Shaded go through the Guid operator,
    ''' which reads that table.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' An empty runtime id marks "By View"; the Guid operator maps Guid.Empty back to this same
    ''' instance through Unset.
    ''' </summary>
    Friend Shared ReadOnly Property ByView As ModelDisplayMode = New Attributes() With {.RuntimeId = Guid.Empty}
    ''' <summary>
    ''' Snapshot of the modes Rhino reports at type initialization, keyed by id, so repeated
    ''' conversions of a known mode return one shared instance; modes added later are found only
    ''' through the live lookups below.
    ''' </summary>
    Private Shared ReadOnly InstalledDisplayModes As IDictionary(Of System.Guid, ModelDisplayMode) = Rhino.Display.DisplayModeDescription.GetDisplayModes().ToDictionary(Function(x) x.Id, Function(v) CType(New Attributes() With {.RuntimeId = v.Id, ._Path = v.EnglishName}, ModelDisplayMode))
    Friend Shared ReadOnly Property Wireframe As ModelDisplayMode = Rhino.Display.DisplayModeDescription.WireframeId
    Friend Shared ReadOnly Property Shaded As ModelDisplayMode = Rhino.Display.DisplayModeDescription.ShadedId
    Public Shared ReadOnly Property Unset As ModelDisplayMode = ByView
    Public Shared Widening Operator CType(ByVal attributes As ModelDisplayMode.Attributes) As ModelDisplayMode
      ' Nothing maps to Nothing rather than to an empty mode.
      Return If(attributes Is Nothing, Nothing, New ModelDisplayMode(attributes))
    End Operator
    Public Shared Widening Operator CType(ByVal mode As Rhino.Display.DisplayModeDescription) As ModelDisplayMode
      If mode Is Nothing Then
        Return Nothing
      Else
        Dim current As ModelDisplayMode = Nothing
        ' A cached installed mode is preferred; otherwise a new instance carries both the id and
        ' the English name.
        If InstalledDisplayModes.TryGetValue(mode.Id, current) Then Return current
        'Implicit create is not recommended as no checks exists to ensure validity of attributes
        Return New Attributes() With {.RuntimeId = mode.Id, .Path = mode.EnglishName}
      End If
    End Operator
    Public Shared Widening Operator CType(ByVal id As System.Guid) As ModelDisplayMode
      ' Guid.Empty is the "By View" marker, so it never reaches the Rhino lookup.
      If id = System.Guid.Empty Then Return Unset
      Dim current As ModelDisplayMode = Nothing
      ' On a cache miss the description returned by GetDisplayMode is converted by the description
      ' operator, and a lookup that finds nothing yields Nothing.
      If InstalledDisplayModes.TryGetValue(id, current) Then Return current
      'Explicit create is not recommended as no checks exists to ensure validity of attributes
      Return Rhino.Display.DisplayModeDescription.GetDisplayMode(id)
    End Operator
    Public Shared Widening Operator CType(ByVal name As String) As ModelDisplayMode
      If name Is Nothing Then Return Nothing 'Important this check is before default
      ' Matches on Name among cached installed modes only; the first match wins.
      Dim current As ModelDisplayMode = InstalledDisplayModes.Values.FirstOrDefault(Function(x) x.Name = name)
      If current IsNot Nothing Then Return current
      ' Falls back to Rhino's name search, converted through the description operator; no match
      ' yields Nothing.
      Return Rhino.Display.DisplayModeDescription.FindByName(name)
    End Operator

    Public Shared Shadows Function Cast(ByVal source As Object) As ModelDisplayMode
      Return ModelContent.Cast(Of ModelDisplayMode.Attributes, ModelDisplayMode)(source)
    End Function

    ''' <summary>
    ''' Baking pushes this mode with a Bake context and reports the resulting display mode id as the
    ''' object id.
    ''' </summary>
    Private Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, <Runtime.InteropServices.Out()> ByRef obj_guid As System.Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      ' An invalid mode is baked only when the user agrees to bake invalid objects.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, Nothing)
      Dim externalId As String = Nothing
      ' obj_guid stays Guid.Empty when the push fails, so the return value below is False in that
      ' case.
      If Me.PushContent(context, externalId) Then obj_guid = Guid.Parse(externalId)
      Return obj_guid <> Guid.Empty
    End Function
    Public Overrides Function TooltipString() As String
      Dim text As String = TypeName
      ' For example, a mode whose DisplayName is "Shaded" gives the type name followed by " :
      ' Shaded"; a blank name leaves just the type name.
      If Not String.IsNullOrWhiteSpace(DisplayName) Then text &= $" : {DisplayName}"
      Return text
    End Function
    Public Overrides Function ToString() As String
      Return DisplayName
    End Function
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
      'Don't add references for standard display modes.
    End Sub

    ''' <summary>
    ''' Resolves a mode to a live Rhino description through the context, logging an error and
    ''' returning Nothing when the reference fails or its id is not a Guid.
    ''' </summary>
    Friend Overloads Shared Function PushReference(ByVal context As PushContentContext, ByVal value As ModelDisplayMode) As Rhino.Display.DisplayModeDescription
      Dim externalId As String = Nothing
      Dim modeId As System.Guid
      If Not context.Reference(value, externalId) OrElse Not System.Guid.TryParse(externalId, modeId) Then
        context.Error($"Failed to reference {value}")
        Return Nothing
      End If
      Return Rhino.Display.DisplayModeDescription.GetDisplayMode(modeId)
    End Function

#Region " Boilerplate "
    ''' <summary>
    ''' Adds nothing to the base attributes, so every equality path below routes to the base
    ''' Equivalents.
    ''' </summary>
    Public NotInheritable Class Attributes : Inherits ModelContent.Attributes : Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      Protected Overrides Function GetHashCode(ByVal comparer As System.Collections.IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer)
      End Function
      ''' <summary>
      ''' A non-matching type becomes Nothing through TryCast before the comparison.
      ''' </summary>
      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As System.Collections.IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), Kernel.Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Private Function IEquatable_Equals(ByVal other As ModelDisplayMode.Attributes) As Boolean Implements IEquatable(Of ModelDisplayMode.Attributes).Equals
        Return Equivalents(other, Kernel.Equivalence.EquivalenceComparisons.DefaultEquivalence)
      End Function
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer)
      End Function

      Private Overloads Function Kernel_Equivalence_IEquivatable_Equivalents(ByVal other As Attributes, ByVal comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function
      Public Overrides Function ToModelData() As ModelData
        Return New ModelDisplayMode(Me)
      End Function

      Public Overrides Function ToString() As String
        ' Attributes that share ByView's id print as "By View" instead of the base text.
        If Id = ModelDisplayMode.ByView.Id Then Return "By View"
        Return MyBase.ToString()
      End Function

      Friend Overloads Shared Function [From](ByVal displayMode As Rhino.Display.DisplayModeDescription) As Attributes
        If displayMode Is Nothing Then Return Nothing
        ' Only the English name is stored; the id is left unset.
        Return New Attributes() With {.Path = displayMode.EnglishName}
      End Function

#Region "Read/Write"
      ''' <summary>
      ''' No extra fields are written; a base failure is passed on.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        Return True
      End Function

      ''' <summary>
      ''' Mirrors WriteData: only base fields are read.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        Return True
      End Function
#End Region

    End Class
#End Region

#Region "Content Behavior"
    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    ''' <summary>
    ''' Registered once per type at initialization, binding DisplayModeDescription to this enabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(Rhino.Display.DisplayModeDescription), New ModelContentEnabler)
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelDisplayMode, Rhino.Display.DisplayModeDescription)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Rhinoceros.ContentType.None
        End Get
      End Property
      Protected Overrides Function SubId(ByVal content As Rhino.Display.DisplayModeDescription) As System.Guid
        Return content.Id
      End Function
      Protected Overrides Function SubPullReference(ByVal content As ModelDisplayMode, ByVal document As Rhino.RhinoDoc) As Boolean
        ' Already-loaded content is not re-synced, and content that is not referenced data skips
        ' the lookup and just reports its loaded flag.
        If content.IsReferencedDataLoaded OrElse Not content.IsReferencedData Then Return content.IsReferencedDataLoaded 'Disable re-sync on reload

        Dim description = Rhino.Display.DisplayModeDescription.GetDisplayMode(content.ReferenceID)
        If description Is Nothing Then Return False

        ' Replaces the attributes wholesale with the live id and English name of the referenced
        ' mode.
        content.Attribs = New Attributes() With {.RuntimeId = description.Id, ._Path = description.EnglishName}
        Return content.IsReferencedDataLoaded
      End Function
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelDisplayMode, ByVal context As PushContentContext, <Runtime.InteropServices.Out()> ByRef externalId As String) As Boolean
        Dim allowModify = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim path = modelContent.Path

        Dim description As Rhino.Display.DisplayModeDescription = Nothing
        ' With Find, the id is tried first and the name only when the id is absent or unknown.
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If modelContent.Id IsNot Nothing Then
            ' The "By View" id cannot be pushed.
            If modelContent.Id = Guid.Empty Then Return False
            description = Rhino.Display.DisplayModeDescription.GetDisplayMode(CType(modelContent.Id, Guid))
          End If
          If description Is Nothing Then
            If path.IsDefaultOrEmpty Then Return False
            description = Rhino.Display.DisplayModeDescription.FindByName(path)
          End If
        Else
          ' Without Find, a unique name is built by appending a counter: for path "Mode" with
          ' "Mode (1)" already present, the loop tries "Mode (1)" then settles on "Mode (2)".
          path = If(path.IsDefaultOrEmpty, "Mode", path)
          Dim i As Integer = 0, name As String
          Do
            i += 1
            name = $"{path} ({i})"
          Loop While Rhino.Display.DisplayModeDescription.FindByName(name) IsNot Nothing
          path = name
        End If

        If description Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' New modes are copies of the shaded mode under the chosen name; in the Find branch that
          ' name is the unmodified path.
          Dim modeId = Rhino.Display.DisplayModeDescription.CopyDisplayMode(Rhino.Display.DisplayModeDescription.ShadedId, path)
          If modeId = Guid.Empty Then Return False
          allowModify = True
          description = Rhino.Display.DisplayModeDescription.GetDisplayMode(modeId)
        End If

        If description IsNot Nothing Then
        End If

        ' The id is written in braces, a form Guid.Parse and Guid.TryParse accept; when nothing
        ' was found the string is left without an id and False is returned.
        externalId = $"{{{description?.Id}}}"
        Return description IsNot Nothing
      End Function
    End Class
#End Region
  End Class
End Namespace
