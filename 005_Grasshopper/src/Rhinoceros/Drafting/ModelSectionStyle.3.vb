' Wraps a Rhino section style as Grasshopper model content whose settings are nullable, where
' Nothing means "not specified". The nested Attributes class holds those values and handles
' equivalence, hashing, text details and GH_IO persistence. The outer class exposes them read-only
' and converts from paths, attributes and document SectionStyle objects. The nested enabler writes
' content into a target document: it finds an existing style by id or name, or adds one built by
' SubPushReference, then rewrites it only when its attributes differ. Hatch patterns are pushed
' before the style so the style can store their index in the target document.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.CompilerServices

Imports GH_IO.Serialization

Imports Rhino

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects
Imports Rhino.FileIO

Namespace Grasshopper.Rhinoceros.Drafting
  <TypeName("Model Section Style")>
  <TypeDescription("Rhino model section style")>
  Public NotInheritable Class ModelSectionStyle : Inherits ModelComponentContent
    Implements IGH_BakeAwareData

    Public NotInheritable Class Attributes : Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Emits one line per attribute that has a value and skips unset ones, so a fully unset
      ''' attribute set yields an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim builder As New List(Of String)

        If Me.BackgroundFillMode IsNot Nothing Then
          builder.Add($"Background Fill Mode = {Me.BackgroundFillMode.ToString}")
        End If

        If Me.BackgroundFillColor IsNot Nothing Then
          builder.Add($"Background Fill Colour = {GH_Format.FormatColour(Me.BackgroundFillColor.Value)}")
        End If

        If Me.IsBoundaryVisible IsNot Nothing Then
          builder.Add($"Show Boundary = {GH_Format.FormatBoolean(Me.IsBoundaryVisible.Value)}")
        End If

        If Me.BoundaryColor IsNot Nothing Then
          builder.Add($"Boundary Colour = {GH_Format.FormatColour(Me.BoundaryColor.Value)}")
        End If

        If Me.BoundaryLinetype IsNot Nothing Then
          builder.Add($"Boundary Linetype = {Me.BoundaryLinetype.ToString}")
        End If

        If Me.BoundaryWidthScale IsNot Nothing Then
          builder.Add($"Boundary Scale = {GH_Format.FormatDouble(Me.BoundaryWidthScale.Value)}")
        End If

        If Me.SectionFillRule IsNot Nothing Then
          builder.Add($"Section Fill Rule = {Me.SectionFillRule.ToString}")
        End If

        If Me.HatchPattern IsNot Nothing Then
          builder.Add($"Hatch Pattern = {Me.HatchPattern.ToDetails}")
        End If

        If Me.HatchScale IsNot Nothing Then
          builder.Add($"Hatch Scale = {GH_Format.FormatDouble(Me.HatchScale.Value)}")
        End If

        If Me.HatchRotation IsNot Nothing Then
          ' HatchRotation is held in radians, so it is shown in degrees followed by the raw value;
          ' for example 1.5708 prints as about 90° (1.5708rad).
          builder.Add($"Hatch Rotation = {GH_Format.FormatDouble(RhinoMath.ToDegrees(Me.HatchRotation.Value))}° ({GH_Format.FormatDouble(Me.HatchRotation.Value)}rad)")
        End If

        If Me.HatchPatternColor IsNot Nothing Then
          builder.Add($"Hatch Pattern Colour = {GH_Format.FormatColour(Me.HatchPatternColor.Value)}")
        End If

        ' Each line is indented by two spaces so the block nests under a parent description, and
        ' lines are joined with Environment.NewLine.
        Return String.Join(Environment.NewLine, builder.Where(Function(x) String.IsNullOrWhiteSpace(x) = False).Select(Function(x) "  " & x))
      End Function

      ''' <summary>
      ''' Every setting below is nullable or a reference type; ToDetails and SubPushReference skip a
      ''' value that is Nothing, and a pushed style then keeps its own default.
      ''' </summary>
      Public Overloads Property BackgroundFillMode As SectionBackgroundFillMode?

      Public Overloads Property BackgroundFillColor As Color?

      Public Overloads Property IsBoundaryVisible As Boolean?

      Public Overloads Property BoundaryColor As Color?

      ''' <summary>
      ''' From stores ByLayer when the style has no linetype; on push, only a LinetypeFromObject
      ''' source writes a linetype and any other source clears it.
      ''' </summary>
      Public Overloads Property BoundaryLinetype As ObjectDraftingLinetype

      Public Overloads Property BoundaryWidthScale As Double?

      Public Overloads Property SectionFillRule As ObjectSectionFillRule?

      ''' <summary>
      ''' Held as model content rather than a table index; From resolves the index through the
      ''' document's hatch pattern table, and SubPushReference pushes the pattern to get an index in
      ''' the target.
      ''' </summary>
      Public Overloads Property HatchPattern As ModelHatchPattern

      Public Overloads Property HatchScale As Double?

      Public Overloads Property HatchRotation As Double?

      Public Overloads Property HatchPatternColor As Color?

      ''' <summary>
      ''' An empty name is accepted outright; any other name must pass the base rule, so section
      ''' style attributes may stay unnamed.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Boolean?) As Boolean
        If value.IsEmpty Then
          Return True
        End If

        Return MyBase.IsValidContentName(value, parent)
      End Function

      ''' <summary>
      ''' Combines the base hash with each setting's hash by XOR, using the same comparer as Equals;
      ''' a setting added to Equivalents should be added here too.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As System.Collections.IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
        comparer.GetHashCode(Me.BackgroundFillMode) Xor
        comparer.GetHashCode(Me.BackgroundFillColor) Xor
        comparer.GetHashCode(Me.IsBoundaryVisible) Xor
        comparer.GetHashCode(Me.BoundaryColor) Xor
        comparer.GetHashCode(Me.BoundaryLinetype) Xor
        comparer.GetHashCode(Me.BoundaryWidthScale) Xor
        comparer.GetHashCode(Me.SectionFillRule) Xor
        comparer.GetHashCode(Me.HatchPattern) Xor
        comparer.GetHashCode(Me.HatchScale) Xor
        comparer.GetHashCode(Me.HatchRotation) Xor
        comparer.GetHashCode(Me.HatchPatternColor)
      End Function

      ''' <summary>
      ''' Plain IEquatable equality uses the default equivalence rules.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' A non-Attributes argument becomes Nothing through TryCast, and the plain comparer is
      ''' adapted into an equivalence comparer.
      ''' </summary>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Me.Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Checks the base attributes first, then each setting in turn, returning False at the first
      ''' mismatch; keep this list in step with GetHashCode, WriteData and ReadData.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.BackgroundFillMode, other.BackgroundFillMode) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.BackgroundFillColor, other.BackgroundFillColor) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.IsBoundaryVisible, other.IsBoundaryVisible) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.BoundaryColor, other.BoundaryColor) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.BoundaryLinetype, other.BoundaryLinetype) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.BoundaryWidthScale, other.BoundaryWidthScale) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.SectionFillRule, other.SectionFillRule) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.HatchPattern, other.HatchPattern) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.HatchScale, other.HatchScale) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.HatchRotation, other.HatchRotation) Then
          Return False
        End If

        If Not comparer.Equivalents(Me.HatchPatternColor, other.HatchPatternColor) Then
          Return False
        End If

        Return True
      End Function

      ''' <summary>
      ''' Explicit IEquivatable implementation that forwards to Equivalents.
      ''' </summary>
      Private Overloads Function IEquatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Wraps these attributes in a new ModelSectionStyle.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelSectionStyle(Me)
      End Function

      ''' <summary>
      ''' A path string becomes attributes with only Path set; Nothing maps to Nothing so chained
      ''' conversions pass it through.
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As Attributes
        If path Is Nothing Then
          Return Nothing
        End If

        Return New Attributes With {.Path = path}
      End Operator

      ''' <summary>
      ''' Copies each setting out of a Rhino SectionStyle; the document is used only to resolve the
      ''' hatch index and defaults to the active Rhino document.
      ''' </summary>
      Friend Shared Function From(sectionStyle As SectionStyle, Optional document As RhinoDoc = Nothing) As Attributes
        If sectionStyle Is Nothing Then
          Return Nothing
        End If

        If document Is Nothing Then
          document = Instances.ActiveRhinoDoc
        End If

        ' A Nothing linetype is stored below as ByLayer rather than left unset.
        Dim linetype = sectionStyle.GetBoundaryLinetype

        Dim sectionAttribs As New Attributes With {
          .Path = ModelContentName.From(sectionStyle),
          .BackgroundFillMode = sectionStyle.BackgroundFillMode,
          .BackgroundFillColor = sectionStyle.BackgroundFillColor,
          .IsBoundaryVisible = sectionStyle.BoundaryVisible,
          .BoundaryColor = sectionStyle.BoundaryColor,
          .BoundaryLinetype = If(linetype Is Nothing, ObjectDraftingLinetype.Value.ByLayer, New ObjectDraftingLinetype.Value(linetype)),
          .BoundaryWidthScale = sectionStyle.BoundaryWidthScale,
          .SectionFillRule = sectionStyle.SectionFillRule,
          .HatchScale = sectionStyle.HatchScale,
          .HatchRotation = sectionStyle.HatchRotationRadians,
          .HatchPatternColor = sectionStyle.HatchPatternColor
        }

        ' A negative hatch index leaves HatchPattern unset; otherwise the pattern is taken from
        ' the document's hatch table and converted on assignment.
        If sectionStyle.HatchIndex >= 0 Then
          sectionAttribs.HatchPattern = document.HatchPatterns(sectionStyle.HatchIndex)
        End If

        Return sectionAttribs
      End Function

      ''' <summary>
      ''' Writes base data first, then each setting under its own key; BoundaryLinetype is written
      ''' as a chunk. ReadData must use the same keys.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then
          Return False
        End If

        Write(writer, "BackgroundFillMode", Me.BackgroundFillMode)
        Write(writer, "BackgroundFillColor", Me.BackgroundFillColor)
        Write(writer, "IsBoundaryVisible", Me.IsBoundaryVisible)
        Write(writer, "BoundaryColor", Me.BoundaryColor)
        WriteChunk(writer, "BoundaryLinetype", Me.BoundaryLinetype)
        Write(writer, "BoundaryWidthScale", Me.BoundaryWidthScale)
        Write(writer, "SectionFillRule", Me.SectionFillRule)
        Write(writer, "HatchPattern", Me.HatchPattern)
        Write(writer, "HatchScale", Me.HatchScale)
        Write(writer, "HatchRotation", Me.HatchRotation)
        Write(writer, "HatchPatternColor", Me.HatchPatternColor)

        Return True
      End Function

      ''' <summary>
      ''' Reads the settings back under the keys used by WriteData; each property is passed ByRef,
      ''' which VB copies back into the property after the call.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then
          Return False
        End If

        Read(reader, "BackgroundFillMode", Me.BackgroundFillMode)
        Read(reader, "BackgroundFillColor", Me.BackgroundFillColor)
        Read(reader, "IsBoundaryVisible", Me.IsBoundaryVisible)
        Read(reader, "BoundaryColor", Me.BoundaryColor)
        ReadChunk(reader, "BoundaryLinetype", Me.BoundaryLinetype)
        Read(reader, "BoundaryWidthScale", Me.BoundaryWidthScale)
        Read(reader, "SectionFillRule", Me.SectionFillRule)
        Read(reader, "HatchPattern", Me.HatchPattern)
        Read(reader, "HatchScale", Me.HatchScale)
        Read(reader, "HatchRotation", Me.HatchRotation)
        Read(reader, "HatchPatternColor", Me.HatchPatternColor)

        Return True
      End Function
    End Class

    ''' <summary>
    ''' Links ModelSectionStyle to Rhino's SectionStyle table and drives adding, finding and
    ''' modifying styles in a target document.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler : Inherits ModelComponentContent.ModelContentEnabler(Of ModelSectionStyle, SectionStyle)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Rhinoceros.ContentType.SectionStyles
        End Get
      End Property

      ''' <summary>
      ''' Builds a new, unattached SectionStyle from only the settings that are set; Name and Id are
      ''' not set here, so callers assign them before adding or modifying.
      ''' </summary>
      Private Shared Function SubPushReference(context As PushContentContext, value As ModelSectionStyle) As SectionStyle
        If value Is Nothing Then
          Return Nothing
        End If

        Dim source = CType(value, ModelSectionStyle)
        If source Is Nothing Then
          Return Nothing
        End If

        Dim proxy As New SectionStyle

        If source.BackgroundFillMode IsNot Nothing Then proxy.BackgroundFillMode = source.BackgroundFillMode.Value
        If source.BackgroundFillColor IsNot Nothing Then proxy.BackgroundFillColor = source.BackgroundFillColor.Value
        If source.IsBoundaryVisible IsNot Nothing Then proxy.BoundaryVisible = source.IsBoundaryVisible.Value
        If source.BoundaryColor IsNot Nothing Then proxy.BoundaryColor = source.BoundaryColor.Value
        If source.BoundaryLinetype IsNot Nothing Then
          ' Any source other than LinetypeFromObject clears the style's linetype; only an object
          ' linetype is converted and stored.
          If source.BoundaryLinetype.Source <> ObjectLinetypeSource.LinetypeFromObject Then
            proxy.SetBoundaryLinetype(Nothing)
          Else
            proxy.SetBoundaryLinetype(source.BoundaryLinetype.Linetype.ToLinetype(Nothing))
          End If
        End If
        If source.BoundaryWidthScale IsNot Nothing Then proxy.BoundaryWidthScale = source.BoundaryWidthScale.Value
        If source.SectionFillRule IsNot Nothing Then proxy.SectionFillRule = source.SectionFillRule.Value
        If source.HatchScale IsNot Nothing Then proxy.HatchScale = source.HatchScale.Value
        If source.HatchRotation IsNot Nothing Then proxy.HatchRotationRadians = source.HatchRotation.Value
        If source.HatchPatternColor IsNot Nothing Then proxy.HatchPatternColor = source.HatchPatternColor.Value

        ' The hatch pattern is pushed into the target first, and the index it receives there
        ' becomes the style's HatchIndex.
        If source.HatchPattern IsNot Nothing Then
          proxy.HatchIndex = ModelHatchPattern.PushReference(
                context,
                CType(source.HatchPattern, ModelHatchPattern)
              ).Index
        End If

        Return proxy
      End Function

      ''' <summary>
      ''' Finds or adds a matching style in the target, rewrites it when its settings differ, writes
      ''' its id as a braced Guid to externalId, and returns whether a style was resolved.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelSectionStyle,
                                                  context As PushContentContext,
                                                  ByRef externalId As String) As Boolean
        ' Set to True after an add so a new style also goes through the comparison step below.
        Dim bModify = context.Permisions.HasFlag(PushContentPermissions.Modify)

        ' The runtime id is used only with Locate permission and when the section style batch is
        ' the default one.
        Dim locateDefault = context.Permisions.HasFlag(PushContentPermissions.Locate) _
          AndAlso context.Batch(Me.ContentType).IsDefault

        Dim sName As ModelContentName = context.Batch(modelContent)
        Dim sId = If(locateDefault, modelContent.RuntimeId(context.Target), Nothing)

        Dim content As SectionStyle = Nothing

        ' With Find permission the style is looked up by runtime id first; an empty Guid fails at
        ' once, and a match with a negative Index is discarded.
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If sId IsNot Nothing Then
            If sId.Value = Guid.Empty Then
              Return False
            End If
            content = TryCast(context.Target.Manifest.FindId(sId.Value, Rhino.DocObjects.ModelComponentType.SectionStyle), SectionStyle)
            If content IsNot Nothing AndAlso content.Index < 0 Then
              content = Nothing
            End If
          End If

          If content Is Nothing Then
            ' Name lookup needs a real name; a default or empty name fails here.
            If sName.IsDefaultOrEmpty Then
              Return False
            End If

            content = TryCast(context.Target.Manifest.FindName(sName, Rhino.DocObjects.ModelComponentType.SectionStyle, Guid.Empty), SectionStyle)
          ElseIf content.IsDeleted AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) = False Then
            Return False
          End If
        Else
          ' Without Find, a fresh unique name is made and a suffix is always added, starting at 1;
          ' for example, if "Wall (1)" exists and "Wall (2)" does not, the name becomes "Wall
          ' (2)".
          sName = If(sName.IsDefaultOrEmpty, CType("Section Style", ModelContentName), sName)
          Dim suffix = 0
          Dim altName As String
          Do
            suffix += 1
            altName = $"{sName} ({suffix})"
          Loop While context.Target.SectionStyles.FindName(altName) IsNot Nothing
          sName = altName
        End If

        ' Adds a new style built from the attributes, using the runtime id if there is one or else
        ' a new Guid; a negative index from Add means failure.
        If content Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          content = SubPushReference(context, modelContent)
          content.Id = If(sId, Guid.NewGuid)
          content.Name = sName

          Dim index = context.Target.SectionStyles.Add(content)
          If index < 0 Then
            Return False
          End If

          bModify = True

          ' Re-read from the table so later steps work on the document's stored instance, which is
          ' then tracked under this push's tracking id.
          content = context.Target.SectionStyles(index)

          TrackContent(content, context.TrackingId)
        End If

        If content IsNot Nothing AndAlso bModify Then
          ' Styles from a linked reference model are not modified; a primary push fails on them,
          ' and any other push accepts them as they are.
          If content.IsReference Then
            If context.Primary Then Return False
          Else
            ' Styles tracked under this push are compared with default equivalence, others with
            ' AlikeEquivalence; the cast to ModelSectionStyle goes through the SectionStyle
            ' conversion operator below.
            Dim comparer As IEquivalenceComparer = If(IsContentTracked(content, context.TrackingId), EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
            If Not comparer.Equivalents(modelContent.Attribs, CType(content, ModelSectionStyle).Attribs) Then
              ' The existing index is kept, a replacement is built from the attributes with the
              ' resolved name, and it is written over that slot and then re-read.
              Dim index = content.Index
              content = SubPushReference(context, modelContent)
              content.Name = sName
              If context.Target.SectionStyles.Modify(content, index, True) = False Then Return False
              content = context.Target.SectionStyles(index)
            End If
          End If
        End If

        ' The id is wrapped in braces so Guid.TryParse in BakeGeometry can read it; with no
        ' content the empty nullable gives "{}".
        externalId = $"{{{If(content Is Nothing, New Guid?, content.Id)}}}"

        Return content IsNot Nothing
      End Function
    End Class

    ''' <summary>
    ''' Shared, fully unset attributes used by the parameterless and id constructors and reported as
    ''' DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Registers the enabler for Rhino's SectionStyle type once, when this class is first
    ''' initialized.
    ''' </summary>
    Protected Friend Shared ReadOnly SharedContentEnabler As Rhinoceros.ModelContentEnabler = Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(SectionStyle), New ModelContentEnabler)

    ''' <summary>
    ''' Returns Attribs.Clone as Attributes; edit that result and build a new ModelSectionStyle from
    ''' it, since the properties below are read-only.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Typed view over the base class's attributes.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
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

    ''' <summary>
    ''' Each read-only property below simply returns the matching setting from Attribs, so Nothing
    ''' means that setting is unspecified.
    ''' </summary>
    Public ReadOnly Property BackgroundFillMode As SectionBackgroundFillMode?
      Get
        Return Attribs.BackgroundFillMode
      End Get
    End Property

    Public ReadOnly Property BackgroundFillColor As Color?
      Get
        Return Attribs.BackgroundFillColor
      End Get
    End Property

    Public ReadOnly Property IsBoundaryVisible As Boolean?
      Get
        Return Attribs.IsBoundaryVisible
      End Get
    End Property

    Public ReadOnly Property BoundaryColor As Color?
      Get
        Return Attribs.BoundaryColor
      End Get
    End Property

    Public ReadOnly Property BoundaryLinetype As ObjectDraftingLinetype
      Get
        Return Attribs.BoundaryLinetype
      End Get
    End Property

    Public ReadOnly Property BoundaryWidthScale As Double?
      Get
        Return Attribs.BoundaryWidthScale
      End Get
    End Property

    Public ReadOnly Property SectionFillRule As ObjectSectionFillRule?
      Get
        Return Attribs.SectionFillRule
      End Get
    End Property

    Public ReadOnly Property HatchPattern As ModelHatchPattern
      Get
        Return Attribs.HatchPattern
      End Get
    End Property

    Public ReadOnly Property HatchScale As Double?
      Get
        Return Attribs.HatchScale
      End Get
    End Property

    Public ReadOnly Property HatchRotation As Double?
      Get
        Return Attribs.HatchRotation
      End Get
    End Property

    Public ReadOnly Property HatchPatternColor As Color?
      Get
        Return Attribs.HatchPatternColor
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Builds the attributes from the given style through Attributes.From.
    ''' </summary>
    Public Sub New(sectionStyle As SectionStyle)
      MyBase.New(Attributes.From(sectionStyle))
    End Sub

    ''' <summary>
    ''' Starts from the shared default attributes and assigns the given id.
    ''' </summary>
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelSectionStyle
      If attributes Is Nothing Then
        Return Nothing
      End If
      Return New ModelSectionStyle(attributes)
    End Operator

    Public Overloads Shared Widening Operator CType(path As String) As ModelSectionStyle
      Return CType(CType(path, Attributes), ModelSectionStyle)
    End Operator

    ''' <summary>
    ''' Deleted or Nothing styles give Nothing; styles from a reference model, or with no document,
    ''' are rebuilt from their values, while styles in a document must resolve through ModelManifest
    ''' or the conversion throws InvalidCastException naming the id.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(sectionStyle As SectionStyle) As ModelSectionStyle
      If sectionStyle Is Nothing Then
        Return Nothing
      End If

      If sectionStyle.IsDeleted Then
        Return Nothing
      End If

      If sectionStyle.ReferenceModelSerialNumber <> 0 Then
        Return Attributes.From(sectionStyle)
      End If

      Dim document = sectionStyle.Document
      If document Is Nothing Then
        Dim sectionAttribs = Attributes.From(sectionStyle)

        ' System components keep their Id as the runtime id, so they can later be found by id.
        If sectionStyle.IsSystemComponent Then
          sectionAttribs.RuntimeId = CType(sectionStyle.Id, ModelContentId)
        End If

        Return CType(sectionAttribs, ModelSectionStyle)
      End If

      Dim Result As ModelSectionStyle = Nothing
      If ModelManifest.TryGetReference(document, sectionStyle.Id, Result) = False Then Throw New InvalidCastException($"{sectionStyle.Id} not found")
      Return Result
    End Operator

    ''' <summary>
    ''' Delegates to the generic ModelContent.Cast with this type's attributes.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelSectionStyle
      Return ModelContent.Cast(Of Attributes, ModelSectionStyle)(source)
    End Function

    ''' <summary>
    ''' Picks the section style that applies to obj by branching on the source value of its section
    ''' style settings.
    ''' </summary>
    Public Shared Function StyleFromModelObject(obj As Model.ModelObject, sectioner As Model.ModelObject) As ModelSectionStyle
      If obj Is Nothing OrElse sectioner Is Nothing Then
        Return Nothing
      End If

      ' A missing SectionStyle makes source Nothing; each comparison below then gives Nothing,
      ' which If treats as False, so the method returns Nothing.
      Dim source = obj.SectionStyle?.Source

      ' Source values 2 and 0 take the style from the object's layer, and value 1 takes the
      ' object's own style.
      If source = 2 OrElse source = 0 Then
        Return obj.Layer?.SectionStyle
      End If

      If source = 1 Then
        Return obj.SectionStyle?.SectionStyle
      End If

      ' Value 3 defers to the sectioner once; the recursive call passes the sectioner as both
      ' arguments, so a sectioner that itself has value 3 returns Nothing instead of looping.
      If source = 3 AndAlso obj IsNot sectioner Then
        Return StyleFromModelObject(sectioner, sectioner)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Invalid content is baked only if the user setting allows it; the style is pushed with a bake
    ''' context, and the braced id returned is parsed and tracked with no tracking id.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, <Runtime.InteropServices.Out()> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then
        Return False
      End If

      Dim context = PushContentContext.Bake.Content(doc, Nothing)
      Dim externalId As String = Nothing
      If (Me.PushContent(context, externalId)) = False Then
        Return False
      End If

      If Guid.TryParse(externalId, obj_guid) Then
        ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      End If

      ' A failed parse leaves obj_guid as Guid.Empty, so the bake then reports False.
      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Compares two Rhino SectionStyle objects field by field, including print colours that
    ''' Attributes does not carry; Nothing on either side gives False, even when both are Nothing.
    ''' </summary>
    Public Shared Function SectionStyleEquals(left As SectionStyle, right As SectionStyle) As Boolean
      If left Is Nothing OrElse right Is Nothing Then
        Return False
      End If

      If left.BackgroundFillColor <> right.BackgroundFillColor Then Return False
      If left.BoundaryColor <> right.BoundaryColor Then Return False
      If left.BoundaryPrintColor <> right.BoundaryPrintColor Then Return False
      If left.BackgroundFillPrintColor <> right.BackgroundFillPrintColor Then Return False
      If left.BackgroundFillMode <> right.BackgroundFillMode Then Return False
      If left.BackgroundFillColor <> right.BackgroundFillColor Then Return False
      If left.BoundaryVisible <> right.BoundaryVisible Then Return False
      If left.BoundaryWidthScale <> right.BoundaryWidthScale Then Return False
      ' Hatch patterns are compared by table index, so the match only makes sense for styles in
      ' the same document.
      If left.HatchIndex <> right.HatchIndex Then Return False
      If left.HatchPatternColor <> right.HatchPatternColor Then Return False
      If left.HatchPatternPrintColor <> right.HatchPatternPrintColor Then Return False
      If left.HatchRotationRadians <> right.HatchRotationRadians Then Return False
      If left.HatchScale <> right.HatchScale Then Return False
      If left.SectionFillRule <> right.SectionFillRule Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Adds only this content's runtime id, and nothing when it is unset.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId IsNot Nothing Then
        references.Add(Attribs.RuntimeId.Value)
      End If
    End Sub

    ''' <summary>
    ''' Resolves a ModelSectionStyle to a style in the target document through context.Reference,
    ''' whose returned string must parse as a Guid; on failure an error is reported on the context
    ''' and Nothing is returned.
    ''' </summary>
    Friend Overloads Shared Function PushReference(context As PushContentContext, value As ModelSectionStyle) As SectionStyle
      Dim uri As String = Nothing

      If value Is Nothing Then
        Return Nothing
      End If

      Dim trackId As Guid
      If context.Reference(value, uri) AndAlso Guid.TryParse(uri, trackId) Then
        Return context.Target.SectionStyles.FindId(trackId)
      End If

      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
  End Class
End Namespace
