' Wraps a Rhino hatch pattern as Grasshopper model content, keeping its name, notes, user text,
' hatch lines, unit system and scaling style in a nested Attributes record. ModelHatchPattern
' reads those values, converts to and from Rhino HatchPattern objects, draws a preview swatch and
' bakes itself. A HatchPattern that belongs to a document is resolved through the document
' manifest, while a detached one is copied into new Attributes. Writing into a document goes
' through the nested ModelContentEnabler, which the shared constructor registers once: it finds,
' adds, undeletes or modifies the target pattern as the context permissions allow, and uses
' ToHatchPattern to write the values.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.UI

Namespace Grasshopper.Rhinoceros.Drafting

  <TypeName("Model Hatch Pattern")>
  <TypeDescription("Rhino model hatch pattern")>
  Public NotInheritable Class ModelHatchPattern : Inherits ModelComponentContent : Implements IGH_BakeAwareData

#Region "Data"
    ''' <summary>
    ''' Registers one enabler instance for the Rhino HatchPattern type and keeps it in
    ''' SharedContentEnabler, which every instance returns from ContentEnabler.
    ''' </summary>
    Shared Sub New()
      SharedContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(HatchPattern), New ModelContentEnabler)
    End Sub

    ''' <summary>
    ''' Returns a clone, so a caller such as SubPushContent can overwrite the path on the copy
    ''' without changing this instance's attributes.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Narrows the base attributes to this pattern's Attributes type; the getter casts and the
    ''' setter stores back into the base.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' The shared empty Attributes serve as the defaults and are also handed to the parameterless
    ''' and Guid constructors.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    Private Shared ReadOnly _DefaultAttribs As New Attributes()

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Uses the base name when one is set; otherwise the None pattern shows "(None)" and every
    ''' other unnamed pattern gets an empty name.
    ''' </summary>
    Public Overrides ReadOnly Property Name As ModelContentName
      Get
        Dim path = MyBase.Name
        If Not path.IsDefault Then
          Return path
        ElseIf IsNone Then
          Return "(None)"
        Else
          Return ModelContentName.Empty
        End If
      End Get
    End Property

    ''' <summary>
    ''' A cheap reference check against None's attributes comes first, then a full Equals against
    ''' None.
    ''' </summary>
    Friend ReadOnly Property IsNone As Boolean
      Get
        Return Attribs Is None.Attribs OrElse Equals(None)
      End Get
    End Property

    ''' <summary>
    ''' Three states: Nothing when Lines is unknown, Lines when at least one line exists, Solid for
    ''' an empty list. For example, Hollow has one line and reports Lines, while None has no list
    ''' and reports Nothing.
    ''' </summary>
    Public ReadOnly Property FillType As HatchPatternFillType?
      Get
        If Attribs.Lines Is Nothing Then
          Return Nothing
        Else
          Return If(Attribs.Lines.Count > 0, HatchPatternFillType.Lines, HatchPatternFillType.Solid)
        End If
      End Get
    End Property

    Public ReadOnly Property Lines As IReadOnlyList(Of ModelHatchLine)
      Get
        Return Attribs.Lines
      End Get
    End Property

    Public ReadOnly Property Units As ModelUnitSystem.Value?
      Get
        Return Attribs.Units
      End Get
    End Property
    Friend ReadOnly Property ScalingStyle As DisplayScalingStyle?
      Get
        Return Attribs.ScalingStyle
      End Get
    End Property

#End Region

#Region "Construction"

    Public Sub New(pattern As Rhino.DocObjects.HatchPattern)
      MyBase.New(Attributes.From(pattern))
    End Sub
    ''' <summary>
    ''' Carries only an identity; every content value stays at the shared defaults.
    ''' </summary>
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

#Region "Utility"

    ''' <summary>
    ''' A negative index gives Unset, which is Solid. An index inside the table converts that table
    ''' item through the HatchPattern widening operator. A missing document or an index at or past
    ''' Count gives Nothing; with three patterns, index 5 returns Nothing.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelHatchPattern
      If index < 0 Then
        Return Unset
      ElseIf document IsNot Nothing AndAlso index < document.HatchPatterns.Count Then
        Return document.HatchPatterns.Item(index)
      Else
        Return Nothing
      End If
    End Function

#End Region

#Region "Static"

    Friend Shared ReadOnly Property None As ModelHatchPattern
      Get
        Return _None
      End Get
    End Property
    ''' <summary>
    ''' Empty attributes with no path and no Lines, so FillType is Nothing and IsNone matches this
    ''' instance by reference.
    ''' </summary>
    Private Shared ReadOnly _None As ModelHatchPattern = New Attributes

    Friend Shared ReadOnly Property Hollow As ModelHatchPattern
      Get
        Return _Hollow
      End Get
    End Property
    ''' <summary>
    ''' Named "Hollow", with one hatch line whose only segment value is -1, so it counts as a Lines
    ''' fill and not as Solid.
    ''' </summary>
    Private Shared ReadOnly _Hollow As ModelHatchPattern = New Attributes() With {._Path = "Hollow", .Lines = {New ModelHatchLine.Attributes With {.Segments = {-1}}}}

    Friend Shared ReadOnly Property Solid As ModelHatchPattern
      Get
        Return _Solid
      End Get
    End Property
    ''' <summary>
    ''' Built from Rhino's default patterns through the HatchPattern widening operator; when a
    ''' pattern has no document, that operator copies it into fresh Attributes.
    ''' </summary>
    Private Shared ReadOnly _Solid As ModelHatchPattern = HatchPattern.Defaults.Solid

    Friend Shared ReadOnly Property Hatch1 As ModelHatchPattern
      Get
        Return _Hatch1
      End Get
    End Property
    Private Shared ReadOnly _Hatch1 As ModelHatchPattern = HatchPattern.Defaults.Hatch1

    Friend Shared ReadOnly Property Hatch2 As ModelHatchPattern
      Get
        Return _Hatch2
      End Get
    End Property
    Private Shared ReadOnly _Hatch2 As ModelHatchPattern = HatchPattern.Defaults.Hatch2

    Friend Shared ReadOnly Property Hatch3 As ModelHatchPattern
      Get
        Return _Hatch3
      End Get
    End Property
    Private Shared ReadOnly _Hatch3 As ModelHatchPattern = HatchPattern.Defaults.Hatch3

    Friend Shared ReadOnly Property Dash As ModelHatchPattern
      Get
        Return _Dash
      End Get
    End Property
    Private Shared ReadOnly _Dash As ModelHatchPattern = HatchPattern.Defaults.Dash

    Friend Shared ReadOnly Property Grid As ModelHatchPattern
      Get
        Return _Grid
      End Get
    End Property
    Private Shared ReadOnly _Grid As ModelHatchPattern = HatchPattern.Defaults.Grid

    Friend Shared ReadOnly Property Grid60 As ModelHatchPattern
      Get
        Return _Grid60
      End Get
    End Property
    Private Shared ReadOnly _Grid60 As ModelHatchPattern = HatchPattern.Defaults.Grid60

    Friend Shared ReadOnly Property Plus As ModelHatchPattern
      Get
        Return _Plus
      End Get
    End Property
    Private Shared ReadOnly _Plus As ModelHatchPattern = HatchPattern.Defaults.Plus

    Friend Shared ReadOnly Property Squares As ModelHatchPattern
      Get
        Return _Squares
      End Get
    End Property
    Private Shared ReadOnly _Squares As ModelHatchPattern = HatchPattern.Defaults.Squares

    Public Shared ReadOnly Property Unset As ModelHatchPattern
      Get
        Return _Unset
      End Get
    End Property
    ''' <summary>
    ''' Shared field initializers run in textual order, so _Solid is already assigned when Unset
    ''' copies it.
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelHatchPattern = Solid

#End Region

#Region "Cast"

    ''' <summary>
    ''' A null Attributes gives Nothing instead of wrapping an empty value.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelHatchPattern
      If attributes Is Nothing Then Return Nothing
      Return New ModelHatchPattern(attributes)
    End Operator

    ''' <summary>
    ''' Goes through the Attributes string operator, so a null string gives Nothing at both steps.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(path As String) As ModelHatchPattern
      Return CType(CType(path, Attributes), ModelHatchPattern)
    End Operator

    ''' <summary>
    ''' Deleted patterns and patterns from a reference model (serial number above zero) give
    ''' Nothing. A detached pattern is copied into new Attributes. A document pattern must already
    ''' be listed in the manifest, otherwise the cast throws InvalidCastException.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(pattern As HatchPattern) As ModelHatchPattern
      If pattern Is Nothing Then Return Nothing
      If pattern.IsDeleted Then Return Nothing
      If pattern.ReferenceModelSerialNumber > 0 Then Return Nothing
      Dim document = pattern.Document
      If document Is Nothing Then
        Dim patternAttributes = Attributes.From(pattern)
        ' System components keep their Rhino Id as the runtime id, so they can be found again
        ' later.
        If pattern.IsSystemComponent Then patternAttributes.RuntimeId = CType(pattern.Id, ModelContentId)
        Return patternAttributes
      End If

      Dim reference As ModelHatchPattern = Nothing
      If Not ModelManifest.TryGetReference(Of ModelHatchPattern)(document, pattern.Id, reference) Then
        Throw New InvalidCastException($"{pattern.Id} not found")
      End If
      Return reference
    End Operator

    ''' <summary>
    ''' Writes only the values that are set, so when an existing target is passed, its name,
    ''' description, units or lines stay as they were wherever this instance leaves a value unset.
    ''' </summary>
    Friend Function ToHatchPattern(
      Optional target As HatchPattern = Nothing,
      Optional doc As RhinoDoc = Nothing) As HatchPattern
      If Attribs Is Nothing Then Return Nothing
      ' With no target and no path, nothing can be named, so no HatchPattern is produced.
      If target Is Nothing AndAlso Attribs.Path.IsDefaultOrEmpty Then Return Nothing
      If target Is Nothing Then target = New HatchPattern
      If Not Attribs.Path.IsDefault Then
        target.Name = CStr(Attribs.Path)
      End If
      If Attribs.Notes IsNot Nothing Then
        target.Description = Attribs.Notes
      End If
      If Not UserText.IsDefault Then
        target.SetUserStrings(UserText)
      End If


      ' Stays 1 unless ToDraftingUnitSystem changes it while picking the pattern unit system; the
      ' hatch lines are then scaled by it so their lengths match the unit system written to the
      ' target.
      Dim distanceFactor As Double = 1
      If Units.HasValue Then target.PatternUnitSystem = Units.Value.ToDraftingUnitSystem(distanceFactor)
      If ScalingStyle.HasValue Then
        target.AlwaysModelDistances = (ScalingStyle.Value = DisplayScalingStyle.Model)
        ' With no explicit units, the unit system is taken from the model space or page space of
        ' the runtime id's document, falling back to doc, depending on the scaling style.
        If Not Units.HasValue AndAlso doc IsNot Nothing Then
          Dim space = If(ScalingStyle.Value = DisplayScalingStyle.Model, ActiveSpace.ModelSpace, ActiveSpace.PageSpace)
          Dim value = CType(New ModelUnitSystem(space, If(Attribs.RuntimeId?.Document, doc)), ModelUnitSystem.Value)
          target.PatternUnitSystem = value.ToDraftingUnitSystem(distanceFactor)
        End If
      End If

      If Lines IsNot Nothing Then
        ' OfType drops null entries, so a list of only nulls, or an empty list, becomes Solid;
        ' when Lines is Nothing the target's fill type is left alone.
        target.FillType = If(Lines.OfType(Of ModelHatchLine).Any, HatchPatternFillType.Lines, HatchPatternFillType.Solid)
        If target.FillType = HatchPatternFillType.Lines Then target.SetHatchLines(Lines.OfType(Of ModelHatchLine).[Select](Function(x) ScaleHatchLine(x.ToHatchLine, distanceFactor)))
      End If
      Return target
    End Function

    ''' <summary>
    ''' Changes the given line in place: base point, offset and every dash length are multiplied by
    ''' factor. With factor 2, a dash of 0.5 becomes 1.0; a factor of 1 returns the line unchanged.
    ''' </summary>
    Private Shared Function ScaleHatchLine(hatchLine As HatchLine, factor As Double) As HatchLine
      If factor = 1 Then Return hatchLine
      hatchLine.BasePoint *= factor
      hatchLine.Offset *= factor
      hatchLine.SetDashes(hatchLine.GetDashes.[Select](Function(x) x * factor))
      Return hatchLine
    End Function

    Public Overloads Shared Function Cast(source As Object) As ModelHatchPattern
      Return ModelContent.Cast(Of Attributes, ModelHatchPattern)(source)
    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Gives the factor used to draw this pattern in a viewport. A null viewport falls back to the
    ''' active document and a standard modeling viewport.
    ''' </summary>
    Friend Function DisplayScale(
      viewport As RhinoViewport) As [Double]
      Dim scale As Double = 1
      Dim document = If(viewport?.ParentView?.Document, Instances.ActiveRhinoDoc)
      Dim viewType = If(viewport?.ViewportType, ViewportType.StandardModelingViewport)

      If viewType <> ViewportType.PageViewMainViewport Then
        ' Page-scaled patterns outside the main page view take the document's model-space hatch
        ' scale when that setting is enabled; an unset ScalingStyle uses the enum's default value.
        Select Case ScalingStyle.GetValueOrDefault
          Case DisplayScalingStyle.Page
            If document IsNot Nothing AndAlso document.ModelSpaceHatchScalingEnabled Then
              scale = document.ModelSpaceHatchScale
              If viewType = ViewportType.DetailViewport Then
                Dim detail = TryCast(document.Objects.FindId(viewport.Id), DetailViewObject)
                Dim value As Double = Double.NaN
                ' In a detail, the model length of one page unit replaces the hatch scale; if the
                ' detail is not found or the lookup fails, the hatch scale stays.
                If detail?.TryGetModelLength(1, value) Then scale = value
              End If
            End If
        End Select
      End If

      If Units.HasValue AndAlso Units.Value <> ModelUnitSystem.Value.None Then
        ' Page views and details measure in page units, other viewports in model units. For
        ' example, a pattern in millimetres (0.001 m per unit) shown in a model in metres gets a
        ' factor of 0.001.
        Dim space = If(viewType = ViewportType.PageViewMainViewport Or viewType = ViewportType.DetailViewport, ActiveSpace.PageSpace, ActiveSpace.ModelSpace)
        Dim unitSystem = New ModelUnitSystem(space, document)
        scale *= Units.Value.MetersPerUnit / unitSystem.MetersPerUnit
      End If

      Return scale
    End Function

    ''' <summary>
    ''' Asks the user before baking invalid data, pushes through a bake context, and reports success
    ''' only for a non-empty Guid; None pushes as an empty Guid, so baking None returns False.
    ''' </summary>
    Private Shadows Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, Nothing)
      Dim result As String = Nothing
      If Not Me.PushContent(context, result) Then Return False
      If Guid.TryParse(result, obj_guid) Then ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      Return obj_guid <> Guid.Empty
    End Function

    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub

    ''' <summary>
    ''' Maps a pattern to the matching object in the target document. Nothing uses the context's
    ''' reference for Unset; None gives Nothing without an error; any other failed lookup records an
    ''' error and gives Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelHatchPattern) As HatchPattern
      Dim ID As String = Nothing
      If value Is Nothing Then
        Dim reference As Guid
        If context.UnsetReference(Unset, ID) AndAlso Guid.TryParse(ID, reference) Then Return context.Target.HatchPatterns.FindId(reference)
      ElseIf value.IsNone Then
        Return Nothing
      Else
        Dim reference As Guid
        If context.Reference(value, ID) AndAlso Guid.TryParse(ID, reference) Then Return context.Target.HatchPatterns.FindId(reference)
      End If
      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

    ''' <summary>
    ''' Draws a white swatch and strokes a half-pixel line scaled by DPI; at 144 DPI the pen is 0.75
    ''' wide. A solid pattern, or one with unknown lines, is filled black.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
      If Not IsValid Then Return False

      Dim background = Color.White
      Dim foreground = Color.Black
      Dim width = graphics.DpiX / 96.0F * 0.5F
      Dim bounds = area

      Using brush As New SolidBrush(Color.FromArgb(alpha, background))
        graphics.FillRectangle(brush, bounds)
      End Using

      Using pen As New Pen(Color.FromArgb(alpha, foreground), width) With {.StartCap = LineCap.Round, .EndCap = LineCap.Round}
        If Lines Is Nothing OrElse Lines.Count = 0 Then
          Using brush As New SolidBrush(Color.FromArgb(alpha, foreground))
            graphics.FillRectangle(brush, bounds)
          End Using
        Else
          ' Passing a fresh target makes ToHatchPattern produce a pattern even when there is no
          ' path; with no target, an unnamed pattern would give Nothing.
          Using pattern = ToHatchPattern(New HatchPattern)
            Dim transform = graphics.Transform
            Try
              ' Moves the origin to the bottom-left corner and flips Y, so the preview's y-up
              ' coordinates land inside the swatch.
              graphics.TranslateTransform(bounds.X, bounds.Bottom)
              graphics.ScaleTransform(1, -1)
              For Each line In pattern.CreatePreviewGeometry(CInt(bounds.Width), CInt(bounds.Height), 0)
                Dim startPoint = New PointF(CSng(line.From.X), CSng(line.From.Y))
                Dim endPoint = New PointF(CSng(line.To.X), CSng(line.To.Y))
                graphics.DrawLine(pen, startPoint, endPoint)
              Next
            Finally
              ' Restored in Finally, so the caller's transform survives even if drawing the
              ' preview throws.
              graphics.Transform = transform
            End Try
          End Using
        End If
      End Using

      Return True
    End Function

#End Region

#Region "Content"

    Private Shared ReadOnly SharedContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler : Inherits ModelComponentContent.ModelContentEnabler(Of ModelHatchPattern, HatchPattern)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.HatchPatterns
        End Get
      End Property

      ''' <summary>
      ''' Resolves the document pattern in a fixed order (by runtime id, then by name, or as a new
      ''' unique name), adds it if allowed, then writes the attributes when it is new, recovered or
      ''' modify is allowed, and returns its Id in braces.
      ''' </summary>
      Protected Overrides Function SubPushContent(
        modelContent As ModelHatchPattern,
        context As PushContentContext,
        ByRef externalId As String) As Boolean
        ' None succeeds with an empty Guid and leaves the document unchanged.
        If modelContent.IsNone Then
          externalId = $"{{{Guid.Empty}}}"
          Return True
        End If

        Dim modified = context.Permisions.HasFlag(PushContentPermissions.Modify)
        ' The runtime id is used only when locating is allowed and the batch for this content type
        ' is the default one.
        Dim identify = If(context.Permisions.HasFlag(PushContentPermissions.Locate), context.Batch(Me.ContentType).IsDefault, False)
        Dim path = context.Path(modelContent)
        Dim reference As Guid? = If(identify, modelContent.RuntimeId(context.Target), Nothing)
        Dim content As HatchPattern = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If reference.HasValue Then
            If reference.Value = Guid.Empty Then Return False
            content = TryCast(context.Target.Manifest.FindId(reference.Value, ModelComponentType.HatchPattern), HatchPattern)
            ' A pattern with a negative index is not in the table, so it is dropped and the name
            ' lookup is tried.
            If content?.Index < 0 Then content = Nothing
          End If

          If content Is Nothing Then
            If path.IsDefaultOrEmpty Then Return False
            content = context.Target.HatchPatterns.FindName(CStr(path))
          ElseIf content.IsDeleted Then
            If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
            If Not context.Target.HatchPatterns.Undelete(content.Index) Then Return context.Error($"Failed to recover {modelContent.TypeName} : {content.Id:B}")
            ' The recovered pattern is filled in by the modify step below.
            modified = True
          End If
        Else
          ' Without Find, a new unique name is always made, and the counter starts at 1 even if
          ' the bare name is free. For example, "Brick" with "Brick (1)" taken becomes "Brick
          ' (2)"; an unnamed pattern becomes "Pattern (1)".
          path = If(path.IsDefaultOrEmpty, CType("Pattern", ModelContentName), path)
          Dim counter = 0
          Dim name As String = Nothing
          Do
            counter += 1
            name = $"{path} ({counter})"
          Loop While context.Target.HatchPatterns.FindName(name) IsNot Nothing
          path = name
        End If

        If content Is Nothing Then
          If context.Permisions.HasFlag(PushContentPermissions.Add) Then
            Dim index As Integer = -1
            ' Keeps the located runtime id when there is one, so the new pattern takes the
            ' identity being pushed; it is then marked modified so its values get written.
            content = New HatchPattern With {.Id = If(reference.HasValue, reference.Value, Guid.NewGuid), .Name = CStr(path)}
            index = context.Target.HatchPatterns.Add(content)
            If index < 0 Then Return False
            modified = True
            ' Read back from the table so the following steps work on the pattern stored at that
            ' index.
            content = context.Target.HatchPatterns.Item(index)
            TrackContent(content, context.TrackingId)
          End If
        End If

        If content IsNot Nothing AndAlso modified Then
          ' Reference-model patterns are read-only; a primary push reports an error, while other
          ' pushes leave them unchanged.
          If content.IsReference Then
            If context.Primary Then Return context.Error("Reference content is read-only")
          Else
            ' Patterns tracked under this tracking id are rebuilt from scratch and compared
            ' strictly; other patterns are compared loosely and overwritten in place, keeping any
            ' values this content leaves unset.
            Dim reset = IsContentTracked(content, context.TrackingId)
            Dim comparer = If(reset, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
            ' The cast goes through the HatchPattern widening operator, so the document pattern is
            ' read back through the manifest before the two are compared.
            If Not comparer.Equivalents(modelContent.Attribs, CType(content, ModelHatchPattern).Attribs) Then
              Dim index = content.Index
              Dim pushAttributes = modelContent.ToAttributes()
              pushAttributes._Path = path
              ' ToHatchPattern writes the attribute path, here the resolved, possibly unique, name.
              content = New ModelHatchPattern(pushAttributes).ToHatchPattern(If(reset, Nothing, content))
              If Not context.Target.HatchPatterns.Modify(content, index, True) Then Return False
              content = context.Target.HatchPatterns.Item(index)
            End If
          End If
        End If

        ' When nothing was found or added, the id is written as empty braces and the push returns
        ' False.
        externalId = $"{{{content?.Id}}}"

        Return content IsNot Nothing
      End Function

    End Class

#End Region

#Region "Attributes"

    Public NotInheritable Class Attributes : Inherits ModelComponentContent.Attributes : Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

#Region "Methods"

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Lists the description and then either the hatch line count or "Solid", each indented by
      ''' two spaces and joined by new lines; when Lines is Nothing, neither line entry appears.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim list = New List(Of String)
        If Not [String].IsNullOrEmpty(Notes) Then list.Add($"Description = {Notes}")
        If Lines IsNot Nothing AndAlso Lines.Count > 0 Then list.Add($"Hatch Lines: {GH_Format.FormatInteger(Lines.Count)}")
        If Lines IsNot Nothing AndAlso Lines.Count = 0 Then list.Add("Solid")
        Return String.Join(Environment.NewLine, list.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      Public Shared Widening Operator CType(path As String) As Attributes
        If path Is Nothing Then Return Nothing
        Return New Attributes With {.Path = path}
      End Operator

#End Region

#Region "Data"

      ''' <summary>
      ''' Nothing means the lines are unspecified; an empty list means a solid fill.
      ''' </summary>
      Public Property Lines As IReadOnlyList(Of ModelHatchLine)
        Get
          Return _Lines
        End Get
        Set(value As IReadOnlyList(Of ModelHatchLine))
          _Lines = value
        End Set
      End Property
      Private _Lines As IReadOnlyList(Of ModelHatchLine)
      ''' <summary>
      ''' Left unset, ToHatchPattern may take the unit system from the document through the scaling
      ''' style.
      ''' </summary>
      Public Property Units As ModelUnitSystem.Value?
        Get
          Return _Units
        End Get
        Set(value As ModelUnitSystem.Value?)
          _Units = value
        End Set
      End Property
      Private _Units As ModelUnitSystem.Value?

      Friend Property ScalingStyle As DisplayScalingStyle?
        Get
          Return _ScalingStyle
        End Get
        Set(value As DisplayScalingStyle?)
          _ScalingStyle = value
        End Set
      End Property
      Private _ScalingStyle As DisplayScalingStyle?

      ''' <summary>
      ''' XOR of the base hash and the three pattern fields, each hashed by the given comparer, so
      ''' values that compare equal under that comparer also hash alike.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As System.Collections.IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
          comparer.GetHashCode(Lines) Xor
          comparer.GetHashCode(Units) Xor
          comparer.GetHashCode(ScalingStyle)
      End Function
      ''' <summary>
      ''' Both Equals overloads go through Equivalents, the first with the supplied comparer adapted
      ''' and the second with the default equivalence.
      ''' </summary>
      Protected Overrides Function Equals(other As Object, comparer As System.Collections.IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' The base fields are checked first, then lines, units and scaling style; the first mismatch
      ''' returns False.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equivalents(Lines, other.Lines) Then Return False
        If Not comparer.Equivalents(Units, other.Units) Then Return False
        If Not comparer.Equivalents(ScalingStyle, other.ScalingStyle) Then Return False
        Return True
      End Function
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      Public Overrides Function ToModelData() As ModelData
        Return New ModelHatchPattern(Me)
      End Function
      ''' <summary>
      ''' Copies name, user strings (Empty when there are none), description, hatch lines, unit
      ''' system and scaling style; AlwaysModelDistances maps to Model and anything else maps to
      ''' Page.
      ''' </summary>
      Friend Shared Function From(hatchPattern As Rhino.DocObjects.HatchPattern, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        If hatchPattern Is Nothing Then Return Nothing
        Dim result = New Attributes With {
          ._Path = ModelContentName.From(hatchPattern)
        }
        result.UserText = If(hatchPattern.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(hatchPattern.GetUserStrings()))
        result.Notes = hatchPattern.Description
        result.Lines = hatchPattern.HatchLines.[Select](Function(x) CType(x, ModelHatchLine)).ToArray()
        result.Units = New ModelUnitSystem.Value(hatchPattern.PatternUnitSystem, Nothing)
        result.ScalingStyle = CType(If(hatchPattern.AlwaysModelDistances, DisplayScalingStyle.Model, DisplayScalingStyle.Page), DisplayScalingStyle?)
        Return result
      End Function

      ''' <summary>
      ''' The base data goes first, then three keyed chunks; ReadData reads the same keys, so a key
      ''' renamed here must be renamed there too.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, "Lines", _Lines)
        WriteChunk(writer, "Units", _Units)
        ModelData.Write(writer, "ScalingStyle", _ScalingStyle)
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "Lines", _Lines)
        ReadChunk(reader, "Units", _Units)
        ModelData.Read(reader, "ScalingStyle", _ScalingStyle)
        Return True
      End Function

#End Region

    End Class

#End Region

  End Class

End Namespace
