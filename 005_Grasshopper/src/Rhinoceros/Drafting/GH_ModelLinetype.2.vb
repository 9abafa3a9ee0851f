Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Utility
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.UI

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Implements Grasshopper data interface for Rhino's <see cref="Linetype"/> model content.
  ''' </summary>
  <TypeName("Model Linetype")>
  <TypeDescription("Rhino model linetype")>
  Public NotInheritable Class GH_ModelLinetype
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

    #Region "Data"

    ''' <summary>
    ''' Returns a clone so callers cannot change this instance's attributes.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    Shared ReadOnly _DefaultAttribs As New Attributes()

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
    Public ReadOnly Property WidthUnits As GH_ModelUnitSystem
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

    #End Region

    #Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of <see cref="GH_ModelLinetype"/> class with
    ''' default attributes.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of <see cref="GH_ModelLinetype"/> class without
    ''' document specific information.
    ''' </summary>
    ''' <param name="attributes">Model attributes.</param>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of <see cref="GH_ModelLinetype"/> class using default attributes,
    ''' and bound to a specific persistent instance <see cref="Guid"/>.
    ''' </summary>
    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of <see cref="GH_ModelLinetype"/> class using
    ''' the attributes from the given linetype.
    ''' </summary>
    Public Sub New(linetype As Linetype)
      ' From throws when the linetype has no document; the overload below takes one explicitly.
      MyBase.New(Attributes.From(linetype))
    End Sub

    ''' <summary>
    ''' Initializes a new instance of <see cref="GH_ModelLinetype"/> class using
    ''' the attributes from the given linetype.
    ''' </summary>
    Public Sub New(linetype As Linetype, document As RhinoDoc)
      MyBase.New(Attributes.From(linetype, document))
    End Sub

    #End Region

    #Region "Methods"

    Public Shared Function FromIndex(document As RhinoDoc, index As Integer) As GH_ModelLinetype
      ' -1 maps to Continuous, and an index past the end of the table gives Nothing.
      If index = -1 Then
        Return Continuous
      ElseIf index < document.Linetypes.Count Then
        Return CType(document.Linetypes(index), GH_ModelLinetype)
      Else
        Return Nothing
      End If
    End Function

    Public Shared ReadOnly Property Continuous As GH_ModelLinetype
      Get
        Return _Continuous
      End Get
    End Property
    ''' <summary>
    ''' SubPushContent checks this fixed Id to answer Continuous without touching the table.
    ''' </summary>
    Shared ReadOnly _Continuous As GH_ModelLinetype = New Attributes() With {
     .Id = New Guid("{3999BED5-78EE-4d73-A059-032224C6FD55}"),
     .FullName = "Continuous"
    }

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelLinetype
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelLinetype(attributes)
    End Operator

    Public Shared Widening Operator CType(name As String) As GH_ModelLinetype
      Return CType(CType(name, Attributes), GH_ModelLinetype)
    End Operator

    Public Shared Widening Operator CType(linetype As Linetype) As GH_ModelLinetype
      Return CType(Attributes.From(linetype), GH_ModelLinetype)
    End Operator

    ''' <summary>
    ''' Maps Unset to DocumentUnits, None to Pixels and CustomUnits to Meters. SetUnitSystem applies
    ''' the reverse for the first two.
    ''' </summary>
    Private Shared Function GetUnitSystem(lt As Linetype) As GH_ModelUnitSystem
      Dim units = lt.WidthUnits

      ' DefaultUnits => DocumentUnits.
      If units = UnitSystem.Unset Then
        Return GH_ModelUnitSystem.DocumentUnits
      End If

      ' Pixels.
      If units = UnitSystem.None Then
        Return GH_ModelUnitSystem.Pixels
      End If

      ' Rhino and RhinoInside model ui must agree on this part of the unit system.
      If units = UnitSystem.CustomUnits Then
        Return GH_ModelUnitSystem.Meters
      End If

      Return CType(units, GH_ModelUnitSystem)
    End Function
    Private Shared Sub SetUnitSystem(lt As Linetype, mus As GH_ModelUnitSystem, <Out> ByRef factor As Double)

      ' factor is set here and ToLinetype multiplies width values by it.
      Dim us = mus.ToNonCustomUnitSystem(factor)

      ' Pixels.
      If us = UnitSystem.None Then
        lt.WidthUnits = UnitSystem.None

        ' DocumentUnits => DefaultUnits.
      ElseIf us = UnitSystem.Unset Then
        lt.WidthUnits = UnitSystem.Unset

        ' Rhino and RhinoInside model ui must agree on this part of the unit system.
      ElseIf us = UnitSystem.CustomUnits Then
        lt.WidthUnits = UnitSystem.Meters

      Else
        lt.WidthUnits = us
      End If
    End Sub

    Friend Function ToLinetype(Optional target As Linetype = Nothing) As Linetype

      Dim att = Attribs
      ' A blank name yields Nothing instead of an unnamed linetype.
      If String.IsNullOrWhiteSpace(att?.FullName) Then Return Nothing

      If target Is Nothing Then
        target = New Linetype()
      End If

      target.Name = att.FullName

      If att.Segments IsNot Nothing Then
        target.SetSegments(att.Segments)
      End If

      If att.CapStyle.HasValue Then
        target.LineCapStyle = att.CapStyle.Value
      End If

      If att.JoinStyle.HasValue Then
        target.LineJoinStyle = att.JoinStyle.Value
      End If

      ' lf is the factor reported when the width units are turned into a non-custom system. It
      ' scales the width and the taper Y values, but not taper X, which is a 0 to 1 position.
      Dim lf As Double = 1.0
      If att.WidthUnits IsNot Nothing Then
        SetUnitSystem(target, att.WidthUnits, lf)
      ElseIf att.Width.HasValue OrElse att.TaperPoints IsNot Nothing Then
        target.WidthUnits = UnitSystem.Unset
      End If

      If att.Width.HasValue Then
        target.Width = att.Width.Value * lf
      End If

      If att.TaperPoints IsNot Nothing Then
        SetTaperPoints(target, att.TaperPoints.Select(Function(point) New Point2d(point.X, point.Y * lf)).ToArray)
      End If

      Return target
    End Function
    Private Sub SetTaperPoints(linetype As Linetype, points() As Point2d)
      If points Is Nothing Then Return

      Dim pts = points.Length
      ' An empty array clears the taper, while Nothing leaves the existing taper as it is.
      If pts = 0 Then
        linetype.RemoveTaper()
        Return
      End If

      ' A single point is taken as a start width below X 0.01 and an end width above 0.99.
      ' Anywhere else it is a peak between zero-width ends.
      If pts = 1 Then
        Dim pt = points(0)
        If pt.X < 0.01 Then
          linetype.SetTaper(pt.Y, 0)
        ElseIf pt.X > 0.99 Then
          linetype.SetTaper(0, pt.Y)
        Else
          linetype.SetTaper(0, pt, 0)
        End If

        If Width Is Nothing Then
          linetype.Width = pt.Y * 0.5
        End If

        Return
      End If

      ' view ends as the leftmost point and gnd as the rightmost; on equal X the higher Y wins.
      ' Starting at (1, 0) and (0, 0) lets any point in [0, 1] replace them.
      Dim view = New Point2d(1, 0)
      Dim gnd = New Point2d(0, 0)

      For Each pt In points
        If pt.X < view.X Then
          view = pt
        ElseIf pt.X = view.X Then
          If pt.Y > view.Y Then view = pt
        End If

        If pt.X > gnd.X Then
          gnd = pt
        ElseIf pt.X = gnd.X Then
          If pt.Y > gnd.Y Then gnd = pt
        End If
      Next

      ' eye is the highest point lying strictly between the outermost two. A NaN X marks that none
      ' was found, which also makes eye.IsValid false below.
      Dim eye = New Point2d(Double.NaN, Double.NegativeInfinity)
      For Each pt In points
        If pt.X <= view.X OrElse pt.X >= gnd.X Then Continue For
        If pt.Y > eye.Y Then eye = pt
      Next

      Dim [start] = If(Double.IsNaN(eye.X), gnd, eye)
      Dim [end] = If(Double.IsNaN(eye.X), view, eye)

      ' h and g extend the outer segments to X = 0 and X = 1, clamped at zero. Example: for (0.2,
      ' 2), (0.5, 4), (0.8, 2), Prel gives t = -0.667 and h = 0.667, and likewise g = 0.667, so
      ' the taper runs 0.667 to 4 at 0.5 and back to 0.667.
      Dim h = Math.Max(0, Lerp(view.Y, [start].Y, Prel(view.X, [start].X, 0)))
      Dim g = Math.Max(0, Lerp([end].Y, gnd.Y, Prel([end].X, gnd.X, 1)))

      If eye.IsValid Then
        ' A middle point closer than 0.01 to either end is moved to 0.01 or 0.99, with its Y read
        ' off the line towards that end width.
        If eye.X < 0.01 Then eye = New Point2d(0.01, Math.Max(0, Lerp(h, eye.Y, Prel(0, eye.X, 0.01))))
        If eye.X > 0.99 Then eye = New Point2d(0.99, Math.Max(0, Lerp(eye.Y, g, Prel(eye.X, 1, 0.99))))

        linetype.SetTaper(h, eye, g)
      Else
        linetype.SetTaper(h, g)
      End If

      ' A width set explicitly in ToLinetype is kept. Otherwise the width becomes the mean of the
      ' end widths, 0.667 in the example above.
      If Width Is Nothing Then
        linetype.Width = (h * 0.5) + (g * 0.5)
      End If
    End Sub
    ''' <summary>
    ''' Evaluates at parameter t on the x to y span. For example, Lerp(2, 4, -0.667) = 0.667.
    ''' </summary>
    Public Shared Function Lerp(x As Double, y As Double, t As Double) As Double
      If x = y Then Return x
      Return (x * (1.0 - t)) + (y * t)
    End Function
    ''' <summary>
    ''' Gives the parameter at which t falls on the x to y span. For example, Prel(0.2, 0.5, 0) =
    ''' -0.667. Both helpers return x when x equals y.
    ''' </summary>
    Public Shared Function Prel(x As Double, y As Double, t As Double) As Double
      If x = y Then Return x
      Return (t - x) / (y - x)
    End Function

    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid content is baked only when the user agrees.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then
        Return False
      End If

      Dim context = PushContentContext.Bake.Content(doc, att)

      Dim externalId As String = Nothing
      If ModelContentExtension.PushContent(Me, context, externalId) Then
        obj_guid = Guid.Parse(externalId)
      End If

      ' obj_guid stays empty when the push fails or reports an empty id, so the result also
      ' signals failure.
      Return obj_guid <> Guid.Empty
    End Function

    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLinetype) As Linetype
      Dim externalId As String = Nothing
      Dim linetypeId As Guid
      ' Nothing maps to the target entry at index -1, the same index FromIndex treats as
      ' Continuous.
      If value Is Nothing Then
        Return context.Target.Linetypes(-1)
      ElseIf context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, linetypeId) Then
        Return context.Target.Linetypes.FindId(linetypeId)
      Else
        Return Nothing
      End If
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = New ModelContentEnabler()
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLinetype)

      Protected Overrides Function SubPushContent(
        modelContent As GH_ModelLinetype, context As PushContentContext, <Out> ByRef externalId As String) As Boolean

        ' Add is alwys true for model conent creation and update.
        Dim add As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        ' The 'fullName' holds the name we want the incoming 'linetype' to have within Rhino.
        Dim fullName$ = modelContent.FullName

        ' Find 'index' variable holds the index of the Rhino content with the same 'instanceGuid'.
        Dim linetype As Linetype = Nothing
        ' -1 means no existing linetype was found, and the creation step below keys on it.
        Dim index = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          ' Try to find the same instance ground by Id.
          If add AndAlso modelContent.Id.HasValue Then

            ' Not a valid instanceGuid?.
            If modelContent.Id.Value = Guid.Empty Then
              ' An empty Id cannot identify anything, so the push fails.
              Return False
            End If

            ' Continuous override.
            If modelContent.Id.Value = Continuous.Id Then
              externalId = Continuous.Id.ToString()
              Return True
            End If

            ' Try to find the same instance ground by Id.
            linetype = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.Linetype), Linetype)
            index = If(linetype Is Nothing, -1, linetype.Index)

            ' Check if it's deleted.
            If index >= 0 AndAlso linetype.IsDeleted Then

              ' Return failure if an item with the same name already exists.
              If context.Target.Manifest.FindName(linetype.DeletedName, ModelComponentType.Linetype, Guid.Empty) IsNot Nothing Then
                ' The deleted linetype's name is already in use, so undeleting it would clash; the
                ' push fails instead.
                Return False
              End If

              ' Otherwise; Try to undelete to it.
              If Not context.Target.Linetypes.Undelete(index) Then
                Return False
              End If

              TrackContent(linetype, context.TrackingId)
              ' After an undelete the incoming attributes are always applied below.
              add = True

              ' Since it may not modifiable, create a shallow copy to pass to 'update'.
              Dim copy = New Linetype()
              ' Only Index, Id and Name are copied; ToLinetype fills in the rest before Modify.
              copy.Index = linetype.Index
              copy.Id = linetype.Id
              copy.Name = linetype.Name
              linetype = copy
            End If
          Else

            ' Is it empty?
            If String.IsNullOrWhiteSpace(fullName) Then
              Return False
            End If

            ' Continuous override.
            If fullName = context.Target.Linetypes.ContinuousLinetypeName Then
              ' Continuous is also matched by name and is never added or modified.
              externalId = Continuous.Id.ToString()
              Return True
            End If

            ' Find by name.
            linetype = TryCast(context.Target.Manifest.FindName(fullName, ModelComponentType.Linetype, Guid.Empty), Linetype)
            index = If(linetype Is Nothing, -1, linetype.Index)
          End If
        Else

          ' Ensure correct name.
          fullName = If(String.IsNullOrWhiteSpace(fullName), "Linetype", fullName)

          ' Ensure unique Name.
          Dim uniqueNumber = 0
          Dim uniqueName As String
          ' A number is always appended, starting at 1. "Dashed" becomes "Dashed (1)", or "Dashed
          ' (2)" if that name exists.
          Do
            uniqueNumber += 1
            uniqueName = $"{fullName} ({uniqueNumber})"
          Loop While context.Target.Linetypes.FindName(uniqueName) IsNot Nothing
          fullName = uniqueName
        End If

        ' We must create a new one.
        If index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then

          ' The incoming Id is kept when there is one, so later lookups by Id find this linetype.
          Dim lt = New Linetype() With {.Id = If(modelContent.Id, Guid.NewGuid())}
          lt.Name = fullName
          ' A single-segment placeholder pattern; the incoming attributes overwrite it in the
          ' Modify step below when they differ.
          lt.SetSegments({1.0})

          index = context.Target.Linetypes.Add(lt)

          If index < 0 Then
            Return False
          End If

          ' Add is always true during creation wether CADObject already exists or not.
          add = True
          linetype = context.Target.Linetypes(index)
          TrackContent(linetype, context.TrackingId)
        End If

        ' Modify existing instanced only if the incoming content is diferent.
        If index >= 0 Then
          ' Modify runs only when add is set and the attributes differ, so pushing identical
          ' content leaves the document unchanged.
          If add AndAlso Not modelContent.Attribs.Equals(Attributes.From(linetype, context.Target)) Then

            ' We create a CADObject from the incoming Model Comonent, manually
            ' preserving the Id of the linetype being replaced.
            linetype = modelContent.ToLinetype(linetype)
            ' ToLinetype takes the name from FullName; this restores the resolved name, which
            ' differs when a number was appended.
            linetype.Name = fullName

            If Not context.Target.Linetypes.Modify(linetype, index, True) Then
              Return False
            End If
          End If
        End If

        ' With no match and no Add permission, this still returns True with an empty Guid.
        externalId = If(index < 0, Guid.Empty, context.Target.Linetypes(index).Id).ToString()
        Return True
      End Function
    End Class

    #End Region

    #Region "Nested types"

    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Sub New()
      End Sub

      Public Overrides Function ToDetails() As String

        Dim widthSymbol = "px"
        ' The width symbol falls back to "px" when units are missing or based on Unset.
        If Not (WidthUnits Is Nothing OrElse WidthUnits.BaseSystem = UnitSystem.Unset) Then
          widthSymbol = WidthUnits.Symbol
        End If
        Dim details As New List(Of String)()
        If Segments IsNot Nothing AndAlso Segments.Count > 0 Then
          details.Add($"Segments = {String.Join(",", Segments)}")
        End If
        If CapStyle IsNot Nothing Then
          details.Add($"Cap Style = {CapStyle}")
        End If
        If JoinStyle IsNot Nothing Then
          details.Add($"Join Style = {JoinStyle}")
        End If
        If Width IsNot Nothing Then
          details.Add($"Width = {GH_Format.FormatDouble(Width.Value)} {widthSymbol}")
        End If
        If TaperPoints IsNot Nothing AndAlso TaperPoints.Count > 0 Then
          For i As Integer = 0 To TaperPoints.Count - 1
            details.Add($"Taper Width = {GH_Format.FormatDouble(TaperPoints(i).Y)} {widthSymbol} at position {GH_Format.FormatDouble(TaperPoints(i).X)}")
          Next
        End If
        If WidthUnits IsNot Nothing Then details.Add($"Width Units = {WidthUnits.DisplayName}")

        ' Each entry is indented by two spaces, and blank entries are skipped.
        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      Public Property Segments As Double()
        Get
          Return _Segments
        End Get
        Set(value As Double())
          _Segments = value
        End Set
      End Property
      Dim _Segments() As Double

      Public Property CapStyle As LineCapStyle?
        Get
          Return _CapStyle
        End Get
        Set(value As LineCapStyle?)
          _CapStyle = value
        End Set
      End Property
      Dim _CapStyle As LineCapStyle?
      Public Property JoinStyle As LineJoinStyle?
        Get
          Return _JoinStyle
        End Get
        Set(value As LineJoinStyle?)
          _JoinStyle = value
        End Set
      End Property
      Dim _JoinStyle As LineJoinStyle?

      Public Property Width As Double?
        Get
          Return _Width
        End Get
        Set(value As Double?)
          _Width = value
        End Set
      End Property
      Dim _Width As Double?
      Public Property WidthUnits As GH_ModelUnitSystem
        Get
          Return _WidthUnits
        End Get
        Set(value As GH_ModelUnitSystem)
          _WidthUnits = value
        End Set
      End Property
      Dim _WidthUnits As GH_ModelUnitSystem
      Public Property TaperPoints As Point2d()
        Get
          Return _TaperPoints
        End Get
        Set(value() As Point2d)
          If value Is Nothing Then
            _TaperPoints = Nothing
          Else
            ' X outside [0, 1] and non-finite Y are dropped. The rest is sorted by X, then by Y
            ' descending, so the same points always give the same array for Equals.
            _TaperPoints = value.
              Where(Function(point) (0.0 <= point.X AndAlso point.X <= 1.0 AndAlso
                                     Not Double.IsNaN(point.Y) AndAlso
                                     Not Double.IsInfinity(point.Y))).
              OrderBy(Function(point) point.X).
              ThenByDescending(Function(point) point.Y).
              ToArray()
          End If
        End Set
      End Property
      Dim _TaperPoints() As Point2d

      Public Overrides Function GetHashCode() As Integer
        ' Uses the same structural comparer as Equals, so equal attributes hash alike.
        Dim hasher = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
               hasher.GetHashCode(Segments) Xor
               hasher.GetHashCode(CapStyle) Xor
               hasher.GetHashCode(JoinStyle) Xor
               hasher.GetHashCode(Width) Xor
               hasher.GetHashCode(WidthUnits) Xor
               hasher.GetHashCode(TaperPoints)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean

        If Object.ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False

        ' Arrays are compared element by element, which lets SubPushContent detect unchanged
        ' content and skip Modify.
        Dim compare = StructuralComparisons.StructuralEqualityComparer
        Return (
          MyBase.Equals(other) AndAlso
          compare.Equals(Segments, other.Segments) AndAlso
          compare.Equals(CapStyle, other.CapStyle) AndAlso
          compare.Equals(JoinStyle, other.JoinStyle) AndAlso
          compare.Equals(Width, other.Width) AndAlso
          compare.Equals(WidthUnits, other.WidthUnits) AndAlso
          compare.Equals(TaperPoints, other.TaperPoints))
      End Function

      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim copy = CType(MyBase.Clone(), Attributes)
        ' The arrays are cloned again so the copy and the source never share them.
        If Segments IsNot Nothing Then
          copy.Segments = CType(copy.Segments.Clone(), Double())
        End If
        If TaperPoints IsNot Nothing Then
          copy.TaperPoints = CType(copy.TaperPoints.Clone(), Point2d())
        End If
        Return copy
      End Function
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelLinetype(Me)
      End Function

      Public Shared Widening Operator CType(name As String) As Attributes
        If name Is Nothing Then Return Nothing
        ' An invalid name throws InvalidCastException; only Nothing maps to Nothing.
        If Not ModelComponent.IsValidComponentName(name) Then
          Throw New InvalidCastException($"'{name}' is not a valid linetype name.")
        End If
        Return New Attributes() With {.FullName = name}
      End Operator
      Public Shared Function From(linetype As Linetype, Optional document As RhinoDoc = Nothing) As Attributes

        If linetype Is Nothing Then Return Nothing
        ' Throws when neither the argument nor the linetype supplies a document.
        If (If(document, ModelComponentExtensions.Document(linetype))) Is Nothing Then Throw New InvalidCastException("Input linetype has no Document")

        ' Hidden segments are stored as negative lengths, so a dash of 5 followed by a gap of 2
        ' reads {5, -2}.
        Dim segmentLengths = New Double(linetype.SegmentCount - 1) {}
        For i = 0 To linetype.SegmentCount - 1
          Dim dash = Double.MinValue
          Dim visible = True
          linetype.GetSegment(i, dash, visible)
          Dim sign As Double = If(visible, 1.0, -1.0)
          segmentLengths(i) = dash * sign
        Next

        Return New Attributes() With {
          .FullName = linetype.Name,
          .Segments = segmentLengths,
          .CapStyle = linetype.LineCapStyle,
          .JoinStyle = linetype.LineJoinStyle,
          .Width = linetype.Width,
          .WidthUnits = GetUnitSystem(linetype),
          .TaperPoints = linetype.GetTaperPoints()
        }
      End Function

      ''' <summary>
      ''' Asks the class to write its data to the <paramref name="writer"/> stream.
      ''' </summary>
      ''' <param name="writer">Writer stream to serialize data.</param>
      ''' <returns>
      ''' <see langword="true"/> on success; <see langword="false"/> on failure.
      ''' </returns>
      ''' <remarks>
      ''' Serialization functions are provided so that class instances may save their data into a .gh (text)
      ''' or .ghx (xml) archive. Each object is in charge of serializing its own data, including any
      ''' superclass data. <br/>
      ''' You only need to override the serialization routines if your class contains persistent data, that
      ''' is data that has to stay around between sessions.
      ''' </remarks>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        GH_ModelData.Write(writer, NameOf(Segments), Segments)
        GH_ModelData.Write(writer, NameOf(CapStyle), CapStyle)
        GH_ModelData.Write(writer, NameOf(JoinStyle), JoinStyle)
        GH_ModelData.Write(writer, NameOf(Width), Width)
        GH_ModelData.Write(writer, NameOf(WidthUnits), WidthUnits)
        GH_ModelData.Write(writer, NameOf(TaperPoints), TaperPoints)
        Return True
      End Function

      ''' <summary>
      ''' Asks the class to read it's data from the <paramref name="reader"/> stream.
      ''' </summary>
      ''' <param name="reader">Reader stream to de-serialize data from.</param>
      ''' <returns>
      ''' <see langword="true"/> on success; <see langword="false"/> on failure.
      ''' </returns>
      ''' <remarks>
      ''' Serialization functions are provided so that class instances may save their data into a .gh (text)
      ''' or .ghx (xml) archive. Each object is in charge of serializing its own data, including any
      ''' superclass data. <br/>
      ''' You only need to override the serialization routines if your class contains persistent data, that
      ''' is data that has to stay around between sessions.
      ''' </remarks>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Reads the same keys that WriteData writes, so the two lists must stay in step.
        If Not MyBase.ReadData(reader) Then Return False
        GH_ModelData.Read(reader, NameOf(Segments), Segments)
        GH_ModelData.Read(reader, NameOf(CapStyle), CapStyle)
        GH_ModelData.Read(reader, NameOf(JoinStyle), JoinStyle)
        GH_ModelData.Read(reader, NameOf(Width), Width)
        GH_ModelData.Read(reader, NameOf(WidthUnits), WidthUnits)
        GH_ModelData.Read(reader, NameOf(TaperPoints), TaperPoints)
        Return True
      End Function
    End Class

    #End Region
  End Class
End Namespace
