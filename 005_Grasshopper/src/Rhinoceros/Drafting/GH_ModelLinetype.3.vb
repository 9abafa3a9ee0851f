' Wraps a Rhino document linetype as Grasshopper data, compiled only when NETCOREAPP is defined.
' All settings live in a nested Attributes object, which the read-only properties expose and which
' can be built from a RhinoCommon Linetype, a name, or a number cast as start width. ToLinetype
' copies those attributes onto a RhinoCommon Linetype. The shared ModelContentEnabler pushes that
' linetype into a target document, finding it by id or name, undeleting it or adding a new one as
' the context permissions allow. Baking and PushReference both go through that push path and
' report the resulting document id.
#If NETCOREAPP Then
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Represents a model linetype.
  ''' </summary>
  <TypeName("Model Linetype")>
  <TypeDescription("Rhino model linetype")>
  Public NotInheritable Class GH_ModelLinetype
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Builds one indented line per setting that is present, skipping absent or empty ones. Widths
    ''' use the unit symbol when a unit system is set, otherwise "px", so a start width of 0.5 in
    ''' millimetres reads "  Start Width = 0.5 mm".
    ''' </summary>
    Public Overrides Function ToDetails() As String
      Dim unitSymbol As String = "px"
      If Me.Units IsNot Nothing AndAlso Me.Units.UnitSystem Then
        unitSymbol = Me.Units.Symbol
      End If

      ' Build up data list
      Dim data = New List(Of String)()

      ' Segments
      If Me.Segments IsNot Nothing AndAlso Me.Segments.Count > 0 Then
        data.Add($"Segments = {String.Join(",", Me.Segments)}")
      End If

      ' Cap Style
      If Me.CapStyle.HasValue Then
        data.Add($"Cap Style = {CapStyle.ToString()}")
      End If

      ' Join Style
      If Me.JoinStyle.HasValue Then
        data.Add($"Join Style = {JoinStyle.ToString()}")
      End If

      ' Start Width
      If Me.StartWidth.HasValue Then
        data.Add($"Start Width = {GH_Format.FormatDouble(StartWidth.Value)} {unitSymbol}")
      End If

      ' Taper Points
      If Me.TaperPoints IsNot Nothing AndAlso Me.TaperPoints.Count > 0 Then
        ' Each taper point stores its position in X and its width in Y, so each point gets its own
        ' line.
        For i As Integer = 0 To Me.TaperPoints.Count - 1
          data.Add($"Taper Width = {GH_Format.FormatDouble(Me.TaperPoints(i).Y)} {unitSymbol} at position {GH_Format.FormatDouble(Me.TaperPoints(i).X)}")
        Next
      End If

      ' End Width
      If Me.EndWidth.HasValue Then
        data.Add($"End Width = {GH_Format.FormatDouble(Me.EndWidth.Value)} {unitSymbol}")
      End If

      ' Units
      If Me.Units IsNot Nothing Then
        data.Add($"Units = {Me.Units.Name}")
      End If

      ' Every entry gets a two-space indent and the entries are joined with the platform newline;
      ' an instance with nothing set yields an empty string.
      Return String.Join(Environment.NewLine, (From x In data Where Not String.IsNullOrWhiteSpace(x) Select $"  {x}"))
    End Function

    ''' <summary>
    ''' Returns a clone, which via Attributes.Clone gets its own Segments and TaperPoints arrays, so
    ''' edits by the caller do not reach this instance.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Me.Attribs.Clone(), Attributes)
    End Function

#Region "Fields and Properties"

    ''' <summary>
    ''' Gives a typed view of the base attributes; the getter casts whatever the base holds to this
    ''' class's Attributes.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
    End Property

    ''' <summary>
    ''' One empty Attributes instance shared by the parameterless and Guid constructors and by
    ''' DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return GH_ModelLinetype._DefaultAttribs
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

    Public ReadOnly Property Units As GH_ModelUnitSystem
      Get
        Return Attribs.Units
      End Get
    End Property

    Public ReadOnly Property StartWidth As Double?
      Get
        Return Attribs.StartWidth
      End Get
    End Property

    Public ReadOnly Property EndWidth As Double?
      Get
        Return Attribs.EndWidth
      End Get
    End Property

    Public ReadOnly Property TaperPoints As IReadOnlyList(Of Point2d)
      Get
        Return Attribs.TaperPoints
      End Get
    End Property

#End Region


    ''' <summary>
    ''' Initializes an empty New instance of the <see cref="GH_ModelLinetype"/> class.
    ''' </summary>
    Public Sub New()
      ' Starts from the shared empty defaults, so no name, segments or widths are set.
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelLinetype"/> class
    ''' with specific parameter attributes.
    ''' </summary>
    ''' <param name="attributes">The <see cref="Attributes"/> for this instance</param>
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a New instance of the <see cref="GH_ModelLinetype"/> class
    ''' with a specific ID that will be used to reference back to a linetype in the Rhino document.
    ''' </summary>
    ''' <param name="guid">A system-wide unique identifier for a linetype.</param>
    Public Sub New(ByVal guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub

    ''' <summary>
    ''' Create a model linetype wrapper object based on a runtime linetype.
    ''' </summary>
    ''' <param name="linetype">An existing linetype defined in a Rhino document.</param>
    Public Sub New(ByVal linetype As Linetype)
      ' Attributes.From throws InvalidCastException when the linetype belongs to no document,
      ' because no document is passed here.
      MyBase.New(Attributes.From(linetype, Nothing))
    End Sub

    ''' <summary>
    ''' Create a model linetype wrapper object based on a runtime linetype.
    ''' </summary>
    ''' <param name="linetype">An existing linetype defined in a Rhino document.</param>
    ''' <param name="document">The Rhino document where <paramref name="linetype"/> lives.</param>
    Public Sub New(ByVal linetype As Linetype, ByVal document As RhinoDoc)
      MyBase.New(Attributes.From(linetype, document))
    End Sub

    ''' <summary>
    ''' Index -1 maps to the Continuous linetype. An index below the table count is wrapped through
    ''' the widening operator from Linetype. Any other index returns Nothing.
    ''' </summary>
    Public Shared Function FromIndex(ByVal document As RhinoDoc, ByVal index As Integer) As GH_ModelLinetype
      If index = -1 Then
        Return GH_ModelLinetype.Continuous
      Else
        If index < document.Linetypes.Count Then Return CType(document.Linetypes(index), GH_ModelLinetype)
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Gets the "Continuous" linetype.
    ''' </summary>
    Public Shared ReadOnly Property Continuous As GH_ModelLinetype = New Attributes() With {
      .Id = New Guid("{3999BED5-78EE-4d73-A059-032224C6FD55}"),
      .FullName = "Continuous"
    }

    ''' <summary>
    ''' A Nothing attributes object converts to Nothing instead of an empty wrapper.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ModelLinetype
      If attributes Is Nothing Then
        Return Nothing
      End If
      Return New GH_ModelLinetype(attributes)
    End Operator

    ''' <summary>
    ''' Goes through the Attributes name conversion, so a Nothing name gives Nothing and an invalid
    ''' component name throws InvalidCastException.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal name As String) As GH_ModelLinetype
      Return CType(CType(name, Attributes), GH_ModelLinetype)
    End Operator

    Public Overloads Shared Widening Operator CType(ByVal linetype As Linetype) As GH_ModelLinetype
      ' No document is passed, so From looks up the linetype's own document and throws if there is
      ' none.
      Return CType(Attributes.From(linetype), GH_ModelLinetype)
    End Operator


#Region "Casting boilerplate"

    ''' <summary>
    ''' A GH_Integer or GH_Number input becomes a linetype whose only setting is StartWidth, e.g. 2
    ''' gives width 2 with no name, segments or units. Without a name, ToLinetype later returns
    ''' Nothing for it. All other sources are left to the base class.
    ''' </summary>
    Protected Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GH_Number).IsAssignableFrom(source.GetType()) Or GetType(GH_Integer).IsAssignableFrom(source.GetType()) Then
        Dim value As Double = If(TypeOf source Is GH_Integer, CType(source, GH_Integer).Value, CType(source, GH_Number).Value)
        Me.Attribs = New Attributes() With {.StartWidth = value}
        Return True
      End If

      Return MyBase.CastFrom(source)
    End Function

#End Region

    ''' <summary>
    ''' Converts the current Grasshopper wrapper to a RhinoCommon runtime item. This code sets
    ''' all fields of target to identical values as the values in the attributes object.
    ''' </summary>
    ''' <param name="target">The Target to modify. This parameter can be null.</param>
    ''' <returns>The new target, or null if an error occurred. <paramref name="target"/> will be returned without
    ''' modifications, if all parameters were already set to identical values.</returns>
    Friend Function ToLinetype(Optional target As Linetype = Nothing) As Linetype
      ' Copies only the settings that are present, so unset attributes leave the target's existing
      ' values untouched.
      Dim attr = Me.Attribs

      ' Validate that the internal attributes are set.
      If attr Is Nothing Then Return Nothing
      ' A blank name gives Nothing, and the push code relies on this by checking FullName before
      ' calling here.
      If String.IsNullOrWhiteSpace(attr.FullName) Then
        Return Nothing
      End If

      If target Is Nothing Then target = New Linetype()

      target.Name = attr.FullName
      If attr.Segments IsNot Nothing Then target.SetSegments(attr.Segments)
      If attr.CapStyle.HasValue Then target.LineCapStyle = attr.CapStyle.Value
      If attr.JoinStyle.HasValue Then target.LineJoinStyle = attr.JoinStyle.Value
      ' The cast unit system's value becomes the width units.
      If attr.Units IsNot Nothing Then target.WidthUnits = attr.Units.UnitSystem.Value
      ' Width is assigned before the taper is built because the SetTaper calls below use
      ' target.Width as the start width. Without a StartWidth, the target's current width is used.
      If attr.StartWidth.HasValue Then target.Width = attr.StartWidth.Value

      If attr.TaperPoints IsNot Nothing Then
        ' Any existing taper is cleared first, so only the stored taper points remain. When
        ' TaperPoints is Nothing, the target's taper is left as it was.
        target.RemoveTaper()

        If attr.TaperPoints.Count > 0 Then
          If attr.EndWidth.HasValue Then
            ' Only the first stored taper point is passed. The end width falls back to that
            ' point's width when no EndWidth is stored.
            target.SetTaper(target.Width, attr.TaperPoints(0), attr.EndWidth.Value)
          Else
            target.SetTaper(target.Width, attr.TaperPoints(0), attr.TaperPoints(0).Y)
          End If
        Else
          If attr.EndWidth.HasValue Then
            ' With no taper points, an EndWidth alone still gives a straight taper from the start
            ' width to that end width.
            target.SetTaper(target.Width, attr.EndWidth.Value)
          End If
        End If
      End If

      Return target
    End Function

    ''' <summary>
    ''' An invalid instance is baked only if the user agrees. The push uses the Bake content
    ''' context, and the parsed id is returned. Success means a non-empty id was produced.
    ''' </summary>
    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then
        If Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then
          Return False
        End If
      End If

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)

      Dim id As String = Nothing
      If Me.PushContent(context, id) Then
        obj_guid = Guid.Parse(id)
      End If

      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Resolves the document linetype for a value being referenced by other pushed content. Nothing
    ''' maps to the target table's entry at index -1. Otherwise the context reference must yield a
    ''' parseable Guid, which is then looked up by id in the target's linetype table.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLinetype) As Linetype
      Dim id As String = Nothing

      If value Is Nothing Then Return context.Target.Linetypes(-1)

      Dim modelId As Guid
      If context.Reference(value, id) AndAlso Guid.TryParse(id, modelId) Then
        Dim lt = DirectCast(context.Target.Linetypes, Rhino.FileIO.CommonComponentTable(Of Linetype)).FindId(modelId)
        Return lt
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' One enabler instance serves every GH_ModelLinetype.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = New ModelContentEnabler()

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return GH_ModelLinetype.SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Holds the settings of a model linetype.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Segment lengths are signed: positive for a solid dash, negative for a gap, as built by
      ''' From.
      ''' </summary>
      Public Property Segments As Double()
      Public Property CapStyle As LineCapStyle?
      Public Property JoinStyle As LineJoinStyle?
      Public Property Units As GH_ModelUnitSystem
      Public Property StartWidth As Double?
      Public Property EndWidth As Double?
      Public Property TaperPoints As Point2d()

      ''' <summary>
      ''' Uses the structural comparer so arrays hash by their elements, matching Equals. Fields are
      ''' combined by XOR with the base hash.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor
          comparer.GetHashCode(Segments) Xor
          comparer.GetHashCode(CapStyle) Xor
          comparer.GetHashCode(JoinStyle) Xor
          comparer.GetHashCode(StartWidth) Xor
          comparer.GetHashCode(EndWidth) Xor
          comparer.GetHashCode(Units) Xor
          comparer.GetHashCode(TaperPoints)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' Any object that is not an Attributes becomes Nothing and compares unequal.
        Return Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False

        Dim comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        ' Arrays compare element by element, so two instances with equal segment values are equal
        ' even when they hold different array objects.
        Return MyBase.Equals(other) AndAlso
          comparer.Equals(Segments, other.Segments) AndAlso
          comparer.Equals(CapStyle, other.CapStyle) AndAlso
          comparer.Equals(JoinStyle, other.JoinStyle) AndAlso
          comparer.Equals(StartWidth, other.StartWidth) AndAlso
          comparer.Equals(EndWidth, other.EndWidth) AndAlso
          comparer.Equals(Units, other.Units) AndAlso
          comparer.Equals(TaperPoints, other.TaperPoints)
      End Function

      Public Overrides Function Clone() As GH_ModelData.Attributes
        ' The array fields are cloned after the base clone so the copy never shares array
        ' instances with this object.
        Dim result = CType(MyBase.Clone(), Attributes)
        If Segments IsNot Nothing Then
          result.Segments = CType(result.Segments.Clone(), Double())
        End If
        If TaperPoints IsNot Nothing Then
          result.TaperPoints = CType(result.TaperPoints.Clone(), Point2d())
        End If
        Return result
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelLinetype(Me)
      End Function

      ''' <summary>
      ''' Builds attributes holding only the name. Nothing stays Nothing, and a name rejected by
      ''' ModelComponent.IsValidComponentName throws InvalidCastException.
      ''' </summary>
      Public Shared Widening Operator CType(ByVal name As String) As Attributes
        If name Is Nothing Then Return Nothing

        If Not ModelComponent.IsValidComponentName(name) Then
          Throw New InvalidCastException($"'{name}' is not a valid linetype name.")
        End If

        Return New Attributes() With {.FullName = name}
      End Operator

      ''' <summary>
      ''' Snapshots every setting of a document linetype. Nothing gives Nothing, and a linetype with
      ''' neither a passed document nor one of its own throws.
      ''' </summary>
      Public Shared Function From(ByVal linetype As Linetype, Optional ByVal document As RhinoDoc = Nothing) As Attributes
        If linetype Is Nothing Then Return Nothing

        If If(document, ModelComponentExtensions.Document(linetype)) Is Nothing Then
          Throw New InvalidCastException("Input linetype has no Document")
        End If

        Dim lengths(linetype.SegmentCount - 1) As Double
        Dim taper As Point2d()
        Dim lastWidth As Double

        ' Each segment is stored as its length times +1 for solid or -1 for gap, e.g. a 2-unit
        ' dash then a 1-unit gap becomes {2, -1}.
        For i As Integer = 0 To linetype.SegmentCount - 1
          Dim length As Double = Double.MinValue
          Dim isSolid As Boolean = True
          linetype.GetSegment(i, length, isSolid)
          Dim sign As Double = If(isSolid, 1.0, -1.0)
          lengths(i) = length * sign
        Next

        ' EndWidth is the width of the last taper point, or the plain width when there is no
        ' taper, so an untapered linetype has equal start and end widths.
        taper = linetype.GetTaperPoints()
        lastWidth = linetype.Width
        If taper.Length > 0 Then
          lastWidth = taper(taper.Length - 1).Y
        End If

        Return New Attributes() With {
          .FullName = linetype.Name,
          .Segments = lengths,
          .CapStyle = linetype.LineCapStyle,
          .JoinStyle = linetype.LineJoinStyle,
          .Units = CType(linetype.WidthUnits, GH_ModelUnitSystem),
          .StartWidth = linetype.Width,
          .EndWidth = lastWidth,
          .TaperPoints = taper
        }
      End Function

      ''' <summary>
      ''' Writes each setting under its own key after the base data; a base failure stops the write.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        GH_ModelData.Write(writer, "Segments", Segments)
        GH_ModelData.Write(writer, "CapStyle", CapStyle)
        GH_ModelData.Write(writer, "JoinStyle", JoinStyle)
        GH_ModelData.Write(writer, "StartWidth", StartWidth)
        GH_ModelData.Write(writer, "EndWidth", EndWidth)
        GH_ModelData.Write(writer, "Units", Units)
        GH_ModelData.Write(writer, "TaperPoints", TaperPoints)

        Return True
      End Function

      ''' <summary>
      ''' Each field is read back under the key WriteData used for it; a base failure stops the
      ''' read.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        GH_ModelData.Read(reader, "Segments", Segments)
        GH_ModelData.Read(reader, "StartWidth", StartWidth)
        GH_ModelData.Read(reader, "EndWidth", EndWidth)
        GH_ModelData.Read(reader, "TaperPoints", TaperPoints)
        GH_ModelData.Read(reader, "CapStyle", CapStyle)
        GH_ModelData.Read(reader, "JoinStyle", JoinStyle)
        GH_ModelData.Read(reader, "Units", Units)

        Return True
      End Function
    End Class

    ''' <summary>
    ''' Provides methods for pushing a linetype into a Rhino document.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLinetype)

      ''' <summary>
      ''' Resolves which document linetype this content maps to, by id, by name or by a fresh unique
      ''' name, depending on the Find permission. It adds one when allowed and none was found, then
      ''' overwrites it with this content when modification is allowed. The resulting document id is
      ''' returned through externalId.
      ''' </summary>
      Protected Overrides Function SubPushContent(
        modelContent As GH_ModelLinetype,
        context As PushContentContext,
        <Out> ByRef externalId As String
      ) As Boolean

        Dim hasModificationPermissions As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim targetName As String = modelContent.FullName
        Dim targetLinetype As Linetype = Nothing
        Dim targetIndex As Integer = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          ' If the linetype already has a reference ID, then that's the one we
          ' want to modify. We don't care about the name in this case.
          If hasModificationPermissions AndAlso modelContent.Id.HasValue Then
            ' An empty id cannot identify a linetype, so the push fails.
            If modelContent.Id.Value = Guid.Empty Then Return False
            ' Pushing Continuous by id only reports its fixed id and leaves the document
            ' unchanged.
            If modelContent.Id = GH_ModelLinetype.Continuous.Id Then
              ' Linetype 'Continuous' cannot be modified.
              externalId = GH_ModelLinetype.Continuous.Id.ToString()
              Return True
            End If

            targetLinetype = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.Linetype), Linetype)
            targetIndex = If(targetLinetype Is Nothing, -1, targetLinetype.Index)

            ' A linetype that is missing or not deleted takes the normal path below. A deleted one
            ' is revived only if no other linetype now uses its former name and the undelete
            ' succeeds.
            If targetIndex < 0 OrElse Not targetLinetype.IsDeleted Then
              ' begin regular code path
            ElseIf context.Target.Manifest.FindName(targetLinetype.DeletedName, ModelComponentType.Linetype, Guid.Empty) IsNot Nothing Then
              Return False
            ElseIf Not context.Target.Linetypes.Undelete(targetIndex) Then
              Return False
            Else
              ' Treat unreserved component like a new component by updating all ids
              TrackContent(targetLinetype, context.TrackingId)
              hasModificationPermissions = True ' allow update new component.

              Dim newLinetype As New Linetype()
              newLinetype.Index = targetLinetype.Index
              newLinetype.Id = targetLinetype.Id
              newLinetype.Name = targetLinetype.Name
              targetLinetype = newLinetype
            End If
          Else
            ' Without an id, the name is the only key, so a blank name fails.
            If String.IsNullOrWhiteSpace(targetName) Then Return False
            ' The document's Continuous name maps to the fixed Continuous id with no change.
            If targetName = context.Target.Linetypes.ContinuousLinetypeName Then
              externalId = GH_ModelLinetype.Continuous.Id.ToString()
              Return True
            End If

            targetLinetype = TryCast(context.Target.Manifest.FindName(
                targetName, ModelComponentType.Linetype, Guid.Empty
              ), Linetype)
            targetIndex = If(targetLinetype Is Nothing, -1, targetLinetype.Index)
          End If
        Else
          ' Without Find, a new name is always made by appending a counter starting at 1. For
          ' example, "Dash" with "Dash (1)" taken becomes "Dash (2)", and a blank name starts from
          ' "Linetype (1)". targetIndex stays -1, so a new linetype is added below if Add is
          ' permitted.
          targetName = If(String.IsNullOrWhiteSpace(targetName), "Linetype", targetName)

          Dim count As Integer = 0
          Dim name As String

          Do
            ' Repeat until a unique new name has been found.
            count += 1
            name = $"{targetName} ({count})"
          Loop While context.Target.Linetypes.FindName(name) IsNot Nothing

          targetName = name
        End If

        ' Adds a linetype only when none was found. It keeps the content's id if it has one and
        ' uses a single solid segment as a placeholder until the modify step fills it in.
        If targetIndex < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' Create a new linetype.
          Dim newLinetype = New Linetype
          newLinetype.Id = If(modelContent.Id, Guid.NewGuid())
          newLinetype.Name = targetName
          newLinetype.SetSegments(New Double() {1})
          targetIndex = context.Target.Linetypes.Add(newLinetype)

          If targetIndex < 0 Then Return False
          hasModificationPermissions = True

          ' The linetype is re-read from the table so the later modify works on the stored
          ' instance.
          targetLinetype = context.Target.Linetypes(targetIndex)
          TrackContent(targetLinetype, context.TrackingId)
        End If

        If targetIndex >= 0 Then
          ' ToLinetype returns Nothing for a blank name, so this check keeps targetLinetype
          ' non-null for Modify.
          If hasModificationPermissions AndAlso Not String.IsNullOrWhiteSpace(modelContent.FullName) Then
            targetLinetype = modelContent.ToLinetype(targetLinetype)
            ' The resolved name overrides the content name, so a generated unique name like "Dash
            ' (2)" is kept.
            targetLinetype.Name = targetName

            If Not context.Target.Linetypes.Modify(targetLinetype, targetIndex, True) Then
              Return False
            End If
          End If
        End If

        ' This should be our preferred ID on this object during the rest of this transaction.
        externalId = If(targetIndex < 0, Guid.Empty.ToString(), context.Target.Linetypes(targetIndex).Id.ToString())
        Return True
      End Function
    End Class
  End Class
End Namespace
#End If
