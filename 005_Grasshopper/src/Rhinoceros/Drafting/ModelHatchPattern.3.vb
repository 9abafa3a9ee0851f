' Wraps a Rhino hatch pattern as Grasshopper model content. The nested Attributes record holds the
' path, notes, user text and hatch lines, and ModelHatchPattern exposes it, converts document
' patterns into it, and rebuilds HatchPattern objects from it. Conversion from a HatchPattern goes
' by value for detached patterns and through ModelManifest for patterns that live in a document.
' Baking and referencing both call PushContent, which ends in the nested ModelContentEnabler. Its
' SubPushContent finds or adds a pattern as the permissions allow, then rewrites it when its
' attributes differ. That enabler is registered for HatchPattern when the shared field at the end
' initializes.
Imports Rhino.DocObjects
Imports System.Collections.Generic
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Rhino model hatch pattern
  ''' </summary>
  <TypeName("Model Hatch Pattern"), TypeDescription("Rhino model hatch pattern")>
  Public NotInheritable Class ModelHatchPattern
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Shared defaults used by the parameterless and id constructors, and also returned by
    ''' DefaultAttributes.
    ''' </summary>
    Private Shared _DefaultAttribs As New Attributes()

    ''' <summary>
    ''' SubPushContent sets Path on the result of this before building a pattern from it.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return Attribs.Clone
    End Function

    ''' <summary>
    ''' Gives the base attributes this class's Attributes type, so members such as Lines can be
    ''' reached.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return MyBase.Attribs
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
    ''' Nothing means the fill type is unknown, while an empty list means a solid fill.
    ''' </summary>
    Public ReadOnly Property Lines As IReadOnlyList(Of ModelHatchLine)
      Get
        Return Attribs.Lines
      End Get
    End Property

    Public ReadOnly Property FillType As HatchPatternFillType?
      Get
        ' Nothing lines gives a Nothing fill type, zero lines gives Solid, and three lines gives
        ' Lines.
        Return If(Attribs.Lines Is Nothing, New HatchPatternFillType?, If(Attribs.Lines.Count > 0, HatchPatternFillType.Lines, HatchPatternFillType.Solid))
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Converts by value through Attributes.From, so unlike the HatchPattern cast it never looks up
    ''' the document manifest.
    ''' </summary>
    Public Sub New(pattern As HatchPattern)
      MyBase.New(Attributes.From(pattern))
    End Sub

    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

    ''' <summary>
    ''' For example, index -1 gives Unset (the solid default), and index 5 in a table of 5 gives
    ''' Nothing. A valid index returns the table entry through the HatchPattern widening cast.
    ''' </summary>
    Friend Shared Function FromIndex(document As Rhino.RhinoDoc, index As Integer) As ModelHatchPattern
      If index < 0 Then
        Return Unset
      Else If document Is Nothing OrElse index >= document.HatchPatterns.Count Then
        Return Nothing
      Else
        Return document.HatchPatterns.Item(index)
      End If
    End Function

    ''' <summary>
    ''' Each built-in default is converted through the HatchPattern widening cast further down.
    ''' </summary>
    Friend Shared ReadOnly Property Solid As ModelHatchPattern = HatchPattern.Defaults.Solid

    Friend Shared ReadOnly Property Hatch1 As ModelHatchPattern = HatchPattern.Defaults.Hatch1

    Friend Shared ReadOnly Property Hatch2 As ModelHatchPattern = HatchPattern.Defaults.Hatch2

    Friend Shared ReadOnly Property Hatch3 As ModelHatchPattern = HatchPattern.Defaults.Hatch3

    Friend Shared ReadOnly Property Dash As ModelHatchPattern = HatchPattern.Defaults.Dash

    Friend Shared ReadOnly Property Grid As ModelHatchPattern = HatchPattern.Defaults.Grid

    Friend Shared ReadOnly Property Grid60 As ModelHatchPattern = HatchPattern.Defaults.Grid60

    Friend Shared ReadOnly Property Plus As ModelHatchPattern = HatchPattern.Defaults.Plus

    Friend Shared ReadOnly Property Squares As ModelHatchPattern = HatchPattern.Defaults.Squares

    ''' <summary>
    ''' Shared initializers run in declaration order, so this must stay below Solid or it would
    ''' capture Nothing.
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelHatchPattern = ModelHatchPattern.Solid

    ''' <summary>
    ''' Implicit cast from attributes to <see cref="ModelHatchPattern"/>
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelHatchPattern
      ' A null input stays null instead of becoming an empty pattern.
      Return If(attributes Is Nothing, Nothing, New ModelHatchPattern(attributes))
    End Operator

    ''' <summary>
    ''' Implicit cast from <see cref="String"/> path to <see cref="ModelHatchPattern"/>
    ''' </summary>
    Public Shared Widening Operator CType(path As String) As ModelHatchPattern
      ' The string becomes an Attributes with only Path set, which is then wrapped.
      Return CType(CType(path, Attributes), ModelHatchPattern)
    End Operator

    ''' <summary>
    ''' Implicit cast from <see cref="HatchPattern"/> to <see cref="ModelHatchPattern"/>
    ''' </summary>
    Public Shared Widening Operator CType(pattern As HatchPattern) As ModelHatchPattern
      ' Null input, deleted patterns and patterns from a reference model (non-zero serial number)
      ' give no content.
      If pattern Is Nothing OrElse pattern.IsDeleted OrElse pattern.ReferenceModelSerialNumber <> 0 Then
        Return Nothing
      Else
        Dim doc As Rhino.RhinoDoc = pattern.Document()
        ' A pattern with no document is copied by value, and system components also keep their id
        ' as RuntimeId so that GetReferences can report it.
        If doc Is Nothing Then
          Dim patternAttributes As Attributes = Attributes.From(pattern)
          If pattern.IsSystemComponent Then
            patternAttributes.RuntimeId = CType(pattern.Id, ModelContentId)
          End If
          Return CType(patternAttributes, ModelHatchPattern)
        Else
          Dim content As ModelHatchPattern = Nothing
          ' A document pattern must resolve through the manifest; a missing id throws instead of
          ' returning Nothing.
          If Not ModelManifest.TryGetReference(doc, pattern.Id, content) Then Throw New InvalidCastException($"{pattern.Id} not found")
          Return If(content Is Nothing, Nothing, content)
        End If
      End If
    End Operator

    ''' <summary>
    ''' Fills the given target, or a new pattern, with only the set fields: the name when Path is
    ''' not default, the description when Notes is not Nothing, then user strings and lines.
    ''' </summary>
    Friend Function ToHatchPattern(Optional target As HatchPattern = Nothing) As HatchPattern
      Dim source As Attributes = Attribs
      ' Without a name or a target there is nothing to add or match, so no pattern is built.
      If source Is Nothing OrElse (target Is Nothing AndAlso source.Path.IsDefaultOrEmpty) Then
        Return Nothing
      Else
        If target Is Nothing Then
          target = New HatchPattern()
        End If

        If Not source.Path.IsDefault Then target.Name = source.Path
        If source.Notes IsNot Nothing Then target.Description = source.Notes
        If Not UserText.IsDefault Then
          target.SetUserStrings(UserText)
        End If

        ' When Lines is Nothing, the target keeps its current fill type and hatch lines.
        If Lines IsNot Nothing Then
          ' OfType drops null entries, so a list holding only Nothing gives Solid. Two real lines
          ' give Lines, and those lines are then converted and set.
          target.FillType = If(Lines.OfType(Of ModelHatchLine)().Any, HatchPatternFillType.Lines, HatchPatternFillType.Solid)
          If target.FillType = HatchPatternFillType.Lines Then target.SetHatchLines(Lines.OfType(Of ModelHatchLine).Select(Function(x) x.ToHatchLine))
        End If

        Return target
      End If
    End Function

    ''' <summary>
    ''' Returns a copy if passed object is HatchPattern or HatchPatternAttributes
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelHatchPattern
      ' Delegates to the generic content cast with this Attributes type.
      Return ModelContent.Cast(Of Attributes, ModelHatchPattern)(source)
    End Function

    ''' <summary>
    ''' Starts at 1 and keeps it for the page view's main viewport. Otherwise it uses the document's
    ''' model-space hatch scale when that is enabled. A detail viewport instead uses the model
    ''' length that one page unit maps to. With no viewport and a scale of 2 enabled, the result is
    ''' 2.
    ''' </summary>
    Friend Function DisplayScale(viewport As Rhino.Display.RhinoViewport) As Double
      Dim result As Double = 1.0
      Dim doc As Rhino.RhinoDoc = viewport?.ParentView?.Document
      ' Falls back to the active document when there is no viewport, or its view has no document.
      If doc Is Nothing Then doc = Instances.ActiveRhinoDoc
      Dim type As Rhino.Display.ViewportType = If(viewport Is Nothing, Rhino.Display.ViewportType.StandardModelingViewport, viewport.ViewportType)

      If type <> Rhino.Display.ViewportType.PageViewMainViewport AndAlso doc IsNot Nothing Then
        result = If(doc.ModelSpaceHatchScalingEnabled, doc.ModelSpaceHatchScale, 1.0)

        If type = Rhino.Display.ViewportType.DetailViewport Then
          Dim detail As Rhino.DocObjects.DetailViewObject = TryCast(doc.Objects.FindId(viewport.Id), Rhino.DocObjects.DetailViewObject)
          Dim length As Double = Double.NaN
          ' When detail is Nothing the comparison yields Nothing, which If treats as False, so the
          ' earlier result stays.
          If detail?.TryGetModelLength(1, length) = True Then
            result = length
          End If
        End If
      End If

      Return result
    End Function

    ''' <summary>
    ''' Invalid content is baked only if the user agrees. Success needs a non-empty Guid from the
    ''' content id.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then
        Return False
      Else
        Dim context As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)
        Dim content As String = Nothing

        If Not Me.PushContent(context, content) Then
          Return False
        Else
          ' SubPushContent reports "{guid}", and TryParse accepts the braces. When no pattern is
          ' found it reports "{}", which fails to parse and leaves obj_guid Empty, so the method
          ' returns False.
          If Guid.TryParse(content, obj_guid) Then
            ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
          End If

          Return (obj_guid <> Guid.Empty)
        End If
      End If
    End Function

    ''' <summary>
    ''' Only a runtime id counts as a reference; patterns without one add nothing to the set.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then
        references.Add(Attribs.RuntimeId.Value)
      End If
    End Sub

    ''' <summary>
    ''' Both branches expect the context to return a Guid string, which is then looked up in the
    ''' target document's pattern table. A null value is pushed as Unset.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelHatchPattern) As HatchPattern
      Dim target As String = Nothing

      If value Is Nothing Then
        Dim id As Guid
        If context.UnsetReference(Unset, target) AndAlso Guid.TryParse(target, id) Then
          Return context.Target.HatchPatterns.FindId(id)
        End If
      Else
        Dim id As Guid
        If context.Reference(value, target) AndAlso Guid.TryParse(target, id) Then
          Return context.Target.HatchPatterns.FindId(id)
        End If
      End If

      ' Reached when either the reference or the Guid parse fails. A null value shows as empty in
      ' the message.
      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return ModelHatchPattern.SharedContentEnabler
      End Get
    End Property

    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      ''' <summary>
      ''' With notes "x" and two lines, this gives "  Description = x" and "  Hatch Lines: 2" on
      ''' separate lines. An empty list adds "  Solid", and Nothing lines add neither.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details = New List(Of String)
        If Not String.IsNullOrEmpty(Notes) Then details.Add($"Description = {Notes}")
        If Lines IsNot Nothing AndAlso Lines.Count > 0 Then
          details.Add($"Hatch Lines: {GH_Format.FormatInteger(Lines.Count)}")
        End If
        If Lines IsNot Nothing AndAlso Lines.Count = 0 Then
          details.Add("Solid")
        End If

        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      Private _Lines As IReadOnlyList(Of ModelHatchLine)
      Public Property Lines As IReadOnlyList(Of ModelHatchLine)
        Get
          Return _Lines
        End Get
        Set(value As IReadOnlyList(Of ModelHatchLine))
          _Lines = value
        End Set
      End Property

      ''' <summary>
      ''' Combines the base hash with the comparer's hash of the line list, so equal lists hash
      ''' alike under the same comparer.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor comparer.GetHashCode(Lines)
      End Function

      ''' <summary>
      ''' Objects that are not Attributes become Nothing through TryCast before the comparison.
      ''' </summary>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Base fields are compared first, then the line lists as whole lists.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equivalents(Of IReadOnlyList(Of ModelHatchLine))(Lines, other.Lines) Then Return False
        Return True
      End Function

      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      Public Overrides Function ToModelData() As ModelData
        Return New ModelHatchPattern(Me)
      End Function

      ''' <summary>
      ''' Implicit cast from <see cref="String"/> path to <see cref="Attributes"/>
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As Attributes
        ' A null path gives Nothing; any other string becomes an Attributes with only Path set.
        Return If(path Is Nothing, Nothing, New Attributes() With {.Path = path})
      End Operator

      ''' <summary>
      ''' Copies the name, description and user text. A pattern without user strings gets
      ''' ModelUserText.Empty.
      ''' </summary>
      Friend Overloads Shared Function From(hatchPattern As HatchPattern, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        If hatchPattern Is Nothing Then
          Return Nothing
        Else

          Dim result = New Attributes() With {
            ._Path = ModelContentName.From(hatchPattern),
            .UserText = If(hatchPattern.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(hatchPattern.GetUserStrings())),
            .Notes = hatchPattern.Description
          }
          ' Always sets a non-null array, so a pattern with no hatch lines reads as Solid through
          ' FillType.
          result.Lines = hatchPattern.HatchLines.Select(Function(x) CType(x, ModelHatchLine)).ToArray()
          Return result
        End If
      End Function

      ''' <summary>
      ''' Lines is written under the key "Lines" after the base data, and ReadData must use the same
      ''' key and order.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        Write(writer, "Lines", Lines)
        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        Read(reader, "Lines", Lines)
        Return True
      End Function
    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelHatchPattern, HatchPattern)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.HatchPatterns
        End Get
      End Property

      ''' <summary>
      ''' Resolves a target pattern by runtime id, then by name, undeleting or adding one as the
      ''' permissions allow. It then rewrites the pattern when its attributes differ. externalId
      ''' receives the braced Guid.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelHatchPattern, context As PushContentContext, ByRef externalId As String) As Boolean

        Dim flagModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim flagLocate As Boolean = context.Permisions.HasFlag(PushContentPermissions.Locate)
        Dim flagFind As Boolean = context.Permisions.HasFlag(PushContentPermissions.Find)
        Dim flagAdd As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)

        ' The runtime id is used only when locating is allowed and the context has no default
        ' batch for hatch patterns.
        Dim flagUseBatch As Boolean = flagLocate AndAlso context.Batch(ContentType).IsDefault
        Dim candidateName As ModelContentName = context.Path(modelContent)
        Dim candidateId As Guid? = If(flagUseBatch, modelContent.RuntimeId(context.Target), Nothing)

        Dim candidate As HatchPattern = Nothing

        If flagFind Then

          If candidateId IsNot Nothing Then
            ' An Empty runtime id cannot be located, so the push fails outright.
            If candidateId.Value = Guid.Empty Then Return False
            candidate = TryCast(context.Target.Manifest.FindId(candidateId.Value, ModelComponentType.HatchPattern), HatchPattern)
            ' A pattern with a negative index is not in the table, so it is treated as not found.
            ' A Nothing candidate compares as Nothing and is kept.
            If candidate?.Index < 0 Then candidate = Nothing
          End If

          ' Falls back to a lookup by name. A default or empty name cannot be matched and fails.
          If candidate Is Nothing Then
            If candidateName.IsDefaultOrEmpty Then Return False
            candidate = context.Target.HatchPatterns.FindName(candidateName)
          Else If candidate.IsDeleted Then
            If Not flagAdd Then
              Return False
            Else
              If Not context.Target.HatchPatterns.Undelete(candidate.Index) Then Return context.Error($"Failed to recover {modelContent.TypeName} : {candidate.Id:B}")
              ' The recovered pattern is filled in by the modify step below.
              flagModify = True
            End If
          End If

        Else 'ignore name collisions
          ' Without Find a numbered name is always made, even when the base name is free. An empty
          ' name becomes "Pattern (1)", or "Pattern (2)" when that is taken.
          candidateName = If(candidateName.IsDefaultOrEmpty, CType("Pattern", ModelContentName), candidateName)
          Dim candidateIndex As Integer = 0
          Dim candidateBase As String = candidateName
          Do
            candidateIndex += 1
            candidateName = $"{candidateBase} ({candidateIndex})"
          Loop While context.Target.HatchPatterns.FindName(candidateName) IsNot Nothing
        End If

        If candidate Is Nothing AndAlso flagAdd Then
          Dim obj As New HatchPattern()

          ' Reuses the runtime id when one was used, so references to it still resolve, and
          ' otherwise makes a new Guid.
          obj.Id = If(candidateId.HasValue, candidateId.GetValueOrDefault, Guid.NewGuid())
          obj.Name = candidateName

          candidate = obj
          Dim index = context.Target.HatchPatterns.Add(candidate)
          If index < 0 Then Return False

          flagModify = True
          ' Re-reads the pattern at the returned index so later steps use the table's instance.
          candidate = context.Target.HatchPatterns(index)
          TrackContent(candidate, context.TrackingId)
        End If

        If candidate IsNot Nothing AndAlso flagModify Then
          If candidate.IsReference Then
            ' Reference patterns are left alone for secondary pushes; a primary push reports an
            ' error.
            If Not context.Primary Then
              'do nothing, content is read-only
            Else
              Return context.Error("Reference content is read-only")
            End If
          Else 'modify current model content
            Dim isTracked = IsContentTracked(candidate, context.TrackingId)
            ' Tracked patterns are compared with DefaultEquivalence, and untracked ones with
            ' AlikeEquivalence.
            Dim patternEquivalenceTest As IEquivalenceComparer = If(isTracked, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
            If Not patternEquivalenceTest.Equivalents(Of Attributes)(modelContent.Attribs, CType(candidate, ModelHatchPattern).Attribs) Then
              Dim index As Integer = candidate.Index
              Dim pushAttributes As Attributes = modelContent.ToAttributes()
              pushAttributes.Path = candidateName
              ' A tracked pattern is rebuilt from scratch. An untracked one is edited in place, so
              ' fields that ToHatchPattern does not set keep their values.
              candidate = New ModelHatchPattern(pushAttributes).ToHatchPattern(If(isTracked, Nothing, candidate)) 'make modelcontent current
              candidate.Name = candidateName
              If Not context.Target.HatchPatterns.Modify(candidate, index, True) Then Return False
              candidate = context.Target.HatchPatterns(index)
            End If
          End If
        End If

        ' Produces "{guid}", or "{}" when no pattern was resolved.
        externalId = $"{{{candidate?.Id}}}"
        Return candidate IsNot Nothing
      End Function

    End Class

    ''' <summary>
    ''' Registers the enabler for the HatchPattern type and keeps it for ContentEnabler to return.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelHatchPattern.ModelContentEnabler)(GetType(HatchPattern), New ModelHatchPattern.ModelContentEnabler())
  End Class
End Namespace
