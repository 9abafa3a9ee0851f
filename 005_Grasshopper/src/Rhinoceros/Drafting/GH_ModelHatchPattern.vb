' Wraps a Rhino hatch pattern as Grasshopper model content. The nested Attributes class holds the
' name, notes and hatch lines, and the outer class exposes them, converts to and from Rhino
' HatchPattern, and bakes or pushes into a document. A pattern owned by a document is converted by
' looking up its tracked reference in the model manifest, while a pattern with no document is
' copied through Attributes.From. Pushing runs through the nested ModelContentEnabler: it finds an
' existing pattern by id or name, or adds a uniquely named one, then writes the attributes with
' ToHatchPattern and Modify only when they differ. Shared fields mirror Rhino's default patterns,
' and Solid also serves as the unset value.
Imports Rhino
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Collections

Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Linq
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Drafting

  <TypeName("Model Hatch Pattern")>
  <TypeDescription("Rhino model hatch pattern")>
  Public NotInheritable Class GH_ModelHatchPattern
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

    Public Shadows Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Builds indented detail lines; when Lines is Nothing the fill type is unknown, so neither a
      ''' line count nor "Solid" is listed. For example, three lines give "  Hatch Lines: 3" and an
      ''' empty list gives "  Solid".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim list As New List(Of String)
        If Not String.IsNullOrEmpty(Notes) Then
          list.Add($"Description = {Notes}")
        End If
        If Lines IsNot Nothing AndAlso Lines.Count > 0 Then
          list.Add($"Hatch Lines: {GH_Format.FormatInteger(Lines.Count)}")
        End If
        If Lines IsNot Nothing AndAlso Lines.Count = 0 Then
          list.Add("Solid")
        End If

        ' Blank entries are dropped, each remaining entry gets a two-space indent, and the entries
        ' are joined with newlines.
        Return String.Join(Environment.NewLine,
                           From x In list
                           Where Not String.IsNullOrWhiteSpace(x)
                           Select "  " + x)
      End Function

      ''' <summary>
      ''' Three states matter here: Nothing means unspecified, an empty list means a solid fill, and
      ''' a non-empty list means a line fill; FillType and ToHatchPattern keep the same reading.
      ''' </summary>
      Private _Lines As IReadOnlyList(Of GH_ModelHatchLine)
      Public Property Lines As IReadOnlyList(Of GH_ModelHatchLine)
        Get
          Return _Lines
        End Get
        Set(value As IReadOnlyList(Of GH_ModelHatchLine))
          _Lines = value
        End Set
      End Property

      ''' <summary>
      ''' The structural comparer hashes Lines element by element, so separately built arrays
      ''' holding equal lines hash alike, which keeps the hash consistent with Equals.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
          comparer.GetHashCode(Lines)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' Anything that is not an Attributes becomes Nothing through TryCast and goes to the typed
        ' overload.
        Return Equals(TryCast(other, Attributes))
      End Function

      ''' <summary>
      ''' Lines are compared element by element, so equal line arrays match even when they are
      ''' different array objects; SubPushContent relies on this to skip Modify when nothing
      ''' changed.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(other) AndAlso
               comparer.Equals(Lines, other.Lines)
      End Function

      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelHatchPattern(Me)
      End Function

      ''' <summary>
      ''' A string becomes attributes that carry only a path, and a Nothing name stays Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        If name Is Nothing Then Return Nothing
        Return New Attributes() With
          {
            .Path = CType(name, ModelContentName)
          }
      End Operator

      ''' <summary>
      ''' Takes the name and description from the Rhino pattern and builds a new array of converted
      ''' hatch lines from it.
      ''' </summary>
      Friend Shared Function From(hatchPattern As HatchPattern, Optional document As RhinoDoc = Nothing) As Attributes
        If hatchPattern Is Nothing Then Return Nothing
        Dim attr As New Attributes() With
          {
            .Path = hatchPattern.Name,
            .Notes = hatchPattern.Description
          }
        ' An empty HatchLines collection gives an empty array rather than Nothing, so FillType
        ' reads it as Solid rather than unknown.
        attr.Lines = (From x In hatchPattern.HatchLines Select CType(x, GH_ModelHatchLine)).ToArray
        Return attr
      End Function

      ''' <summary>
      ''' Base fields are written first, and a failure there returns False before "Lines" is
      ''' written.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        Write(writer, "Lines", Lines)
        Return True
      End Function

      ''' <summary>
      ''' Mirrors WriteData: base fields are read first, then the "Lines" key; a failed base read
      ''' returns False.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        Read(reader, "Lines", Lines)
        Return True
      End Function

    End Class

    ''' <summary>
    ''' Returns a clone cast to Attributes rather than the stored instance itself.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Gives a typed view of the base attributes; the DirectCast relies on each constructor here
    ''' passing an Attributes instance.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Shared empty attributes, used by the parameterless and document-id constructors and returned
    ''' as DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public ReadOnly Property Lines As IReadOnlyList(Of GH_ModelHatchLine)
      Get
        Return Attribs.Lines
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when Lines is unknown; otherwise, for example, 0 lines give Solid and 2
    ''' lines give Lines.
    ''' </summary>
    Public ReadOnly Property FillType As HatchPatternFillType?
      Get
        If Attribs.Lines Is Nothing Then Return Nothing
        Return If(Attribs.Lines.Count > 0, HatchPatternFillType.Lines, HatchPatternFillType.Solid)
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(pattern As HatchPattern)
      MyBase.New(Attributes.From(pattern))
    End Sub

    ''' <summary>
    ''' Refers to a pattern in doc by id; the attributes start as the shared defaults.
    ''' </summary>
    Public Sub New(doc As RhinoDoc, id As Guid)
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, id))
    End Sub

    ''' <summary>
    ''' A negative index maps to Unset (the Solid pattern), an in-range index converts the
    ''' document's pattern through the HatchPattern operator, and a missing document or an
    ''' out-of-range index gives Nothing. For example, with 5 patterns, index 5 returns Nothing and
    ''' -1 returns Solid.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As GH_ModelHatchPattern
      If index < 0 Then
        Return GH_ModelHatchPattern.Unset
      Else If document IsNot Nothing AndAlso index < document.HatchPatterns.Count Then
        Return document.HatchPatterns(index)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Built once from Rhino's default pattern through the HatchPattern widening operator below.
    ''' </summary>
    Private Shared ReadOnly _Solid As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Solid, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property [Solid] As GH_ModelHatchPattern
      Get
        Return _Solid
      End Get
    End Property

    Private Shared ReadOnly _Hatch1 As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Hatch1, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Hatch1 As GH_ModelHatchPattern
      Get
        Return _Hatch1
      End Get
    End Property

    Private Shared ReadOnly _Hatch2 As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Hatch2, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Hatch2 As GH_ModelHatchPattern
      Get
        Return _Hatch2
      End Get
    End Property

    Private Shared ReadOnly _Hatch3 As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Hatch3, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Hatch3 As GH_ModelHatchPattern
      Get
        Return _Hatch3
      End Get
    End Property

    Private Shared ReadOnly _Dash As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Dash, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Dash As GH_ModelHatchPattern
      Get
        Return _Dash
      End Get
    End Property

    Private Shared ReadOnly _Grid As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Grid, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Grid As GH_ModelHatchPattern
      Get
        Return _Grid
      End Get
    End Property

    Private Shared ReadOnly _Grid60 As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Grid60, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Grid60 As GH_ModelHatchPattern
      Get
        Return _Grid60
      End Get
    End Property

    Private Shared ReadOnly _Plus As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Plus, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Plus As GH_ModelHatchPattern
      Get
        Return _Plus
      End Get
    End Property

    Private Shared ReadOnly _Squares As GH_ModelHatchPattern = CType(HatchPattern.Defaults.Squares, GH_ModelHatchPattern)
    Friend Shared ReadOnly Property Squares As GH_ModelHatchPattern
      Get
        Return _Squares
      End Get
    End Property

    ''' <summary>
    ''' Shared field initializers run in textual order, so _Solid must already be set at this point;
    ''' declaring this field above _Solid would leave Unset as Nothing. Unset is the same instance
    ''' as Solid.
    ''' </summary>
    Private Shared ReadOnly _Unset As GH_ModelHatchPattern = [Solid]

    Public Shared ReadOnly Property Unset As GH_ModelHatchPattern
      Get
        Return _Unset
      End Get
    End Property

    ''' <summary>
    ''' Nothing in gives Nothing out; otherwise the attributes are wrapped directly.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelHatchPattern
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelHatchPattern(attributes)
    End Operator

    ''' <summary>
    ''' Goes through the string-to-Attributes conversion, so a Nothing name yields Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(name As String) As GH_ModelHatchPattern
      Return CType(CType(name, Attributes), GH_ModelHatchPattern)
    End Operator

    ''' <summary>
    ''' Deleted and reference patterns give Nothing, and a pattern with no document is copied into
    ''' new attributes. A pattern owned by a document must be in the model manifest, otherwise an
    ''' InvalidCastException naming its id is thrown.
    ''' </summary>
    Public Shared Widening Operator CType(pattern As HatchPattern) As GH_ModelHatchPattern
      If pattern Is Nothing Then Return Nothing
      If pattern.IsDeleted Then Return Nothing
      If pattern.IsReference Then Return Nothing
      Dim document As RhinoDoc = ModelComponentExtensions.Document(pattern)
      If document Is Nothing Then
        Return CType(Attributes.From(pattern), GH_ModelHatchPattern)
      End If

      Dim definition As GH_ModelHatchPattern = Nothing
      If Not ModelManifest.TryGetReference(document, pattern.Id, definition) Then
        Throw New InvalidCastException($"{pattern.Id} not found")
      End If
      Return definition
    End Operator

    ''' <summary>
    ''' Writes the attributes onto target, or onto a new HatchPattern when target is Nothing, and
    ''' returns Nothing when the path is default or empty. Nothing Notes leaves the description as
    ''' it was, and Nothing Lines leaves the fill type and lines as they were; an empty Lines sets
    ''' Solid without calling SetHatchLines.
    ''' </summary>
    Friend Function ToHatchPattern(Optional target As HatchPattern = Nothing) As HatchPattern
      Dim attr As Attributes = Me.Attribs
      If attr Is Nothing Then Return Nothing
      If attr.Path.IsDefaultOrEmpty Then Return Nothing
      If target Is Nothing Then target = New HatchPattern

      If Not attr.Path.IsDefault Then
        target.Name = attr.Path
      End If
      If attr.Notes IsNot Nothing Then
        target.Description = attr.Notes
      End If
      If Me.Lines IsNot Nothing Then
        target.FillType = If(Lines.Count > 0, HatchPatternFillType.Lines, HatchPatternFillType.Solid)
        If target.FillType = HatchPatternFillType.Lines Then
          target.SetHatchLines(From x In Me.Lines Select x.ToHatchLine)
        End If
      End If

      Return target
    End Function

    Public Shared Function PreferredCast(source As Object) As GH_ModelHatchPattern
      Return GH_ModelContent.PreferredCast(Of Attributes, GH_ModelHatchPattern)(source)
    End Function

    ''' <summary>
    ''' Invalid content is baked only if the user setting allows it; the result reports whether a
    ''' non-empty id came back from PushContent.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)

      Dim externalId As String = Nothing
      If Me.PushContent(context, externalId) Then
        obj_guid = Guid.Parse(externalId)
      End If

      Return (obj_guid <> Guid.Empty)
    End Function

    ''' <summary>
    ''' Resolves value to a hatch pattern in the target document: Nothing goes through
    ''' UnsetReference with Unset, and anything else goes through Reference. The returned external
    ''' id is parsed as a Guid and looked up by id, so a failed reference or an unparsable id gives
    ''' Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelHatchPattern) As HatchPattern
      Dim externalId As String = Nothing

      If value Is Nothing Then
        If context.UnsetReference([Unset], externalId) Then
          Dim idef_id As Guid
          If Guid.TryParse(externalId, idef_id) Then
            Return context.Target.HatchPatterns.FindId(idef_id)
          End If
        End If

      Else If context.Reference(value, externalId) Then
        Dim idef_id As Guid
        If Guid.TryParse(externalId, idef_id) Then
          Return context.Target.HatchPatterns.FindId(idef_id)
        End If
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' One enabler instance is shared by every GH_ModelHatchPattern.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = New ModelContentEnabler

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelHatchPattern)

      ''' <summary>
      ''' With Find permission, looks up by id when modifying is allowed and an id is present, and
      ''' otherwise by name. Without Find, it always generates a fresh unique name. It then adds the
      ''' pattern if none was found and Add is allowed, and modifies it if the attributes differ.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelHatchPattern, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim CanModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim path As ModelContentName = modelContent.Path
        Dim result As HatchPattern = Nothing
        Dim idx As Integer = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If CanModify AndAlso modelContent.Id.HasValue Then
            ' An empty id cannot be matched, and a deleted match is rejected rather than reused.
            If modelContent.Id.Value = Guid.Empty Then Return False
            result = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.HatchPattern), HatchPattern)
            idx = If(result Is Nothing, -1, result.Index)
            If idx >= 0 AndAlso result.IsDeleted Then Return False
          ElseIf String.IsNullOrWhiteSpace(path) Then
            Return False
          Else
            result = context.Target.HatchPatterns.FindName(path)
            idx = If(result Is Nothing, -1, result.Index)
          End If

        Else
          ' Existing patterns are never reused here: a blank path becomes "Pattern", and a suffix
          ' counted from 1 is added until the name is free. For example, if "Pattern (1)" and
          ' "Pattern (2)" exist, the result is "Pattern (3)", even if plain "Pattern" is unused.
          path = If(path.IsDefaultOrEmpty, "Pattern", path)
          Dim i As Integer = 0
          Dim name As String
          Do
            i += 1
            name = $"{path} ({i})"
          Loop While context.Target.HatchPatterns.FindName(name) IsNot Nothing
          path = name
        End If

        ' A new pattern keeps the content's id when it has one, otherwise it gets a new Guid.
        ' CanModify is then forced to True so the bare new pattern receives the full attributes,
        ' and it is tracked under the context's tracking id.
        If idx < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          Dim content_id As Guid = If(modelContent.Id, Guid.NewGuid)
          Dim def As New HatchPattern() With
            {
              .Id = content_id,
              .Name = path
            }
          idx = context.Target.HatchPatterns.Add(def)
          If idx < 0 Then Return False
          CanModify = True
          result = context.Target.HatchPatterns(idx)
          TrackContent(result, context.TrackingId)
        End If

        If idx >= 0 Then
          ' The existing pattern is converted back to content and compared with the structural
          ' Equals, and equal attributes skip Modify. If ToHatchPattern returns Nothing (empty
          ' path), result is kept as it was, and its name is always reset to path, which may be
          ' the generated unique name.
          If CanModify AndAlso Not modelContent.Attribs.Equals(CType(result, GH_ModelHatchPattern).Attribs) Then
            result = If(modelContent.ToHatchPattern(result), result)
            result.Name = path
            If Not context.Target.HatchPatterns.Modify(result, idx, True) Then
              Return False
            End If
          End If
        End If

        ' externalId stays Nothing when no pattern was found or added, and the return value
        ' mirrors that.
        externalId = If(result Is Nothing, Nothing, result.Id.ToString)
        Return (result IsNot Nothing)
      End Function

    End Class

  End Class

End Namespace
