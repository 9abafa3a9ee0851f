' Wraps a Rhino linetype as Grasshopper model data and carries its settings both ways between
' Grasshopper and a Rhino document. The nested Attributes class holds the values: segments, cap
' and join styles, width, width units and taper points. It builds them from a Rhino Linetype,
' compares and hashes them, and writes and reads them for serialization. ToLinetype turns them
' back into a Linetype, converting units and fitting the taper points to the start, middle and end
' tapers Rhino supports. The nested enabler finds, undeletes, adds or renames the document
' linetype when content is baked or pushed, and it reports the result as an id string.
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Rhino
Imports Rhino.Runtime
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Model
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports GH_IO.Serialization
Imports System
Imports Grasshopper.GUI.Gradient
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Grasshopper linetype data type
  ''' </summary>
  <TypeName("Model Linetype")>
  <TypeDescription("Rhino model linetype")>
  Public NotInheritable Class GH_ModelLinetype
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Returns a clone, so the caller can change the copy without touching the attributes this
    ''' instance holds.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Geometry data attributes.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs() = value
      End Set
    End Property

    ''' <summary>
    ''' Points at the shared instance whose properties are all Nothing. It is used when no
    ''' attributes are supplied.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Lists only the properties that are set, one per indented line. Widths and taper widths get
      ''' the unit symbol, or "px" when the units are missing or their base system is Unset.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim unitSuffix = "px"
        If WidthUnits.HasValue Then
          If WidthUnits.Value.BaseSystem <> Rhino.UnitSystem.Unset Then _
            unitSuffix = WidthUnits.Value.Symbol
        End If

        Dim items As New List(Of String)
        If Segments IsNot Nothing AndAlso Segments.Count > 0 Then _
          items.Add($"Segments = {String.Join(",", Segments)}")
        If CapStyle.HasValue Then items.Add($"Cap Style = {CapStyle}")
        If JoinStyle.HasValue Then items.Add($"Join Style = {JoinStyle}")

        If Width.HasValue Then items.Add($"Width = {GH_Format.FormatDouble(Width.Value)} {unitSuffix}")

        If TaperPoints IsNot Nothing AndAlso TaperPoints.Count > 0 Then
          ' Each taper point prints its Y as a width and its X as a position along the curve.
          For i = 0 To TaperPoints.Count - 1
            items.Add($"Taper Width = {GH_Format.FormatDouble(TaperPoints(i).Y)} {unitSuffix} at position {GH_Format.FormatDouble(TaperPoints(i).X)}")
          Next
        End If

        If WidthUnits.HasValue Then items.Add($"Width Units = {WidthUnits.Value}")

        Return String.Join(Environment.NewLine, items.
          Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
          Select(Function(x) $"  {x}"))
      End Function
      ''' <summary>
      ''' Segments (empty if continuous). The list contains dash and gap lengths with gaps represented as negative lengths.
      ''' </summary>
      Public Property Segments As IReadOnlyList(Of Double)
      ''' <summary>
      ''' Cap style or Nothing for the default (Flat)
      ''' </summary>
      Public Property CapStyle As LineCapStyle?
      ''' <summary>
      ''' Join style or Nothing for the default (Round)
      ''' </summary>
      Public Property JoinStyle As LineJoinStyle?
      ''' <summary>
      ''' Unscaled width in <see cref="WidthUnits"/> or Nothing for device-dependent default.
      ''' </summary>
      Public Property Width As Double?
      ''' <summary>
      ''' Width units or Nothing for device-dependent default
      ''' </summary>
      Public Property WidthUnits As GH_ModelUnitSystem.Value?

      ''' <summary>
      ''' Taper points or Nothing for no taper.
      ''' </summary>
      Public Property TaperPoints As IReadOnlyList(Of Point2d)
        Get
          Return _TaperPoints
        End Get
        Set
          ' Drops points whose X lies outside 0..1 or whose Y is NaN or infinite. A NaN X also
          ' fails both comparisons. The rest are sorted by X, with higher widths first at equal X.
          ' Example: (1.2,3),(0.5,2),(0.5,5) becomes (0.5,5),(0.5,2).
          _TaperPoints = If(Value Is Nothing, Nothing,
            (From point In Value
             Where 0 <= point.X AndAlso point.X <= 1 AndAlso
               Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y)
             Order By point.X Ascending, point.Y Descending).ToArray())
        End Set
      End Property
      Private _TaperPoints As Point2d()

      Public Overrides Function GetHashCode() As Integer
        ' The structural comparer hashes arrays by their elements, so equal segment or taper
        ' arrays give equal hashes even when they are different instances.
        Dim c = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
          c.GetHashCode(Segments) Xor
          c.GetHashCode(CapStyle) Xor
          c.GetHashCode(JoinStyle) Xor
          c.GetHashCode(Width) Xor
          c.GetHashCode(WidthUnits) Xor
          c.GetHashCode(TaperPoints)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        ' Arrays are compared element by element through the structural comparer, not by
        ' reference.
        Dim c = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(other) AndAlso
        c.Equals(Segments, other.Segments) AndAlso
        c.Equals(CapStyle, other.CapStyle) AndAlso
          c.Equals(JoinStyle, other.JoinStyle) AndAlso
          c.Equals(Width, other.Width) AndAlso
          c.Equals(WidthUnits, other.WidthUnits) AndAlso
          c.Equals(TaperPoints, other.TaperPoints)
      End Function

      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelLinetype(Me)
      End Function

      ''' <summary>
      ''' A name becomes attributes with only Path set, leaving every drafting value Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        Return If(name Is Nothing, Nothing, New Attributes() With {
          .Path = name})
      End Operator
      Friend Shared Function From(linetype As Linetype, Optional document As RhinoDoc = Nothing) As Attributes
        If linetype Is Nothing Then Return Nothing
        Dim segmentLengths = New Double(linetype.SegmentCount - 1) {}
        For i = 0 To linetype.SegmentCount - 1
          ' The initial values are overwritten by GetSegment through its ByRef arguments.
          Dim dashLength = [Double].MinValue
          Dim dash = True
          linetype.GetSegment(i, dashLength, dash)

          ' Gaps are stored as negative lengths. Example: a solid segment of 2 followed by a gap
          ' of 1 becomes {2, -1}.
          Dim scale = If(dash, 1.0, -1.0)
          segmentLengths(i) = dashLength * scale
        Next

        Return New Attributes() With {
          .Path = linetype.Name,
          .Segments = segmentLengths,
          .CapStyle = linetype.LineCapStyle,
          .JoinStyle = linetype.LineJoinStyle,
          .Width = linetype.Width,
          .WidthUnits = GH_ModelLinetype.GetUnitSystem(linetype),
          .TaperPoints = linetype.GetTaperPoints
          }
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' The base fields are written first. ReadData reads the same keys in the same order, so
        ' the key names here and there must stay in step.
        If Not MyBase.WriteData(writer) Then Return False
        Write(writer, "Segments", Segments)
        Write(writer, "CapStyle", CapStyle)
        Write(writer, "JoinStyle", JoinStyle)
        Write(writer, "Width", Width)
        WriteValue(writer, "WidthUnits", WidthUnits)
        Write(writer, "TaperPoints", TaperPoints)
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Stops at the first failure in the base data, so a partially read record is reported as
        ' failed.
        If Not MyBase.ReadData(reader) Then Return False
        Read(reader, "Segments", Segments)
        Read(reader, "CapStyle", CapStyle)
        Read(reader, "JoinStyle", JoinStyle)
        Read(reader, "Width", Width)
        ReadValue(reader, "WidthUnits", WidthUnits)
        Read(reader, "TaperPoints", TaperPoints)
        Return True
      End Function
    End Class

    ''' <summary>
    ''' The shared default has every drafting property Nothing and no name.
    ''' </summary>
    Private Shared _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Segments (empty if continuous). The list contains dash and gap lengths with gaps represented as negative lengths.
    ''' </summary>
    Public ReadOnly Property Segments As IReadOnlyList(Of Double)
      Get
        Return Attribs.Segments
      End Get
    End Property
    ''' <summary>
    ''' Cap style or Nothing for the default (Flat)
    ''' </summary>
    Public ReadOnly Property CapStyle As LineCapStyle?
      Get
        Return Attribs.CapStyle
      End Get
    End Property
    ''' <summary>
    ''' Join style or Nothing for the default (Round)
    ''' </summary>
    Public ReadOnly Property JoinStyle As LineJoinStyle?
      Get
        Return Attribs.JoinStyle
      End Get
    End Property

    ''' <summary>
    ''' Width units or Nothing for device-dependent default.
    ''' </summary>
    Public ReadOnly Property WidthUnits As GH_ModelUnitSystem.Value?
      Get
        Return Attribs.WidthUnits
      End Get
    End Property
    ''' <summary>
    ''' Width in <see cref="WidthUnits"/> or Nothing for device-dependent default.
    ''' </summary>
    Public ReadOnly Property Width As Double?
      Get
        Return Attribs.Width
      End Get
    End Property
    ''' <summary>
    ''' Taper points or Nothing for no taper.
    ''' </summary>
    Public ReadOnly Property TaperPoints As IReadOnlyList(Of Point2d)
      Get
        Return Attribs.TaperPoints
      End Get
    End Property
    <MethodImplAttribute(MethodImplOptions.AggressiveInlining)>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    <MethodImplAttribute(MethodImplOptions.AggressiveInlining)>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    <MethodImplAttribute(MethodImplOptions.AggressiveInlining)>
    Public Sub New(linetype As Linetype)
      MyBase.New(Attributes.From(linetype))
    End Sub
    <MethodImplAttribute(MethodImplOptions.AggressiveInlining)>
    Public Sub New(doc As RhinoDoc, id As Guid)
      ' Refers to existing document content by id, with default attributes until resolved.
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, id))
    End Sub

    ''' <summary>
    ''' A negative index maps to Unset, which is the Continuous instance. An index past the table,
    ''' or a missing document, gives Nothing.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As GH_ModelLinetype
      If index < 0 Then
        Return Unset
      ElseIf document IsNot Nothing AndAlso index < document.Linetypes.Count Then
        Return CType(document.Linetypes(index), GH_ModelLinetype)
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Continuous is identified by this fixed id and its name. The enabler compares against this id
    ''' to skip creating it.
    ''' </summary>
    Friend Shared ReadOnly Property Continuous As GH_ModelLinetype = New Attributes() With {.Id = New Guid("{3999BED5-78EE-4d73-A059-032224C6FD55}"), .Path = "Continuous"}
    ''' <summary>
    ''' Unset returns the same instance as Continuous.
    ''' </summary>
    Public Shared ReadOnly Property Unset As GH_ModelLinetype = Continuous
    <MethodImplAttribute(MethodImplOptions.AggressiveInlining)>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelLinetype
      Return If(attributes Is Nothing, Nothing, New GH_ModelLinetype(attributes))
    End Operator
    <MethodImplAttribute(MethodImplOptions.AggressiveInlining)>
    Public Shared Widening Operator CType(name As String) As GH_ModelLinetype
      Return CType(CType(name, Attributes), GH_ModelLinetype)
    End Operator

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Widening Operator CType(linetype As Linetype) As GH_ModelLinetype
      ' Deleted and reference linetypes give Nothing, not content.
      If linetype Is Nothing Then Return Nothing
      If linetype.IsDeleted Then Return Nothing
      If linetype.IsReference Then Return Nothing

      Dim doc = ModelComponentExtensions.Document(linetype)
      If doc Is Nothing Then Return Attributes.From(linetype) ' if .NET user has created a content without baking in a document, make implicit GH_ModelLinetype from it.

      Dim reference As GH_ModelLinetype = Nothing
      ' A document linetype must already be in the model manifest. If it is not, the cast throws
      ' InvalidCastException naming the id.
      If Not ModelManifest.TryGetReference(Of GH_ModelLinetype)(doc, linetype.Id, reference) Then Throw New InvalidCastException($"{linetype.Id} not found")
      Return reference
    End Operator

    ''' <summary>
    ''' Unset width units mean document units, None means pixels, and CustomUnits falls back to
    ''' meters. Any other system is wrapped directly.
    ''' </summary>
    Private Shared Function GetUnitSystem(lt As Linetype) As GH_ModelUnitSystem.Value
      Select Case lt.WidthUnits
        Case UnitSystem.Unset
          Return GH_ModelUnitSystem.Value.DocumentUnits
        Case UnitSystem.None
          Return GH_ModelUnitSystem.Value.Pixels
        Case UnitSystem.CustomUnits
          Return GH_ModelUnitSystem.Value.Meters
        Case Else
          Return New GH_ModelUnitSystem.Value(lt.WidthUnits, Nothing)
      End Select
    End Function
    ''' <summary>
    ''' Converts to a non-custom system and passes factor on, so ToLinetype can rescale widths. A
    ''' custom system that survives the conversion is written as meters.
    ''' </summary>
    Private Shared Sub SetUnitSystem(lt As Linetype, mus As GH_ModelUnitSystem.Value, ByRef factor As Double)
      Dim us = mus.ToNonCustomUnitSystem(factor)
      Select Case us
        Case UnitSystem.None
          lt.WidthUnits = UnitSystem.None
        Case UnitSystem.Unset
          lt.WidthUnits = UnitSystem.Unset
        Case UnitSystem.CustomUnits
          lt.WidthUnits = UnitSystem.Meters
        Case Else
          lt.WidthUnits = us
      End Select
    End Sub

    ''' <summary>
    ''' Create a Rhino linetype.
    ''' </summary>
    Friend Overloads Function ToLinetype(Optional target As Linetype = Nothing) As Linetype
      Dim data = Attribs
      ' Without attributes or a non-blank name, no linetype is produced.
      If data Is Nothing Then Return Nothing
      If String.IsNullOrWhiteSpace(data.Path) Then Return Nothing

      ' When a target is given, it is updated in place and any property left Nothing keeps the
      ' target's current value.
      If target Is Nothing Then target = New Linetype()

      target.Name = data.Path
      If data.Segments IsNot Nothing Then target.SetSegments(data.Segments)
      If data.CapStyle.HasValue Then target.LineCapStyle = data.CapStyle.Value
      If data.JoinStyle.HasValue Then target.LineJoinStyle = data.JoinStyle.Value

      ' Width and taper widths are multiplied by whatever factor SetUnitSystem leaves in scale.
      ' Without width units, scale stays 1.
      Dim scale As Double = 1
      If data.WidthUnits.HasValue Then
        SetUnitSystem(target, data.WidthUnits.Value, scale)
      ElseIf data.Width.HasValue OrElse data.TaperPoints IsNot Nothing Then
        target.WidthUnits = Rhino.UnitSystem.Unset
      End If
      If data.Width.HasValue Then target.Width = data.Width.Value * scale
      ' Taper X positions are kept and only the widths are scaled.
      If data.TaperPoints IsNot Nothing Then SetTaperPoints(target, data.TaperPoints.Select(
        Function(t As Point2d)
          Return New Point2d(t.X, t.Y * scale)
        End Function).ToArray)

      Return target
    End Function
    Private Sub SetTaperPoints(linetype As Linetype, points As Point2d())
      If points Is Nothing Then Return

      ' No points remove the taper. One point becomes a start taper, an end taper or a mid-point
      ' taper. Two or more are reduced to a start width, at most one interior point, and an end
      ' width.
      Select Case points.Length
        Case 0
          linetype.RemoveTaper()
        Case 1
          Dim point = points(0)
          ' Points within 0.01 of either end count as start or end widths. Otherwise the width is
          ' placed at an interior position with zero width at both ends.
          If point.X < 0.01 Then
            linetype.SetTaper(point.Y, 0)
          ElseIf point.X > 0.99 Then
            linetype.SetTaper(0, point.Y)
          Else
            linetype.SetTaper(0, point, 0)
          End If
          ' With no explicit width, the base width becomes half the single taper width.
          If Not Width.HasValue Then linetype.Width = point.Y / 2
        Case Else

          ' Find the leftmost and rightmost points.
          Dim TL As New Point2d(1, 0) ' taper inwards, start off of line, easier to build a best fit with all points considered.
          Dim BL As New Point2d(0, 0)
          ' Finds the lowest and highest X. Ties on X keep the larger width. Example:
          ' (0.2,3),(0.8,1) gives TL=(0.2,3) and BL=(0.8,1).
          For Each point In points
            If point.X < TL.X Then
              TL = point
            ElseIf point.X = TL.X Then
              If point.Y > TL.Y Then TL = point
            End If
            If point.X > BL.X Then
              BL = point
            ElseIf point.X = BL.X Then
              If point.Y > BL.Y Then BL = point
            End If
          Next
          ' Find the left dip.
          Dim LD As New Point2d(Double.NaN, Double.NegativeInfinity)
          ' Only points strictly between TL and BL are considered, and the one with the greatest
          ' width is kept. If none qualify, LD keeps its NaN X.
          For Each point In points
            If point.X <= TL.X OrElse point.X >= BL.X Then Continue For
            If point.Y > LD.Y Then LD = point
          Next
          Dim TD = If(Double.IsNaN(LD.X), BL, LD)
          Dim BD = If(Double.IsNaN(LD.X), TL, LD)
          ' The end widths are extrapolated along the line from the outer point to the interior
          ' point, or to the other outer point, and clamped at 0. Example with no interior point:
          ' TC=Lerp(3,1,-1/3)≈3.667 and BC=Lerp(3,1,4/3)≈0.333.
          Dim TC = Math.Max(0, Lerp(TL.Y, TD.Y, Prel(TL.X, TD.X, 0)))
          Dim BC = Math.Max(0, Lerp(BD.Y, BL.Y, Prel(BD.X, BL.X, 1)))
          ' NaN or infinite coordinates make LD invalid, so then only the two end widths are set.
          If LD.IsValid Then
            ' An interior point too close to an end is moved to 0.01 or 0.99, and its width is
            ' re-interpolated toward that end's width.
            If LD.X < 0.01 Then LD = New Point2d(0.01, Math.Max(0, Lerp(TC, LD.Y, Prel(0, LD.X, 0.01))))
            If LD.X > 0.99 Then LD = New Point2d(0.99, Math.Max(0, Lerp(LD.Y, BC, Prel(LD.X, 1, 0.99))))
            linetype.SetTaper(TC, LD, BC)
          Else
            linetype.SetTaper(TC, BC)
          End If
          ' With no explicit width, the base width becomes the mean of the two end widths.
          If Not Width.HasValue Then linetype.Width = TC / 2 + BC / 2
      End Select
    End Sub
    ''' <summary>
    ''' When both ends are equal, the value is returned unchanged. Otherwise it blends linearly,
    ''' with t outside 0..1 extrapolating.
    ''' </summary>
    Private Shared Function Lerp(x As Double, y As Double, t As Double) As Double
      If x = y Then
        Return x
      Else
        Return x * (1 - t) + y * t
      End If
    End Function
    ''' <summary>
    ''' Gives the fraction of t between x and y. When the endpoints coincide, it returns x itself,
    ''' which avoids dividing by zero.
    ''' </summary>
    Private Shared Function Prel(x As Double, y As Double, t As Double) As Double
      If x = y Then
        Return x
      Else
        Return (t - x) / (y - x)
      End If
    End Function

    ''' <summary>
    ''' Get content from <paramref name="source"/> or implicitly from its attributes
    ''' or null reference
    ''' </summary>
    Public Shared Shadows Function PreferredCast(source As Object) As GH_ModelLinetype
      Return GH_ModelContent.PreferredCast(Of Attributes, GH_ModelLinetype)(source)
    End Function

#Region "IGH_BakeAwareData"
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid content is baked only if the user setting allows it for this type name.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False

      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim s As String = Nothing
      If Me.PushContent(context, s) Then obj_guid = Guid.Parse(s)

      ' Reports success only when the push produced a non-empty id. The enabler returns Guid.Empty
      ' as text when nothing was found or added.
      Return obj_guid <> Guid.Empty
    End Function
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLinetype) As Linetype
      Dim s As String = Nothing
      If value Is Nothing Then
        ' A missing value resolves to the table's entry at index -1.
        Return context.Target.Linetypes(-1)
      ElseIf context.Reference(value, s) Then
        Dim id As Guid
        If Guid.TryParse(s, id) Then Return context.Target.Linetypes.FindId(id)
      End If
      Return Nothing
    End Function
#End Region

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLinetype)
      Protected Overrides Function SubPushContent(modelContent As GH_ModelLinetype, context As PushContentContext, ByRef externalId As String) As Boolean
        ' Update permission can be turned on later in this method, after an undelete or an add.
        Dim allowUpdate = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim path = modelContent.Path
        Dim docLinetype As Linetype = Nothing
        Dim index As Integer = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          If allowUpdate AndAlso modelContent.Id.HasValue Then
            ' An explicit empty id is rejected. The Continuous id succeeds at once without
            ' touching the table.
            If modelContent.Id.Value = Guid.Empty Then Return False
            If modelContent.Id = GH_ModelLinetype.Continuous.Id Then
              externalId = GH_ModelLinetype.Continuous.Id.ToString
              Return True
            End If
            docLinetype = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.LinePattern), Linetype)
            index = If(docLinetype Is Nothing, -1, docLinetype.Index)
            ' A deleted match is restored only if no live linetype already uses its deleted name.
            If index >= 0 AndAlso docLinetype.IsDeleted Then
              If context.Target.Manifest.FindName(docLinetype.DeletedName, ModelComponentType.LinePattern, Guid.Empty) IsNot Nothing Then Return False
              If Not context.Target.Linetypes.Undelete(index) Then Return False
              TrackContent(docLinetype, context.TrackingId)
              allowUpdate = True
              ' Replaces the restored entry with a blank linetype carrying only index, id and
              ' name. ToLinetype then builds on defaults, not on the entry's old settings.
              docLinetype = New Linetype() With {
                .Index = docLinetype.Index,
                .Id = docLinetype.Id,
                .Name = docLinetype.Name
              }
            End If
          Else

            If String.IsNullOrWhiteSpace(path) Then Return False

            ' The document's continuous name maps to the Continuous id and is never created or
            ' modified.
            If path = context.Target.Linetypes.ContinuousLinetypeName Then
              externalId = GH_ModelLinetype.Continuous.Id.ToString
              Return True
            End If

            docLinetype = TryCast(context.Target.Manifest.FindName(path, ModelComponentType.LinePattern, Guid.Empty), Linetype)
            index = If(docLinetype Is Nothing, -1, docLinetype.Index)
          End If

        Else
          ' Without Find, a new name is always generated by appending " (n)" to the path, which
          ' defaults to "Linetype". Example: if "Dashed (1)" exists, "Dashed (2)" is used.
          path = If(path.IsDefaultOrEmpty, CType("Linetype", ModelContentName), path)
          Dim i = 0
          Dim candidate As String
          Do
            i = i + 1
            candidate = $"{path} ({i})"
          Loop While context.Target.Linetypes.FindName(candidate) IsNot Nothing
          path = candidate
        End If

        If index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' The new entry keeps the content's id when it has one. A single dash of length 1 is a
          ' placeholder until the update below writes the real segments.
          docLinetype = New Linetype With {
            .Id = If(modelContent.Id, Guid.NewGuid()),
            .Name = path
          }
          docLinetype.SetSegments(New Double() {1})
          index = context.Target.Linetypes.Add(docLinetype)
          If index < 0 Then Return False
          allowUpdate = True
          ' Reads the entry back from the table by index, so the tracking and the update work on
          ' the document's instance.
          docLinetype = context.Target.Linetypes(index)
          TrackContent(docLinetype, context.TrackingId)
        End If

        ' Update existing linetype
        If index >= 0 AndAlso allowUpdate AndAlso Not modelContent.Attribs.Equals(CType(docLinetype, GH_ModelLinetype).Attribs) Then
          If String.IsNullOrWhiteSpace(path) Then path = docLinetype.Name
          ' A clone is renamed, so the content's own attributes stay unchanged.
          Dim pushAttribs = modelContent.ToAttributes()
          pushAttribs.Path = path
          docLinetype = New GH_ModelLinetype(pushAttribs).ToLinetype(docLinetype)
          docLinetype.Name = path
          If Not context.Target.Linetypes.Modify(docLinetype, index, True) Then Return False
        End If

        ' Succeeds with Guid.Empty as the id when nothing was found and adding was not permitted.
        externalId = If(index < 0, Guid.Empty, context.Target.Linetypes(index).Id).ToString
        Return True
      End Function
    End Class
    ''' <summary>
    ''' One enabler instance is shared by all linetype contents through ContentEnabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler
  End Class
End Namespace
