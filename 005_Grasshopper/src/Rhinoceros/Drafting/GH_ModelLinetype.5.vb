' Wraps a Rhino linetype as Grasshopper data. Its settings live in a nested Attributes record,
' which the class treats as immutable and exposes through read-only properties. Attributes.From
' reads a document linetype into that record, ToLinetype writes the record onto a new or existing
' Rhino Linetype, and WriteData/ReadData persist it. Baking goes through the shared
' ModelContentEnabler, which finds the target record by id or name, or creates a uniquely named
' one, then rewrites it with ToLinetype and reports its id as text. A fixed Continuous instance
' stands for the document's built-in continuous linetype.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Reference to a Rhino linetype
  ''' </summary>
  ''' <remarks>
  ''' Attributes are immutable
  ''' </remarks>
  <TypeName("Model Linetype")>
  <TypeDescription("Rhino model linetype")>
  Public NotInheritable Class GH_ModelLinetype
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Builds a multi-line tooltip: TooltipString() comes first, then one two-space-indented line
    ''' for each value that is set. Widths carry the unit symbol, or "px" when Units has no unit
    ''' system. For example, a StartWidth with no Units gives a Start Width line ending in "px".
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim unitSymbol = "px"

      If Units IsNot Nothing AndAlso Units.UnitSystem Then
        unitSymbol = Units.Symbol
      End If

      Dim stringParts As New List(Of String)()

      If Segments IsNot Nothing AndAlso Segments.Count > 0 Then
        stringParts.Add($"Segments = {String.Join(",", Segments)}")
      End If

      If CapStyle.HasValue Then
        stringParts.Add($"Cap Style = {CapStyle.ToString()}")
      End If

      If JoinStyle.HasValue Then
        stringParts.Add($"Join Style = {JoinStyle.ToString()}")
      End If

      If StartWidth.HasValue Then
        stringParts.Add($"Start Width = {GH_Format.FormatDouble(StartWidth.Value)} {unitSymbol}")
      End If

      If TaperPoints IsNot Nothing AndAlso TaperPoints.Count > 0 Then
        ' Every taper point gets its own line, with Y shown as the width and X as the position.
        For i As Integer = 0 To TaperPoints.Count - 1
          stringParts.Add($"Taper Width = {GH_Format.FormatDouble(TaperPoints(i).Y)} {unitSymbol} at position {GH_Format.FormatDouble(TaperPoints(i).X)}")
        Next
      End If

      If EndWidth.HasValue Then
        stringParts.Add($"End Width = {GH_Format.FormatDouble(EndWidth.Value)} {unitSymbol}")
      End If

      If Units IsNot Nothing Then
        stringParts.Add($"Units = {Units.Name}")
      End If

      ' Blank entries are dropped before indenting, and the tooltip header is prepended without
      ' indentation.
      Return String.Join(Environment.NewLine, (From x In stringParts Where Not String.IsNullOrWhiteSpace(x) Select "  " & x).Prepend(TooltipString()))
    End Function

    ''' <summary>
    ''' Returns a copy, so callers can edit the result without touching this instance's attributes;
    ''' Clone also copies the arrays.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Shadows the base property with the typed Attributes, so members here read linetype fields
    ''' without casting at each use.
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
    ''' One empty Attributes shared by every instance built without explicit attributes; nothing
    ''' here mutates it.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' These properties read straight from Attribs; Nothing or an empty nullable means the value
    ''' was never set, and ToLinetype leaves that field of the target alone.
    ''' </summary>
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

    Public ReadOnly Property TaperPoints As IReadOnlyList(Of Rhino.Geometry.Point2d)
      Get
        Return Attribs.TaperPoints
      End Get
    End Property

    ''' <summary>
    ''' The parameterless and Guid constructors start from the shared defaults; the Linetype
    ''' constructors copy through Attributes.From, which throws if no document can be found.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub

    Public Sub New(linetype As Linetype)
      MyBase.New(Attributes.From(linetype))
    End Sub

    Public Sub New(linetype As Linetype, document As Rhino.RhinoDoc)
      MyBase.New(Attributes.From(linetype, document))
    End Sub

    ''' <summary>
    ''' Index -1 maps to the built-in Continuous instance. An index below the table count returns
    ''' that linetype, converted by the Linetype widening operator. An index at or past the count
    ''' gives Nothing.
    ''' </summary>
    Public Shared Function FromIndex(document As Rhino.RhinoDoc, index As Integer) As GH_ModelLinetype
      If index = -1 Then
        Return Continuous
      ElseIf index < document.Linetypes.Count Then
        Return document.Linetypes(index)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Holds only a fixed id and a name, with no segments or widths; the enabler matches this id,
    ''' or the document's continuous name, and reports this id without touching the table.
    ''' </summary>
    Private Shared ReadOnly _Continuous As New GH_ModelLinetype(New Attributes() With {
      .Id = New Guid("{3999BED5-78EE-4d73-A059-032224C6FD55}"),
      .FullName = "Continuous"
    })
    Public Shared ReadOnly Property Continuous As GH_ModelLinetype
      Get
        Return _Continuous
      End Get
    End Property

    ''' <summary>
    ''' Nothing converts to Nothing, so empty inputs pass through instead of throwing.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelLinetype
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelLinetype(attributes)
    End Operator

    ''' <summary>
    ''' Goes through the Attributes string operator, so Nothing yields Nothing and an invalid name
    ''' throws InvalidCastException.
    ''' </summary>
    Public Shared Widening Operator CType(name As String) As GH_ModelLinetype
      Return CType(name, GH_ModelLinetype.Attributes)
    End Operator

    Public Shared Widening Operator CType(linetype As Linetype) As GH_ModelLinetype
      Return CType(Attributes.From(linetype), GH_ModelLinetype)
    End Operator


    ''' <summary>
    ''' Numbers and integers become a linetype with only StartWidth set: GH_Integer 3 gives
    ''' StartWidth 3.0 and no name. Other sources fall through to the base cast.
    ''' </summary>
    Protected Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GH_Number).IsAssignableFrom(source.GetType()) Or GetType(GH_Integer).IsAssignableFrom(source.GetType()) Then
        Dim value As Double = If(TypeOf source Is GH_Integer, DirectCast(source, GH_Integer).Value, DirectCast(source, GH_Number).Value)
        Attribs = New Attributes With {.StartWidth = value}
        Return True
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

    ''' <summary>
    ''' Converts this object to Rhino's native <see cref="Linetype"/> representation.
    ''' </summary>
    ''' <param name="target">An optional existing representation to update.</param>
    ''' <returns>Rhino's native <see cref="Linetype"/>, or Nothing in case of error.</returns>
    Friend Function ToLinetype(Optional target As Linetype = Nothing) As Linetype
      Dim current = Me.Attribs

      If current Is Nothing Then Return Nothing
      ' A linetype needs a name, so a record without one, such as the result of a number cast,
      ' converts to Nothing.
      If String.IsNullOrWhiteSpace(current.FullName) Then Return Nothing

      If target Is Nothing Then target = New Linetype()
      target.Name = current.FullName

      ' Each field below is written only when set, so updating an existing target keeps its
      ' current values for every unset field.
      If current.Segments IsNot Nothing Then
        target.SetSegments(current.Segments)
      End If

      If current.CapStyle.HasValue Then
        target.LineCapStyle = current.CapStyle.Value
      End If

      If current.JoinStyle.HasValue Then
        target.LineJoinStyle = current.JoinStyle.Value
      End If

      If current.Units IsNot Nothing Then
        ' Units.UnitSystem must hold a value here, or reading .Value throws.
        target.WidthUnits = current.Units.UnitSystem.Value
      End If

      If current.StartWidth.HasValue Then
        target.Width = current.StartWidth.Value
      End If

      ' Nothing for TaperPoints leaves the target's taper untouched; an array, even an empty one,
      ' clears it first.
      If current.TaperPoints IsNot Nothing Then
        target.RemoveTaper()

        If current.TaperPoints.Count > 0 Then
          If current.EndWidth.HasValue Then
            ' Only the first taper point is passed, and later points are ignored. The start width
            ' comes from target.Width, which is StartWidth when set or else the target's existing
            ' width.
            target.SetTaper(target.Width, current.TaperPoints(0), current.EndWidth.Value)
          Else
            ' Without EndWidth, the end width repeats the point's own width: point (0.5, 2) gives
            ' a taper ending at 2.
            target.SetTaper(target.Width, current.TaperPoints(0), current.TaperPoints(0).Y)
          End If
        ElseIf current.EndWidth.HasValue Then
          ' With no points but an EndWidth, the taper runs straight from the current width to
          ' EndWidth.
          target.SetTaper(target.Width, current.EndWidth.Value)
        End If
      End If

      Return target

    End Function

    ''' <summary>
    ''' Invalid data is baked only if the user setting allows it for this type name. Success means
    ''' obj_guid is not empty; the enabler reports Guid.Empty text when it neither finds nor adds a
    ''' record, so that case returns False.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not MyBase.IsValid Then
        If Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False
      End If

      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim pushedId As String = Nothing
      If Me.PushContent(context, pushedId) Then
        obj_guid = Guid.Parse(pushedId)
      End If

      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Resolves a linetype already in the target. Nothing maps to the table's index -1 entry;
    ''' otherwise context.Reference supplies id text that is parsed and looked up. Unparsable text
    ''' or a failed reference gives Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLinetype) As Linetype
      Dim idtext As String = Nothing

      If value Is Nothing Then
        Return context.Target.Linetypes(-1)
      ElseIf context.Reference(value, idtext) Then
        Dim id As Guid
        If Guid.TryParse(idtext, id) Then
          Return context.Target.Linetypes.FindId(id)
        End If
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' One enabler instance shared by all linetype values.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Data record behind GH_ModelLinetype. Segments holds signed lengths (positive for dashes,
    ''' negative for gaps), and TaperPoints holds (position, width) pairs.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Property Segments As Double()

      Public Property CapStyle As LineCapStyle?

      Public Property JoinStyle As LineJoinStyle?

      Public Property Units As GH_ModelUnitSystem

      Public Property StartWidth As Double?

      Public Property EndWidth As Double?

      Public Property TaperPoints As Rhino.Geometry.Point2d()

      ''' <summary>
      ''' Arrays contribute only their lengths. This stays consistent with Equals, because
      ''' element-wise equal arrays have equal lengths. For example, {1,-0.5} and {2,-1} hash alike
      ''' but are not equal.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode() Xor
          If(Segments Is Nothing, 0, Segments.Length.GetHashCode()) Xor
          If(Not CapStyle.HasValue, 0, CapStyle.GetHashCode()) Xor
          If(Not JoinStyle.HasValue, 0, JoinStyle.GetHashCode()) Xor
          If(Not StartWidth.HasValue, 0, StartWidth.GetHashCode()) Xor
          If(Not EndWidth.HasValue, 0, EndWidth.GetHashCode()) Xor
          If(Units Is Nothing, 0, Units.GetHashCode()) Xor
          If(TaperPoints Is Nothing, 0, TaperPoints.Length.GetHashCode())
      End Function

      Public Overloads Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function

      ''' <summary>
      ''' Arrays match when they are the same reference, or both non-null with equal elements, so
      ''' Nothing never equals an empty array.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then
          Return True
        ElseIf other Is Nothing Then
          Return False
        Else
          Return MyBase.Equals(other) AndAlso
            (ReferenceEquals(Segments, other.Segments) OrElse
              Segments IsNot Nothing AndAlso other.Segments IsNot Nothing AndAlso Segments.SequenceEqual(other.Segments)) AndAlso
            Object.Equals(CapStyle, other.CapStyle) AndAlso
            Object.Equals(JoinStyle, other.JoinStyle) AndAlso
            Object.Equals(StartWidth, other.StartWidth) AndAlso
            Object.Equals(EndWidth, other.EndWidth) AndAlso
            (ReferenceEquals(TaperPoints, other.TaperPoints) OrElse
              TaperPoints IsNot Nothing AndAlso other.TaperPoints IsNot Nothing AndAlso TaperPoints.SequenceEqual(other.TaperPoints)) AndAlso
            Object.Equals(Units, other.Units)
        End If
      End Function

      ''' <summary>
      ''' Arrays get fresh copies, so edits to the clone's Segments or TaperPoints cannot reach this
      ''' record; Point2d is a structure, so copying the array copies the points.
      ''' </summary>
      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim cloned = DirectCast(MyBase.Clone(), Attributes)
        If Segments IsNot Nothing Then
          cloned.Segments = DirectCast(Segments.Clone(), Double())
        End If
        If TaperPoints IsNot Nothing Then
          cloned.TaperPoints = DirectCast(TaperPoints.Clone(), Rhino.Geometry.Point2d())
        End If

        Return cloned
      End Function

      ''' <summary>
      ''' Wraps this record itself, not a clone.
      ''' </summary>
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelLinetype(Me)
      End Function

      ''' <summary>
      ''' Nothing passes through as Nothing; a name that fails ModelComponent.IsValidComponentName
      ''' throws instead of producing an unnamed record.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        If name Is Nothing Then Return Nothing
        If Not ModelComponent.IsValidComponentName(name) Then Throw New InvalidCastException($"'{name}' is not a valid linetype name.")
        Return New Attributes() With {
          .FullName = name
        }
      End Operator

      ''' <summary>
      ''' Either the document argument or the linetype's own document must be found, or this throws
      ''' InvalidCastException.
      ''' </summary>
      Public Shared Function From(linetype As Linetype, Optional document As Rhino.RhinoDoc = Nothing) As Attributes
        If linetype Is Nothing Then Return Nothing
        If document Is Nothing Then document = linetype.Document()
        If document Is Nothing Then Throw New InvalidCastException("Input linetype has no Document")

        ' Encodes visibility in the sign: a visible dash of 1 followed by a gap of 0.5 becomes {1,
        ' -0.5}, the same array ToLinetype later passes to SetSegments.
        Dim segmentLengths = New Double(linetype.SegmentCount - 1) {}
        For i As Integer = 0 To linetype.SegmentCount - 1
          Dim length As Double = Double.MinValue
          Dim visible As Boolean = True
          linetype.GetSegment(i, length, visible)
          Dim sign As Double = If(visible, 1.0, -1.0)
          segmentLengths(i) = length * sign
        Next

        ' EndWidth is the last taper point's width, or the plain width when there is no taper, so
        ' a linetype without a taper reads back with equal start and end widths.
        Dim linetypeTaperPoints As Rhino.Geometry.Point2d() = linetype.GetTaperPoints()
        Dim lastWidth = linetype.Width
        If linetypeTaperPoints.Length > 0 Then
          lastWidth = linetypeTaperPoints(linetypeTaperPoints.Length - 1).Y
        End If

        Return New Attributes() With {
          .FullName = linetype.Name,
          .Segments = segmentLengths,
          .CapStyle = linetype.LineCapStyle,
          .JoinStyle = linetype.LineJoinStyle,
          .Units = linetype.WidthUnits,
          .StartWidth = linetype.Width,
          .EndWidth = lastWidth,
          .TaperPoints = linetypeTaperPoints
        }
      End Function

      ''' <summary>
      ''' Each value is stored under its property name, so ReadData can read them in a different
      ''' order. Base data goes first, and a base failure aborts.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        Write(writer, NameOf(Segments), Segments)
        Write(writer, NameOf(CapStyle), CapStyle)
        Write(writer, NameOf(JoinStyle), JoinStyle)
        Write(writer, NameOf(StartWidth), StartWidth)
        Write(writer, NameOf(EndWidth), EndWidth)
        Write(writer, NameOf(Units), Units)
        Write(writer, NameOf(TaperPoints), TaperPoints)
        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        Read(reader, NameOf(Segments), Me.Segments)
        Read(reader, NameOf(StartWidth), Me.StartWidth)
        Read(reader, NameOf(EndWidth), Me.EndWidth)
        Read(reader, NameOf(TaperPoints), Me.TaperPoints)
        Read(reader, NameOf(CapStyle), Me.CapStyle)
        Read(reader, NameOf(JoinStyle), Me.JoinStyle)
        Read(reader, NameOf(Units), Me.Units)
        Return True
      End Function

    End Class

    ''' <summary>
    ''' Pushes a linetype into a document according to the context's Find, Modify and Add
    ''' permissions, and reports the resulting record id as text in externalId.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler : Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLinetype)
      Protected Overrides Function SubPushContent(modelContent As GH_ModelLinetype, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim modify = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim contentName = modelContent.FullName
        Dim content As Linetype = Nothing
        Dim contentIndex As Integer = -1

        ' When finding, an id is used only if modifying; otherwise the lookup is by name.
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          'Find content

          'Reference provided? Just try to load.
          If modify AndAlso modelContent.Id.HasValue Then
            'It's possible the whole id is not set because it was not
            'provided with the serialized data as it doesn't have an id.
            'When loading such data, the id can come as Nothing or
            'as Guid.Empty. In which case we don't want to search by id.

            If modelContent.Id.Value = Guid.Empty Then
              ' Fails outright instead of falling back to a name lookup.
              Return False
            ElseIf modelContent.Id = Continuous.Id Then
              ' The built-in continuous linetype is reported by its fixed id and never modified.
              externalId = Continuous.Id.ToString()
              Return True
            End If


            ' A found record gives its table index; a missing id leaves contentIndex at -1, so Add
            ' may create a new record.
            content = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.LinePattern), Linetype)

            contentIndex = If(content Is Nothing, -1, content.Index)

            ' A deleted record is revived only when no live linetype already uses its old name.
            If contentIndex >= 0 AndAlso content.IsDeleted Then
              If context.Target.Manifest.FindName(content.DeletedName, ModelComponentType.LinePattern, Guid.Empty) IsNot Nothing Then
                Return False
              ElseIf Not context.Target.Linetypes.Undelete(contentIndex) Then
                Return False
              Else
                TrackContent(content, context.TrackingId)
                modify = True
                ' Swaps in a bare Linetype with the same index, id and name, and forces modify, so
                ' the later Modify call rewrites the record from modelContent.
                Dim undeletedContent = New Linetype()
                undeletedContent.Index = content.Index 'Because the undelete will occur after, avoid a temporary Index reset.
                undeletedContent.Id = content.Id
                undeletedContent.Name = content.Name
                content = undeletedContent
              End If
            End If

          ElseIf String.IsNullOrWhiteSpace(contentName) Then
            Return False
          ElseIf contentName = context.Target.Linetypes.ContinuousLinetypeName Then
            externalId = Continuous.Id.ToString()
            Return True
          Else
            content = TryCast(context.Target.Manifest.FindName(contentName, ModelComponentType.LinePattern, Guid.Empty), Linetype)
            contentIndex = If(content Is Nothing, -1, content.Index)
          End If
        Else
          'Create a new name
          contentName = If(String.IsNullOrWhiteSpace(contentName), "Linetype", contentName)
          ' Without Find, a fresh name is always generated, even when the base name is free.
          ' "Dashed" becomes "Dashed (1)", or "Dashed (2)" if that exists; a blank name starts
          ' from "Linetype".
          Dim count As Integer = 0
          Dim newName As String

          Do
            count = count + 1
            newName = $"{contentName} ({count})"
          Loop While context.Target.Linetypes.FindName(newName) IsNot Nothing

          contentName = newName
        End If

        ' Add runs only when nothing was found. The id is kept from modelContent when present, so
        ' later Find calls by id locate this record.
        If contentIndex < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          'Add a new record if not found.
          Dim new_content As New Linetype()
          new_content.Id = If(modelContent.Id, Guid.NewGuid())
          new_content.Name = contentName
          If True Then 'New Linetypes are added empty!
            new_content.SetSegments(New Double() {1})
          End If

          contentIndex = context.Target.Linetypes.Add(new_content)

          If contentIndex < 0 Then Return False
          modify = True
          ' Rereads the record from the table and forces modify, so the new record receives every
          ' set field below.
          content = context.Target.Linetypes(contentIndex)

          TrackContent(content, context.TrackingId)
        End If

        If contentIndex >= 0 Then
          If modify Then
            'Modify the record. Sub class to do the modification
            If String.IsNullOrWhiteSpace(contentName) Then contentName = content.Name
            ' Works on a copy of the attributes renamed to contentName. ToLinetype then overlays
            ' only the set fields onto the record, so unset fields keep the document's values.
            Dim namedAttributes = modelContent.ToAttributes()
            namedAttributes.FullName = contentName
            content = New GH_ModelLinetype(namedAttributes).ToLinetype(content)
            content.Name = contentName

            ' A rejected Modify fails the push even if the record was already added or undeleted
            ' above.
            If Not context.Target.Linetypes.Modify(content, contentIndex, True) Then
              Return False
            End If
          End If
        End If

        ' When nothing was found or added, the push still returns True but reports Guid.Empty
        ' text. For example, Find without Add for an unknown name ends here with index -1.
        externalId = If(contentIndex < 0, Guid.Empty, context.Target.Linetypes(contentIndex).Id).ToString()
        Return True

      End Function

    End Class

  End Class

End Namespace
