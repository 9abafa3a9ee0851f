' Wraps a Rhino linetype as Grasshopper model content, keeping its path, segment pattern, cap and
' join styles, width, width units, taper points and scaling style in an Attributes record that the
' public properties read through. Conversions run both ways: widening casts and Cast build
' instances from Rhino linetypes, attribute records, strings and numbers, while ToLinetype and
' ToDisplayPen turn the attributes back into a Rhino Linetype or a DisplayPen. A set of shared
' standard instances (None, Continuous and several dash patterns) is built when the type
' initialises, and Unset aliases Continuous. Writing into a document goes through the nested
' ModelContentEnabler, whose SubPushContent finds, undeletes, adds or rewrites the document
' linetype; baking reaches it through PushContent. Taper points are reduced to a start height, an
' optional interior point and an end height by matching logic in TryGetTaperPoints and
' SetTaperPoints.
Imports Grasshopper.Kernel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.UI
Imports System.Drawing
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Rhinoceros.UI
Imports Grasshopper.Rhinoceros
Imports System.Linq
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Kernel.Equivalence

Namespace Grasshopper.Rhinoceros.Drafting
  <Grasshopper.Kernel.Types.TypeName("Model Linetype"), Grasshopper.Kernel.Types.TypeDescription("Rhino model linetype")>
  Partial Public NotInheritable Class ModelLinetype
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Default attribute record handed to the base class by the parameterless and Guid constructors
    ''' and reported through DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes()
    ''' <summary>
    ''' The 'no linetype' choice; IsNone recognises it by sharing this instance's attribute record
    ''' or by equality with it, and pushing it yields the empty Guid rather than a document
    ''' linetype.
    ''' </summary>
    Private Shared ReadOnly _None As ModelLinetype = New Attributes()
    ''' <summary>
    ''' Standard linetypes are built once from attribute records through the Attributes widening
    ''' operator. Continuous has an empty segment list; ToDisplayPen and ToLinetype match it by
    ''' path, and SubPushContent by id or path, and all of them skip pattern handling for it.
    ''' </summary>
    Private Shared ReadOnly _Continuous As ModelLinetype = New Attributes With {
      .RuntimeId = CType(New Guid("{3999BED5-78EE-4d73-A059-032224C6FD55}"), ModelContentId),
      ._Path = CType("(Continuous)", ModelContentName),
      .Segments = Array.Empty(Of Double)()
    }
    ''' <summary>
    ''' Segment arrays mix values of both signs; ToDisplayPen keeps only their magnitudes, so {2.0,
    ''' -2.0} becomes a pen pattern of {2, 2}.
    ''' </summary>
    Private Shared ReadOnly _Hidden As ModelLinetype = New Attributes With {
      .RuntimeId = CType(New Guid("{7A55AC0F-803C-431B-A7FE-A43319436C8A}"), ModelContentId),
      .Path = CType("Hidden", ModelContentName),
      .Segments = New Double() {2.0, -2.0}
    }
    Private Shared ReadOnly _Dashed As ModelLinetype = New Attributes With {
      .RuntimeId = CType(New Guid("{864526FB-1EEC-40B9-85E1-4619C1F670C5}"), ModelContentId),
      .Path = CType("Dashed", ModelContentName),
      .Segments = New Double() {5.0, -5.0}
    }
    ''' <summary>
    ''' Zero-length entries are passed on unchanged, so DashDot gives the pen pattern {4, 1, 0, 1}.
    ''' </summary>
    Private Shared ReadOnly _DashDot As ModelLinetype = New Attributes With {
      .RuntimeId = CType(New Guid("{249AD50D-96C7-44A7-AB20-136EAE74C34D}"), ModelContentId),
      .Path = CType("DashDot", ModelContentName),
      .Segments = New Double() {4.0, -1.0, 0.0, -1.0}
    }
    Private Shared ReadOnly _Center As ModelLinetype = New Attributes With {
      .RuntimeId = CType(New Guid("{B59B1B65-F88F-4854-BED4-E52C51970D0C}"), ModelContentId),
      .Path = CType("Center", ModelContentName),
      .Segments = New Double() {2.5, -0.5, 0.5, -0.5}
    }
    Private Shared ReadOnly _Border As ModelLinetype = New Attributes With {
      .RuntimeId = CType(New Guid("{93721775-52EA-4193-83A5-3A541A335630}"), ModelContentId),
      .Path = CType("Border", ModelContentName),
      .Segments = New Double() {4.0, -1.0, 4.0, -1.0, 1.0, -1.0}
    }
    Private Shared ReadOnly _Dots As ModelLinetype = New Attributes With {
      .RuntimeId = CType(New Guid("{E6A283A4-EBBE-4C25-A20C-B1135A791908}"), ModelContentId),
      .Path = CType("Dots", ModelContentName),
      .Segments = New Double() {0.0, -1.0}
    }
    ''' <summary>
    ''' Reads the Continuous property, which returns _Continuous; this only works because
    ''' _Continuous is declared, and so initialised, above this line. FromIndex returns this value
    ''' for negative indices.
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelLinetype = Continuous
    ''' <summary>
    ''' Registers one enabler for the Rhino Linetype type when the class initialises; ContentEnabler
    ''' returns it and baking uses it to track pushed content.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(Linetype), New ModelContentEnabler())

    ''' <summary>
    ''' Returns a clone so a caller can edit the record without touching the one this instance
    ''' holds, which may belong to a shared standard instance.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Me.Attribs.Clone(), Attributes)
    End Function

    Protected Shadows Property Attribs As Attributes
      Get
        ' Narrows the base record to this class's Attributes type; the setter below only accepts
        ' Attributes.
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
    ''' Falls back in order: an explicit base name, then the Continuous name for an instance
    ''' carrying the Continuous id, then '(None)' for the none choice, and finally the empty name.
    ''' </summary>
    Public Overrides ReadOnly Property Name As ModelContentName
      Get
        If Not MyBase.Name.IsDefault Then Return MyBase.Name
        If Id = ModelLinetype.Continuous.Id Then Return ModelLinetype.Continuous.Name
        If IsNone Then Return "(None)"
        Return ModelContentName.Empty
      End Get
    End Property

    Friend ReadOnly Property IsNone As Boolean
      Get
        ' True when this instance shares None's attribute record or compares equal to None; Or
        ' evaluates both operands.
        Return Attribs Is None.Attribs Or Equals(None)
      End Get
    End Property

    Friend ReadOnly Property IsCustom As Boolean
      Get
        ' Unnamed, non-None linetypes count as custom; PushReference turns them into a
        ' free-standing Linetype via ToLinetype instead of resolving a document linetype.
        Return Me.Path.IsDefaultOrEmpty AndAlso Not IsNone
      End Get
    End Property

    Public ReadOnly Property Segments As IReadOnlyList(Of Double)
      Get
        Return Attribs.Segments
      End Get
    End Property

    Public ReadOnly Property CapStyle As LineCapStyle?
      Get
        Return Attribs.CapStyle
      End Get
    End Property

    Public ReadOnly Property JoinStyle As LineJoinStyle?
      Get
        Return Attribs.JoinStyle
      End Get
    End Property

    Public ReadOnly Property WidthUnits As ModelUnitSystem.Value?
      Get
        Return Attribs.WidthUnits
      End Get
    End Property

    Public ReadOnly Property Width As Double?
      Get
        Return Attribs.Width
      End Get
    End Property

    Public ReadOnly Property TaperPoints As IReadOnlyList(Of Point2d)
      Get
        Return Attribs.TaperPoints
      End Get
    End Property

    Friend ReadOnly Property ScalingStyle As DisplayScalingStyle?
      Get
        Return Attribs.ScalingStyle
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>Instantiates a new wrapper for a linetype.</summary>
    Public Sub New(linetype As Linetype)
      ' Snapshots the Rhino linetype into a new attribute record, unlike the Linetype widening
      ' operator, which returns the manifest's entry for a document linetype.
      MyBase.New(Attributes.From(linetype))
    End Sub

    ''' <summary>Instantiates a new wrapper for a linetype.</summary>
    ''' <param name="id">The identifier of the linetype.</param>
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

    ''' <summary>
    ''' Maps a document table index to a linetype: any negative index gives Unset (the Continuous
    ''' instance), an index inside the table is converted through the Linetype widening operator,
    ''' and anything else, including a missing document, gives Nothing.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelLinetype
      If index < 0 Then
        Return ModelLinetype.Unset
      ElseIf document IsNot Nothing AndAlso index < document.Linetypes.Count Then
        Return CType(document.Linetypes(index), ModelLinetype)
      End If

      Return Nothing
    End Function

    Friend Shared Function ExtractFrom(customStyle As Linetype, document As RhinoDoc, index As Integer) As ModelLinetype
      If customStyle IsNot Nothing Then
        ' Clears the name on the passed linetype object itself before converting it.
        customStyle.Name = String.Empty
        Return CType(customStyle, ModelLinetype)
      End If

      Return FromIndex(document, index)
    End Function

#Region "Standard choices"
    Friend Shared ReadOnly Property None As ModelLinetype
      Get
        Return _None
      End Get
    End Property
    Friend Shared ReadOnly Property Continuous As ModelLinetype
      Get
        Return _Continuous
      End Get
    End Property
    Friend Shared ReadOnly Property Hidden As ModelLinetype
      Get
        Return _Hidden
      End Get
    End Property
    Friend Shared ReadOnly Property Dashed As ModelLinetype
      Get
        Return _Dashed
      End Get
    End Property
    Friend Shared ReadOnly Property DashDot As ModelLinetype
      Get
        Return _DashDot
      End Get
    End Property
    Friend Shared ReadOnly Property Center As ModelLinetype
      Get
        Return _Center
      End Get
    End Property
    Friend Shared ReadOnly Property Border As ModelLinetype
      Get
        Return _Border
      End Get
    End Property
    Friend Shared ReadOnly Property Dots As ModelLinetype
      Get
        Return _Dots
      End Get
    End Property
    ''' <summary>
    ''' Unset is the only public standard choice; the others are Friend.
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelLinetype
      Get
        Return _Unset
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Nothing passes through as Nothing, so a missing record never becomes an instance.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelLinetype
      If attributes Is Nothing Then Return Nothing
      Return New ModelLinetype(attributes)
    End Operator

    Public Shared Widening Operator CType(path As String) As ModelLinetype
      ' Goes through the String-to-Attributes conversion of the nested Attributes type and then
      ' the operator above.
      Return CType(CType(path, Attributes), ModelLinetype)
    End Operator

    ''' <summary>
    ''' Casts Rhino.DocObjects.Linetype to ModelLinetype.
    ''' </summary>
    ''' <param name="linetype">A Rhino Linetype</param>
    ''' <returns>A ModelLinetype.</returns>
    Public Shared Widening Operator CType(linetype As Linetype) As ModelLinetype
      ' Missing or deleted linetypes convert to Nothing rather than to an instance.
      If linetype Is Nothing Then
        Return Nothing

      ElseIf linetype.IsDeleted Then
        Return Nothing

      ElseIf linetype.ReferenceModelSerialNumber <> 0 Then
        ' A nonzero ReferenceModelSerialNumber marks a linetype from a reference model; it is
        ' snapshotted instead of looked up in the manifest.
        Return CType(Attributes.From(linetype), ModelLinetype)
      End If

      Dim LinetypeAttributes As Attributes
      Dim linetypeDocument As RhinoDoc = linetype.Document
      If linetypeDocument Is Nothing Then
        LinetypeAttributes = Attributes.From(linetype)
        ' Only system components keep their Rhino id as RuntimeId on this path.
        If linetype.IsSystemComponent Then
          LinetypeAttributes.RuntimeId = linetype.Id
        End If
        Return CType(LinetypeAttributes, ModelLinetype)
      End If

      Dim value As ModelLinetype = Nothing
      ' Document linetypes must already be known to the model manifest; a miss raises
      ' InvalidCastException naming the id instead of returning Nothing.
      If Not ModelManifest.TryGetReference(linetypeDocument, linetype.Id, value) Then Throw New InvalidCastException($"{linetype.Id} not found")

      Return value
    End Operator

    ''' <summary>
    ''' Maps Rhino width units onto model unit values: Unset becomes ModelUnits, None becomes
    ''' Pixels, CustomUnits becomes Meters, and any other system passes through.
    ''' </summary>
    Private Shared Function GetUnitSystem(lt As Linetype) As ModelUnitSystem.Value
      Select Case lt.WidthUnits
        Case UnitSystem.Unset : Return ModelUnitSystem.Value.ModelUnits
        Case UnitSystem.None : Return ModelUnitSystem.Value.Pixels
        Case UnitSystem.CustomUnits : Return ModelUnitSystem.Value.Meters
        Case Else : Return New ModelUnitSystem.Value(lt.WidthUnits, Nothing)
      End Select
    End Function

    ''' <summary>
    ''' Mirror of GetUnitSystem, writing CustomUnits as Meters. ToNonCustomUnitSystem also yields a
    ''' factor through the out parameter, and ToLinetype multiplies the width and taper heights by
    ''' it.
    ''' </summary>
    Private Shared Sub SetUnitSystem(lt As Linetype, mus As ModelUnitSystem.Value, <Out> ByRef factor As Double)
      Dim nonCustomSystem = mus.ToNonCustomUnitSystem(factor)
      Select Case nonCustomSystem
        Case UnitSystem.None
          lt.WidthUnits = UnitSystem.None
        Case UnitSystem.Unset
          lt.WidthUnits = UnitSystem.Unset
        Case UnitSystem.CustomUnits
          lt.WidthUnits = UnitSystem.Meters
        Case Else
          lt.WidthUnits = nonCustomSystem
      End Select
    End Sub

    ''' <summary>
    ''' Builds or updates a display pen. None and Continuous return the pen untouched, so a fresh
    ''' pen keeps its defaults and a supplied target comes back as given.
    ''' </summary>
    Friend Function ToDisplayPen(document As RhinoDoc, Optional ByVal target As DisplayPen = Nothing) As DisplayPen
      Dim lineAttributes = Me.Attribs

      If target Is Nothing Then target = New DisplayPen
      If IsNone OrElse lineAttributes.Path = Continuous.Path Then Return target

      ' Pattern autoscale is on unless a scaling style other than Drafting is set; an unset style
      ' counts as Drafting.
      target.PatternAutoscale = If(Me.ScalingStyle, DisplayScalingStyle.Drafting) = DisplayScalingStyle.Drafting
      target.PatternScale = 0
      target.PatternLengthInWorldUnits = True
      If lineAttributes.Segments IsNot Nothing Then
        ' With autoscale the pattern values are used as they are; otherwise they are converted
        ' from millimetres to the document's model units, so document must not be Nothing here or
        ' when width units need converting below.
        Dim patternFactor As Double = If(target.PatternAutoscale, 1.0, LengthUnit.Scale(LengthUnit.Millimeters, document.ModelUnits))
        ' Signs are dropped and values narrowed to Single: Border {4, -1, 4, -1, 1, -1} becomes
        ' {4, 1, 4, 1, 1, 1} when autoscaled.
        target.SetPattern(lineAttributes.Segments.Select(Function(s) CSng(Math.Abs(s) * patternFactor)))
      End If

      If lineAttributes.CapStyle.HasValue Then target.CapStyle = lineAttributes.CapStyle.Value
      If lineAttributes.JoinStyle.HasValue Then target.JoinStyle = lineAttributes.JoinStyle.Value

      ' scale converts width and taper heights into the pen's thickness space; it stays 1 for
      ' pixels, model units and an unset unit.
      Dim scale = 1.0F
      If lineAttributes.WidthUnits.HasValue Then
        ' Pixels draw in screen space. Model units, page units and real units use world space
        ' under autoscale and camera space otherwise; page and real units are also converted to
        ' model units through LengthUnit.Scale.
        If lineAttributes.WidthUnits.Value = ModelUnitSystem.Value.Pixels Then
          target.ThicknessSpace = CoordinateSystem.Screen
          scale = 1.0F
        ElseIf lineAttributes.WidthUnits.Value = ModelUnitSystem.Value.ModelUnits Then
          target.ThicknessSpace = If(target.PatternAutoscale, CoordinateSystem.World, CoordinateSystem.Camera)
          scale = 1.0F
        ElseIf lineAttributes.WidthUnits.Value = ModelUnitSystem.Value.PageUnits Then
          target.ThicknessSpace = If(target.PatternAutoscale, CoordinateSystem.World, CoordinateSystem.Camera)
          scale = CSng(LengthUnit.Scale(lineAttributes.WidthUnits.Value.ToLengthUnit(), document.ModelUnits))
        Else
          target.ThicknessSpace = If(target.PatternAutoscale, CoordinateSystem.World, CoordinateSystem.Camera)
          scale = CSng(LengthUnit.Scale(lineAttributes.WidthUnits.Value.ToLengthUnit(), document.ModelUnits))
        End If
      Else
        ' With no width unit the pen also draws in screen space, and scale stays 1.
        target.ThicknessSpace = CoordinateSystem.Screen
      End If

      ' An unset width draws as 1 in the chosen space; a width of 3 with a unit scale of 10 gives
      ' a thickness of 30.
      target.Thickness = CType(lineAttributes.Width.GetValueOrDefault(1) * scale, Single)

      Dim A As Point2f, X As Point2f, B As Point2f
      ' The Boolean result is ignored because the three points are always assigned, with defaults
      ' when there is no taper. Only heights are scaled, so X keeps its position along the curve
      ' in [0, 1].
      TryGetTaperPoints(A, X, B)
      A.Y = A.Y * scale
      X.Y = X.Y * scale
      B.Y = B.Y * scale
      target.SetTaper(A.Y, B.Y, X)

      Return target
    End Function

    ''' <summary>
    ''' Writes the attributes into a Rhino Linetype. A new target starts as one solid segment of
    ''' length 1, which None and Continuous return as is; a supplied target keeps any setting the
    ''' attributes leave unset.
    ''' </summary>
    Friend Function ToLinetype(Optional ByVal target As Linetype = Nothing) As Linetype
      Dim _widthUnitsScale As Double = New Double
      Dim lineAttributes = Me.Attribs

      If target Is Nothing Then
        target = New Linetype
        target.SetSegments({1.0})
      End If
      If IsNone OrElse lineAttributes.Path = Continuous.Path Then Return target
      ' Name, user text, segments, caps and joins are written only when present, so values already
      ' on a supplied target survive.
      If Not lineAttributes.Path.IsDefaultOrEmpty Then target.Name = lineAttributes.Path

      If Not UserText.IsDefault Then target.SetUserStrings(Me.UserText)
      If lineAttributes.Segments IsNot Nothing Then target.SetSegments(lineAttributes.Segments)
      If lineAttributes.CapStyle.HasValue Then target.LineCapStyle = lineAttributes.CapStyle.Value
      If lineAttributes.JoinStyle.HasValue Then target.LineJoinStyle = lineAttributes.JoinStyle.Value
      ' The factor stays 1 unless SetUnitSystem replaces it; width and taper heights are
      ' multiplied by it below, so a factor of 1000 turns a width of 0.5 into 500.
      _widthUnitsScale = 1.0
      If lineAttributes.WidthUnits.HasValue Then
        SetUnitSystem(target, lineAttributes.WidthUnits.Value, _widthUnitsScale)
      ElseIf lineAttributes.Width.HasValue OrElse lineAttributes.TaperPoints IsNot Nothing Then
        target.WidthUnits = UnitSystem.Unset
      End If
      If lineAttributes.Width.HasValue Then target.Width = lineAttributes.Width.Value * _widthUnitsScale
      ' Taper X values stay as given and only heights take the unit factor. SetTaperPoints reads
      ' this instance's Width, not the target's, to decide whether to fill target.Width.
      If lineAttributes.TaperPoints IsNot Nothing Then SetTaperPoints(target, lineAttributes.TaperPoints.Select(Function(t) New Point2d(t.X, t.Y * _widthUnitsScale)).ToArray())
      ' Only the Model scaling style sets AlwaysModelDistances; any other set style clears it, and
      ' an unset style leaves the target's value alone.
      If lineAttributes.ScalingStyle.HasValue Then target.AlwaysModelDistances = lineAttributes.ScalingStyle.Value = DisplayScalingStyle.Model

      Return target
    End Function

    ''' <summary>
    ''' Compares two Rhino linetypes by pattern length, each segment's length and visibility, cap
    ''' and join styles, width and width units, all with exact equality; names, ids and taper are
    ''' not compared.
    ''' </summary>
    Friend Shared Function LinetypeEquals(left As Linetype, right As Linetype) As Boolean
      If ReferenceEquals(left, right) Then Return True
      If left Is Nothing OrElse right Is Nothing Then Return False
      If left.PatternLength <> right.PatternLength Then Return False
      If left.SegmentCount <> right.SegmentCount Then Return False

      For i = 0 To left.SegmentCount - 1
        Dim leftSegmentLength As Double, leftSegmentVisible As Boolean
        left.GetSegment(i, leftSegmentLength, leftSegmentVisible)

        Dim rightSegmentLength As Double, rightSegmentVisible As Boolean
        right.GetSegment(i, rightSegmentLength, rightSegmentVisible)

        If leftSegmentLength <> rightSegmentLength Then Return False
        If leftSegmentVisible <> rightSegmentVisible Then Return False
      Next

      If left.LineCapStyle <> right.LineCapStyle Then Return False
      If left.LineJoinStyle <> right.LineJoinStyle Then Return False
      If left.Width <> right.Width Then Return False
      If left.WidthUnits <> right.WidthUnits Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Reduces TaperPoints to the start height (P0.Y), one interior point (PX) and the end height
    ''' (P1.Y) that ToDisplayPen hands to the pen. Returns False when there is no taper and True
    ''' otherwise; X of P0 and P1 stays 0 and 1.
    ''' </summary>
    Private Function TryGetTaperPoints(<Out> ByRef P0 As Point2f, <Out> ByRef PX As Point2f, <Out> ByRef P1 As Point2f) As Boolean?
      ' default values
      P0 = New Point2f(0, 0)
      PX = New Point2f(0.5F, -1.0!)
      P1 = New Point2f(1, -1.0!)

      ' check for no taper
      If Me.TaperPoints Is Nothing OrElse Me.TaperPoints.Count = 0 Then
        ' Without taper the start carries the width, defaulting to 1, while PX and P1 keep their
        ' -1 heights.
        P0.Y = CSng(Me.Width.GetValueOrDefault(1))
        Return False
      End If

      ' handle a single point where it is useful to be flexible
      If Me.TaperPoints.Count = 1 Then

        ' scale up the used portion of the taper to be as long as
        ' possible if the point is not in the center.
        Dim taperWidthPoint As Point2d = Me.TaperPoints(0)
        ' A point within 0.01 of either end becomes that end's height and the other end takes
        ' Width, or 0 when unset. Any other point becomes the interior point with both ends at
        ' Width, so Width 2 and point (0.3, 5) give 2, (0.3, 5), 2.
        If taperWidthPoint.X < 0.01 Then
          P0.Y = CSng(taperWidthPoint.Y)
          P1.Y = CSng(Me.Width.GetValueOrDefault())
        ElseIf taperWidthPoint.X > 0.99 Then
          P0.Y = CSng(Me.Width.GetValueOrDefault())
          P1.Y = CSng(taperWidthPoint.Y)
        Else
          P0.Y = CSng(Me.Width.GetValueOrDefault())
          PX.X = CSng(taperWidthPoint.X)
          PX.Y = CSng(taperWidthPoint.Y)
          P1.Y = CSng(Me.Width.GetValueOrDefault())
        End If

        Return True
      End If

      ' use the left-most & right-most point with maximum height as terminal points
      Dim P0D As New Point2d(Double.PositiveInfinity, 0)
      ' Infinite seeds let the first point become both terminals; points with equal X keep the
      ' higher one.
      Dim P1D As New Point2d(Double.NegativeInfinity, 0)
      For Each pD As Point2d In Me.TaperPoints
        If pD.X < P0D.X Then
          P0D = pD
        ElseIf pD.X = P0D.X Then
          If pD.Y > P0D.Y Then P0D = pD
        End If
        If pD.X > P1D.X Then
          P1D = pD
        ElseIf pD.X = P1D.X Then
          If pD.Y > P1D.Y Then P1D = pD
        End If
      Next

      ' prefer the highest point between terminal points
      Dim PXD As New Point2d(Double.NaN, Double.NegativeInfinity)
      ' Only points strictly between the terminals qualify and the highest one wins; a NaN X marks
      ' that none did.
      For Each pD As Point2d In Me.TaperPoints
        If pD.X <= P0D.X OrElse pD.X >= P1D.X Then Continue For
        If pD.Y <= PXD.Y Then Continue For
        PXD = pD
      Next

      ' interpolate values based on rhino's calculations
      Dim midXD As Point2d, midHeightD As Point2d
      ' Without an interior point both ends are extrapolated along the line between the terminals.
      ' Points (0.25, 2) and (0.75, 4) give Prel values -0.5 and 1.5, so startY = 1 and endY = 5;
      ' negative results are clamped to 0.
      midXD = If(Double.IsNaN(PXD.X), P1D, PXD)
      midHeightD = If(Double.IsNaN(PXD.X), P0D, PXD)
      Dim startY As Double = Math.Max(0, Lerp(P0D.Y, midXD.Y, Prel(P0D.X, midXD.X, 0.0)))
      Dim endY As Double = Math.Max(0, Lerp(midHeightD.Y, P1D.Y, Prel(midHeightD.X, P1D.X, 1.0)))

      ' use values or accept the default
      If PXD.IsValid Then
        ' An interior point within 0.01 of an end is moved to 0.01 or 0.99, with its height
        ' re-evaluated on the line joining it to the nearer end height, again clamped at 0.
        If PXD.X < 0.01 Then PXD = New Point2d(1 / 100, Math.Max(0, Lerp(startY, PXD.Y, Prel(0.0, PXD.X, 0.01))))
        If PXD.X > 0.99 Then PXD = New Point2d(99 / 100, Math.Max(0, Lerp(PXD.Y, endY, Prel(PXD.X, 1.0, 0.99))))
        P0.Y = CSng(startY)
        PX.X = CSng(PXD.X)
        PX.Y = CSng(PXD.Y)
        P1.Y = CSng(endY)
      Else
        P0.Y = CSng(startY)
        ' With no interior point the middle sits at X = 0.5 with the width as height, or 0 when
        ' unset.
        PX.X = CSng(1 / 2)
        PX.Y = CSng(Me.Width.GetValueOrDefault())
        P1.Y = CSng(endY)
      End If

      Return True
    End Function

    ''' <summary>
    ''' Writes taper points into a Rhino linetype by the same reduction as TryGetTaperPoints. When
    ''' this instance has no Width, the target's width is derived from the taper: half a single
    ''' point's height, or the mean of the start and end heights.
    ''' </summary>
    Private Sub SetTaperPoints(target As Linetype, points As Point2d())
      ' handle no taper
      If points Is Nothing Then Exit Sub

      ' handle various numbers of points
      Select Case points.Length
        Case 0
          ' An empty list removes any taper already on the target, while Nothing leaves it
          ' untouched.
          target.RemoveTaper()
          Exit Sub

        Case 1
          Dim P0 As Point2d = points(0)
          ' A single point near an end tapers from its height to zero or from zero to its height;
          ' an interior point rises from zero to it and falls back to zero.
          If P0.X < 0.01 Then
            target.SetTaper(P0.Y, 0.0)
          ElseIf P0.X > 0.99 Then
            target.SetTaper(0.0, P0.Y)
          Else
            target.SetTaper(0.0, P0, 0.0)
          End If
          If Me.Width Is Nothing Then target.Width = P0.Y * 0.5

          Exit Sub
      End Select

      ' use the left-most & right-most point with maximum height as terminal points
      Dim P0D As New Point2d(1.0, 0)
      ' Unlike TryGetTaperPoints, the seeds sit at X = 1 and X = 0, so a point replaces the left
      ' seed only when its X is below 1, or equal with greater height, and the right seed only
      ' when its X is above 0, or equal with greater height.
      Dim P1D As New Point2d(0, 0)
      For Each pD As Point2d In points
        If pD.X < P0D.X Then
          P0D = pD
        ElseIf pD.X = P0D.X Then
          If pD.Y > P0D.Y Then P0D = pD
        End If
        If pD.X > P1D.X Then
          P1D = pD
        ElseIf pD.X = P1D.X Then
          If pD.Y > P1D.Y Then P1D = pD
        End If
      Next

      ' prefer the highest point between terminal points
      Dim PXD As New Point2d(Double.NaN, Double.NegativeInfinity)
      For Each pD As Point2d In points
        If pD.X <= P0D.X OrElse pD.X >= P1D.X Then Continue For
        If pD.Y <= PXD.Y Then Continue For
        PXD = pD
      Next

      ' interpolate values based on rhino's calculations
      Dim midXD As Point2d, midHeightD As Point2d
      midXD = If(Double.IsNaN(PXD.X), P1D, PXD)
      midHeightD = If(Double.IsNaN(PXD.X), P0D, PXD)
      Dim startY As Double = Math.Max(0, Lerp(P0D.Y, midXD.Y, Prel(P0D.X, midXD.X, 0.0)))
      Dim endY As Double = Math.Max(0, Lerp(midHeightD.Y, P1D.Y, Prel(midHeightD.X, P1D.X, 1.0)))

      ' use values or accept the default
      If PXD.IsValid Then
        If PXD.X < 0.01 Then PXD = New Point2d(1 / 100, Math.Max(0, Lerp(startY, PXD.Y, Prel(0.0, PXD.X, 0.01))))
        If PXD.X > 0.99 Then PXD = New Point2d(99 / 100, Math.Max(0, Lerp(PXD.Y, endY, Prel(PXD.X, 1.0, 0.99))))
        target.SetTaper(startY, PXD, endY)
      Else
        ' With no interior point the taper runs straight from startY to endY.
        target.SetTaper(startY, endY)
      End If
      ' Mean of the end heights: startY 1 and endY 5 give a width of 3.
      If Me.Width Is Nothing Then target.Width = startY * 0.5 + endY * 0.5
    End Sub

    ''' <summary>
    ''' Linear interpolation written from whichever end is nearer to t; both forms describe the same
    ''' line and each returns its anchor exactly at t = 0 or t = 1. t outside [0, 1] extrapolates.
    ''' </summary>
    Private Shared Function Lerp(x As Double, y As Double, t As Double) As Double
      Return If(t < 1 / 2, x + t * (y - x), y + (1 - t) * (x - y))
    End Function

    ''' <summary>
    ''' Inverse of Lerp, giving where t lies with x at 0 and y at 1. Equal x and y return 0 instead
    ''' of dividing by zero, so a degenerate span takes its first value.
    ''' </summary>
    Private Shared Function Prel(x As Double, y As Double, t As Double) As Double
      Return If(x = y, 0, (t - x) / (y - x))
    End Function

    ''' <summary>
    ''' Numbers become pixel or model-unit widths named after their value; anything else goes to the
    ''' generic ModelContent cast. GetType is called first, so source must not be Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelLinetype
      Dim sourceType As Type = source.GetType

      If GetType(GH_Integer).IsAssignableFrom(sourceType) Then
        ' Integers name the result 'N px', so 3 gives '3 px' with width 3 in pixels.
        Return New Attributes With {
          .Path = String.Format("{0} px", DirectCast(source, GH_Integer).Value),
          .Width = DirectCast(source, GH_Integer).Value,
          .WidthUnits = ModelUnitSystem.Value.[Pixels]
        }

      ElseIf GetType(Int32).IsAssignableFrom(sourceType) Then
        Return New Attributes With {
          .Path = String.Format("{0} px", CType(source, Int32)),
          .Width = CType(source, Int32),
          .WidthUnits = ModelUnitSystem.Value.[Pixels]
        }

      ElseIf GetType(GH_Number).IsAssignableFrom(sourceType) Then
        ' Real numbers are rounded to three decimals for both name and width: 0.12345 gives '0.123
        ' units' and width 0.123.
        Return New Attributes With {
          .Path = String.Format("{0:F3} units", DirectCast(source, GH_Number).Value),
          .Width = Math.Round(DirectCast(source, GH_Number).Value, 3),
          .WidthUnits = ModelUnitSystem.Value.[ModelUnits]
        }

      ElseIf GetType(Double).IsAssignableFrom(sourceType) Then
        Return New Attributes With {
          .Path = String.Format("{0:F3} units", CType(source, Double)),
          .Width = Math.Round(CType(source, Double), 3),
          .WidthUnits = ModelUnitSystem.Value.[ModelUnits]
        }

      Else
        Return ModelContent.Cast(Of Attributes, ModelLinetype)(source)
      End If
    End Function

    ''' <summary>
    ''' Bakes by pushing this linetype with a bake context, then parses the reported external id as
    ''' a Guid and tracks the component found. None pushes as the empty Guid, so baking it returns
    ''' False.
    ''' </summary>
    Private Function IGH_BakeAwareData_BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid content is baked only when the user setting allows it.
      If Not Me.IsValid AndAlso Not Grasshopper.CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      Dim PC As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)
      Dim externalId As String = Nothing

      If Not Me.PushContent(PC, externalId) Then Return False

      If Guid.TryParse(externalId, obj_guid) Then ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      Return obj_guid <> System.Guid.Empty
    End Function

    ''' <summary>
    ''' Only a known runtime id is reported as a reference.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub

    ''' <summary>
    ''' Resolves the linetype to use when pushing content that refers to it: None gives Nothing,
    ''' custom linetypes become a detached Linetype not added to the document, and others must be
    ''' referenced into the target document and found there by id.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelLinetype) As Rhino.DocObjects.Linetype
      Dim externalId As String = Nothing
      If value Is Nothing OrElse value.IsNone Then Return Nothing
      If value.IsCustom Then Return value.ToLinetype()

      Dim value_guid As Guid
      If context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, value_guid) Then Return context.Target.Linetypes.FindId(value_guid)

      ' On failure an error is reported on the context and Nothing is returned.
      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Draws a preview swatch: a white background and a black star produced by applying this
    ''' linetype to a star curve and filling the resulting outlines, inset by a tenth of the smaller
    ''' side on each edge.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
      If Not Me.IsValid Then Return False

      Dim fillBrushColor = Color.White
      Dim linetypeColor = Color.Black
      ' Half a pixel at 96 DPI, scaled with the surface DPI: 144 DPI gives 0.75.
      Dim px As Single = graphics.DpiX / 96.0F * 0.5F
      Dim previewBounds = area

      Using backgroundBrush = New SolidBrush(Color.FromArgb(alpha, fillBrushColor))
        graphics.FillRectangle(backgroundBrush, previewBounds)
      End Using

      Using outlinePen = New System.Drawing.Pen(Color.FromArgb(alpha, linetypeColor), px)
        outlinePen.StartCap = ToLineCap(CapStyle)
        outlinePen.EndCap = ToLineCap(CapStyle)
        outlinePen.LineJoin = ToLineJoin(JoinStyle)
        Using sampleBrush = New SolidBrush(Color.FromArgb(alpha, linetypeColor))
          Dim sampleSize = Math.Min(CInt(previewBounds.Width), CInt(previewBounds.Height)) / 5.0
          Using previewCurve = CreateStarPreviewCurve(CInt(previewBounds.Width), CInt(previewBounds.Height))
            Using previewLinetype = ToLinetype()
              ' The preview copy gets width units None, which GetUnitSystem maps to Pixels,
              ' whatever unit the attributes carry.
              previewLinetype.WidthUnits = UnitSystem.None

              Dim segmentCount = previewLinetype.SegmentCount
              ' Multi-segment patterns are rescaled when 50 / total falls outside [5, 50], that is
              ' when the total exceeds 10 or is below 1; every segment is then scaled so the total
              ' becomes 10. A total of 20 is halved, while totals of 4 or 10 stay as they are.
              If segmentCount > 1 Then
                Dim totalLength = 0.0
                For i = 0 To segmentCount - 1
                  Dim segmentLength As Double, segmentVisible As Boolean
                  previewLinetype.GetSegment(i, segmentLength, segmentVisible)
                  totalLength += segmentLength
                Next

                If totalLength > 0 Then
                  Dim factor = 50.0 / totalLength
                  If factor < 5 OrElse factor > 50.0 Then
                    factor = 10.0 / totalLength
                    For i = 0 To segmentCount - 1
                      Dim segmentLength As Double, segmentVisible As Boolean
                      previewLinetype.GetSegment(i, segmentLength, segmentVisible)
                      previewLinetype.SetSegment(i, factor * segmentLength, segmentVisible)
                    Next
                  End If
                End If
              End If

              Dim existingTransform = graphics.Transform
              Try
                ' Shifts drawing by half the margin while the geometry is built for the bounds
                ' shrunk by the whole margin, which centres it; Finally restores the caller's
                ' transform even if drawing throws.
                graphics.TranslateTransform(CSng(previewBounds.X + sampleSize / 2), CSng(previewBounds.Y + sampleSize / 2))
                For Each previewGeometry In DrawingUtilities.CreateCurvePreviewGeometry(previewCurve, previewLinetype, CInt(previewBounds.Width - sampleSize), CInt(previewBounds.Height - sampleSize))
                  ' The last point of each outline is dropped before filling, outlines with two or
                  ' fewer remaining points are skipped, and winding fill keeps overlapping parts
                  ' solid.
                  Dim points = previewGeometry.Take(previewGeometry.Length - 1).Select(Function(v) New PointF(v.X, v.Y)).ToArray()
                  If points.Length > 2 Then graphics.FillPolygon(sampleBrush, points, Drawing2D.FillMode.Winding)
                Next
              Finally
                graphics.Transform = existingTransform
              End Try
            End Using
          End Using
        End Using
      End Using

      Return True
    End Function

    ''' <summary>
    ''' Anything unset or unmatched maps to a round cap.
    ''' </summary>
    Private Shared Function ToLineCap(style As LineCapStyle?) As Drawing2D.LineCap
      Select Case style
        Case LineCapStyle.Round
          Return Drawing2D.LineCap.Round
        Case LineCapStyle.Flat
          Return Drawing2D.LineCap.Flat
        Case LineCapStyle.Square
          Return Drawing2D.LineCap.Square
        Case Else
          Return Drawing2D.LineCap.Round
      End Select
    End Function

    ''' <summary>
    ''' Anything unset or unmatched maps to a round join.
    ''' </summary>
    Private Shared Function ToLineJoin(style As LineJoinStyle?) As Drawing2D.LineJoin
      Select Case style
        Case LineJoinStyle.Round
          Return Drawing2D.LineJoin.Round
        Case LineJoinStyle.Miter
          Return Drawing2D.LineJoin.Miter
        Case LineJoinStyle.Bevel
          Return Drawing2D.LineJoin.Bevel
        Case Else
          Return Drawing2D.LineJoin.Round
      End Select
    End Function

    ''' <summary>
    ''' Builds a closed ten-vertex star alternating the outer radius, half the smaller side, with
    ''' half of it, starting at the top; a 100 by 100 area gives radii 50 and 25. Scale works about
    ''' the world origin, so the result has total length 110 but is no longer centred on (cx, cy).
    ''' </summary>
    Private Shared Function CreateStarPreviewCurve(width As Integer, height As Integer) As Rhino.Geometry.PolylineCurve
      Dim cx = CDbl(width) / 2.0
      Dim cy = CDbl(height) / 2.0
      Dim rOuter = CDbl(Math.Min(width, height)) / 2.0
      Dim rInner = rOuter * 0.5
      Dim n = 10
      Dim dTheta = 2 * Math.PI / n
      Dim startTheta = Math.PI / 2.0

      Dim pts As New List(Of Rhino.Geometry.Point3d)
      For i As Int32 = 0 To n - 1
        Dim theta = startTheta + i * dTheta
        Dim rr = If(i Mod 2 = 0, rOuter, rInner)
        Dim x = cx + rr * Math.Cos(theta)
        Dim y = cy + rr * Math.Sin(theta)
        pts.Add(New Rhino.Geometry.Point3d(x, y, 0))
      Next
      ' Repeating the first point closes the polyline.
      pts.Add(pts(0))

      Dim star = New Rhino.Geometry.PolylineCurve(pts)
      Dim length = star.GetLength()
      star.Scale(110.0 / length)
      Return star
    End Function

#Region "Content Enabler"
    ''' <summary>
    ''' Document side of linetype content, registered through SharedContentEnabler for the Rhino
    ''' Linetype type.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelLinetype, Linetype)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Rhinoceros.ContentType.Linetypes
        End Get
      End Property

      ''' <summary>
      ''' Pushes a linetype into context.Target and reports the document id in braces through
      ''' externalId. None and Continuous are answered without touching the table; otherwise a
      ''' linetype is found by id, then by path, undeleted if needed or added, and rewritten only
      ''' when modification is allowed or the linetype is new.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelLinetype, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        ' Handle the special case of popup choice for 'None'.
        If modelContent.IsNone Then
          externalId = String.Format("{{{0}}}", System.Guid.Empty)
          Return True
        End If

        Dim value_modify As Boolean
        Dim value_locate As Boolean
        Dim value_path As ModelContentName
        Dim value_guid As Guid?
        Dim value_content As Rhino.DocObjects.Linetype
        If modelContent.Id = ModelLinetype.Continuous.Id OrElse
           modelContent.Path = ModelLinetype.Continuous.Path Then
          ' Continuous, matched by id or path, reports its own id and is never written.
          externalId = String.Format("{{{0}}}", ModelLinetype.Continuous.Id)
          Return True
        End If

        value_modify = context.Permisions.HasFlag(PushContentPermissions.Modify)
        ' Locating by runtime id is only attempted when permitted and the batch for this content
        ' type is default.
        value_locate = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso
                    context.Batch(ContentType).IsDefault

        ' Ensure content has a path.
        If modelContent.Path.IsDefaultOrEmpty Then
          Return context.Warning($"{modelContent.TypeName} is unnamed")
        End If

        ' Get full path.
        value_path = context.Path(modelContent)

        ' Ensure path is valid.
        If Not Rhino.DocObjects.ModelComponent.IsValidComponentName(value_path) Then
          Return context.Warning($"'{value_path}' is not a valid {modelContent.TypeName} name.")
        End If

        ' Find a suitable Unique Identifier to use.
        value_guid = If(value_locate, modelContent.RuntimeId(context.Target), Nothing)
        ' Without locate the Guid stays unset and lookup goes by path only.
        value_content = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          ' First attempt to locate content by unique identifier.
          If value_guid.HasValue Then
            ' An empty located id ends the push as a failure.
            If value_guid.Value = System.Guid.Empty Then Return False
            value_content = TryCast(context.Target.Manifest.FindId(value_guid.Value, Rhino.DocObjects.ModelComponentType.LinePattern), Rhino.DocObjects.Linetype)
            ' A component with a negative index is not a table entry and counts as not found.
            If value_content IsNot Nothing AndAlso value_content.Index < 0 Then value_content = Nothing
          End If

          ' Second attempt to locate content by path.
          If value_content Is Nothing Then
            If value_path.IsDefaultOrEmpty Then Return False

            ' The continuous name maps to the table's index -1 entry rather than a manifest
            ' lookup.
            If value_path = context.Target.Linetypes.ContinuousLinetypeName Then
              value_content = context.Target.Linetypes(-1)

            Else
              value_content = TryCast(context.Target.Manifest.FindName(value_path, Rhino.DocObjects.ModelComponentType.LinePattern, System.Guid.Empty), Rhino.DocObjects.Linetype)

            End If

          ElseIf value_content.IsDeleted Then
            ' Reached only when the id lookup found a deleted linetype; recovering it needs Add
            ' permission.
            If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False

            Dim deletedName = value_content.DeletedName
            ' Undelete is refused when a live linetype already uses the deleted name.
            If context.Target.Manifest.FindName(deletedName, Rhino.DocObjects.ModelComponentType.LinePattern, System.Guid.Empty) IsNot Nothing Then Return False
            If Not context.Target.Linetypes.Undelete(value_content.Index) Then Return context.Error($"Failed to recover linetype '{deletedName}'")

            ' Content is now live again.
            value_modify = True
            ' A fresh Linetype with the recovered index, id and name; with value_modify forced,
            ' the modify step below writes the full pattern over it.
            value_content = New Rhino.DocObjects.Linetype With {.Index = value_content.Index, .Id = value_content.Id, .Name = deletedName}
            TrackContent(value_content, context.TrackingId)
          End If

        Else

          ' Without Find permission a numbered name is always generated: 'Dashed' becomes 'Dashed
          ' (1)', or 'Dashed (2)' when that name already exists.
          value_path = If(value_path.IsDefaultOrEmpty, CType("Linetype", ModelContentName), value_path)
          Dim pathCounter As Integer = 0
          Dim nextPath As String
          Do
            pathCounter += 1
            nextPath = $"{value_path} ({pathCounter})"
          Loop While context.Target.Linetypes.FindName(nextPath) IsNot Nothing
          value_path = CType(nextPath, ModelContentName)

        End If

        ' Create a new one, if required.
        If value_content Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' Uses the located Guid when there is one, otherwise a new Guid.
          value_content = New Rhino.DocObjects.Linetype With {.Id = If(value_guid.HasValue, value_guid.GetValueOrDefault(), System.Guid.NewGuid()), .Name = value_path}
          ' The placeholder is a solid segment. value_modify is set so the real pattern is written
          ' by the modify step below.
          value_content.SetSegments({1.0})

          Dim index As Integer = context.Target.Linetypes.Add(value_content)
          If index < 0 Then Return False
          value_modify = True
          ' Re-read from the table so later steps work on the document's copy, then tracked under
          ' this push's tracking id.
          value_content = context.Target.Linetypes(index)
          TrackContent(value_content, context.TrackingId)

        End If
        If value_content Is Nothing Then
          ' Nothing found or added: reports '{}' and fails.
          externalId = "{}"
          Return False
        End If

        ' Only modify content if it has been newly created or the modification is explicitly allowed.
        If value_modify Then
          ' Reference linetypes are never rewritten: a non-primary push just reports their id and
          ' a primary one fails.
          If value_content.IsReference Then
            If Not context.Primary Then
              externalId = $"{{{value_content.Id}}}"
              Return True
            End If

            Return False
          End If

          ' Linetypes tracked under this tracking id compare with DefaultEquivalence, others with
          ' AlikeEquivalence; equivalent attributes skip the write and report the existing id.
          Dim comparer As IEquivalenceComparer = If(IsContentTracked(value_content, context.TrackingId), EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
          If comparer.Equivalents(modelContent.Attribs, CType(value_content, ModelLinetype).Attribs) Then
            externalId = $"{{{value_content.Id}}}"
            Return True
          End If

          Dim index = value_content.Index
          ' Tracked linetypes are rebuilt from a new Linetype, dropping old settings, while
          ' untracked ones are updated in place so settings these attributes leave unset are kept;
          ' the name is then forced to the resolved path.
          value_content = modelContent.ToLinetype(If(IsContentTracked(value_content, context.TrackingId), Nothing, value_content))
          value_content.Name = value_path
          ' Modify runs with quiet set to True, and a failed modify fails the push.
          If Not context.Target.Linetypes.Modify(value_content, index, True) Then Return False

          ' Re-sync existing content with document.
          value_content = context.Target.Linetypes(index)
        End If

        ' Wraps the id in braces, a form Guid.TryParse accepts when baking reads it back.
        externalId = $"{{{If(value_content Is Nothing, Nothing, CType(value_content.Id, Guid?))}}}"
        Return value_content IsNot Nothing
      End Function
    End Class
#End Region

  End Class
End Namespace
