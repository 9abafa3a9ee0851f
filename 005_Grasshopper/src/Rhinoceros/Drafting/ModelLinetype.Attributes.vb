Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Display
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Drafting
  Partial Public NotInheritable Class ModelLinetype

    ''' <summary>
    ''' Holds the drawing settings of one linetype: dash pattern, cap and join styles, width, width
    ''' units, taper points and scaling style. They sit on top of the base attributes, and equality,
    ''' hashing, the details text and serialization all cover the same set of fields.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), Equivalence.IEquivatable(Of Attributes)

      ''' <summary>
      ''' Backing store for TaperPoints. Within this class it is assigned only by that property's
      ''' setter, so it holds either Nothing or a filtered array sorted by X.
      ''' </summary>
      Private _TaperPoints As IReadOnlyList(Of Point2d)

      Public Sub New()
        MyBase.New()
      End Sub

      ''' <summary>
      ''' Builds one line per field that has a value, each indented by two spaces and joined with
      ''' newlines. Unset or empty fields are skipped, so attributes with nothing set give an empty
      ''' string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        ' Widths are labelled px when no width units are set, or when the base system is Unset.
        Dim widthUnit As String = "px"
        If Me.WidthUnits.HasValue Then
          Dim units = Me.WidthUnits.Value
          If units.BaseSystem <> UnitSystem.Unset Then
            widthUnit = units.Symbol
          End If
        End If
        Dim detailsList As New List(Of String)
        ' Lengths are joined with commas and keep their sign, so a dash-gap pattern of {5, -5} is
        ' listed as 5,-5.
        If Me.Segments IsNot Nothing AndAlso Me.Segments.Count > 0 Then detailsList.Add($"Segments = {String.Join(",", Me.Segments)}")
        If Me.CapStyle.HasValue Then detailsList.Add($"Cap Style = {CapStyle}")
        If Me.JoinStyle.HasValue Then detailsList.Add($"Join Style = {JoinStyle}")
        If Me.Width.HasValue Then detailsList.Add($"Width = {Grasshopper.Kernel.GH_Format.FormatDouble(Me.Width.Value)} {widthUnit}")
        If Me.TaperPoints IsNot Nothing AndAlso Me.TaperPoints.Count > 0 Then
          ' Each taper point gives its own line, with Y as the width and X as the position. A
          ' point at X 0.25 with height 2 reports width 2 at position 0.25, using the same unit
          ' label as Width.
          For index As Integer = 0 To Me.TaperPoints.Count - 1
            Dim p As Point2d = Me.TaperPoints(index)
            detailsList.Add($"Taper Width = {Grasshopper.Kernel.GH_Format.FormatDouble(p.Y)} {widthUnit} at position {Grasshopper.Kernel.GH_Format.FormatDouble(p.X)}")
          Next
        End If
        If Me.WidthUnits.HasValue Then detailsList.Add($"Width Units = {Me.WidthUnits.Value}")
        ' The whitespace filter drops any blank entry before the two-space indent is added.
        Return String.Join(Environment.NewLine, detailsList.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
      End Function

      Public Property Segments As IReadOnlyList(Of Double)
      Public Property CapStyle As LineCapStyle?
      Public Property JoinStyle As LineJoinStyle?
      Public Property Width As Double?
      ''' <summary>
      ''' Supplies both the unit label that ToDetails prints after Width and taper heights, and its
      ''' own Width Units line.
      ''' </summary>
      Public Property WidthUnits As ModelUnitSystem.Value?
      ''' <summary>
      ''' Not shown by ToDetails, but still takes part in equality, hashing and serialization.
      ''' </summary>
      Friend Property ScalingStyle As DisplayScalingStyle?

      Public Property TaperPoints As IReadOnlyList(Of Point2d)
        Get
          Return _TaperPoints
        End Get
        Set(value As IReadOnlyList(Of Point2d))
          If value Is Nothing Then
            _TaperPoints = Nothing
            Exit Property
          End If
          ' Drops points with X outside 0..1 or a non-finite height, and sorts by X with the
          ' highest first for equal X. The taper methods rely on both rules. Empty input stays an
          ' empty array, which removes the taper, while Nothing leaves the taper alone.
          _TaperPoints = value.Where(Function(point As Point2d) 0 <= point.X AndAlso point.X <= 1 AndAlso Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y)).OrderBy(Function(point) point.X).ThenByDescending(Function(point) point.Y).ToArray()
        End Set
      End Property

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' Hashes the same fields that Equivalents compares, so equal attributes hash alike.
        Return MyBase.GetHashCode(comparer) Xor comparer.GetHashCode(Me.Segments) Xor comparer.GetHashCode(Me.CapStyle) Xor comparer.GetHashCode(Me.JoinStyle) Xor comparer.GetHashCode(Me.Width) Xor comparer.GetHashCode(Me.WidthUnits) Xor comparer.GetHashCode(Me.TaperPoints) Xor comparer.GetHashCode(Me.ScalingStyle)
      End Function

      ''' <summary>
      ''' Wraps the incoming comparer as an equivalence comparer and defers to Equivalents, so
      ''' structural equality and Equivalents share one definition.
      ''' </summary>
      Protected Overrides Function [Equals](other As Object, comparer As IEqualityComparer) As Boolean
        Return Me.Equivalents(TryCast(other, Attributes), Equivalence.EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Implements IEquatable with the default equivalence, reusing the same field-by-field
      ''' comparison.
      ''' </summary>
      Private Overloads Function [Equals](other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, Equivalence.EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' The base attributes must match first, then each linetype field in turn. The And chain
      ''' stops at the first field that differs.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean
        Return (MyBase.Equivalents(other, comparer) AndAlso
          comparer.Equivalents(Me.Segments, other.Segments) AndAlso
          comparer.Equivalents(Me.CapStyle, other.CapStyle) AndAlso
          comparer.Equivalents(Me.JoinStyle, other.JoinStyle) AndAlso
          comparer.Equivalents(Me.Width, other.Width) AndAlso
          comparer.Equivalents(Me.WidthUnits, other.WidthUnits) AndAlso
          comparer.Equivalents(Me.TaperPoints, other.TaperPoints) AndAlso
          comparer.Equivalents(Me.ScalingStyle, other.ScalingStyle))
      End Function

      ''' <summary>
      ''' Explicit interface implementation that simply forwards to Equivalents.
      ''' </summary>
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Builds a new ModelLinetype from these attributes.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelLinetype(Me)
      End Function

      ''' <summary>
      ''' The standard Continuous linetype, found by id, shows its path instead of the base text.
      ''' </summary>
      Public Overrides Function ToString() As String
        If Me.Id = ModelLinetype.Continuous.Id Then Return CStr(ModelLinetype.Continuous.Path)
        Return MyBase.ToString()
      End Function

      ''' <summary>
      ''' Allows a plain path string wherever attributes are expected. Only Path is set, and a
      ''' Nothing string stays Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As Attributes
        If path Is Nothing Then Return Nothing
        Return New Attributes With {.Path = path}
      End Operator

      ''' <summary>
      ''' Converts a Rhino Linetype into attributes. A Nothing linetype gives Nothing.
      ''' </summary>
      Friend Shared Shadows Function From(linetype As Linetype, Optional document As RhinoDoc = Nothing) As Attributes
        If linetype Is Nothing Then Return Nothing

        ' Continuous is matched by id and returns a copy of the standard entry.
        If linetype.Id = ModelLinetype.Continuous.Id Then
          Return ModelLinetype.Continuous.ToAttributes()
        End If

        ' The array is sized to the segment count, so a linetype with no segments gives an empty
        ' pattern, which ToDetails then leaves out.
        Dim segmentPattern As Double() = New Double(linetype.SegmentCount - 1) {}
        For i = 0 To linetype.SegmentCount - 1
          ' Both values are placeholders that GetSegment overwrites through its output arguments.
          Dim segmentLength As Double = Double.MinValue
          Dim segmentVisible As Boolean = True
          linetype.GetSegment(i, segmentLength, segmentVisible)
          ' Visible segments are stored positive and gaps negative: a 5-unit dash followed by a
          ' 5-unit gap becomes {5, -5}.
          Dim sign As Double = If(segmentVisible, 1.0, -1.0)
          segmentPattern(i) = segmentLength * sign
        Next

        ' Path goes straight into its backing field. TaperPoints goes through its setter, so
        ' Rhino's points are filtered and sorted as well. UserText falls back to the shared empty
        ' value when there are no user strings. ScalingStyle is 1 when AlwaysModelDistances is set
        ' and 0 otherwise.
        Return New Attributes() With {
          ._Path = ModelContentName.From(linetype),
          .UserText = If(linetype.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(linetype.GetUserStrings())),
          .Segments = segmentPattern,
          .CapStyle = linetype.LineCapStyle,
          .JoinStyle = linetype.LineJoinStyle,
          .Width = linetype.Width,
          .WidthUnits = GetUnitSystem(linetype),
          .TaperPoints = linetype.GetTaperPoints(),
          .ScalingStyle = CType(If(linetype.AlwaysModelDistances, 1, 0), DisplayScalingStyle)
        }
      End Function

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' When the base fails, it returns False at once and writes none of this class's fields.
        If Not MyBase.WriteData(writer) Then Return False

        ' Keys and order must match ReadData. Renaming a key stops older saved data from being
        ' read.
        ModelData.Write(writer, "Segments", Me.Segments)
        ModelData.Write(writer, "CapStyle", Me.CapStyle)
        ModelData.Write(writer, "JoinStyle", Me.JoinStyle)
        ModelData.Write(writer, "Width", Me.Width)
        ' WidthUnits is stored as a chunk, not a plain value, and must be read back with
        ' ReadChunk.
        ModelData.WriteChunk(writer, "WidthUnits", Me.WidthUnits)
        ModelData.Write(writer, "TaperPoints", Me.TaperPoints)
        ModelData.Write(writer, "ScalingStyle", Me.ScalingStyle)

        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' When the base fails, it returns False before reading any linetype fields, so they keep
        ' their current values.
        If Not MyBase.ReadData(reader) Then Return False

        ' Mirrors WriteData key for key.
        ModelData.Read(reader, "Segments", Me.Segments)
        ModelData.Read(reader, "CapStyle", Me.CapStyle)
        ModelData.Read(reader, "JoinStyle", Me.JoinStyle)
        ModelData.Read(reader, "Width", Me.Width)
        ModelData.ReadChunk(reader, "WidthUnits", Me.WidthUnits)
        ' Uses the same key that WriteData used for taper points.
        ModelData.Read(reader, "TaperPoints", Me.TaperPoints)
        ModelData.Read(reader, "ScalingStyle", Me.ScalingStyle)

        Return True
      End Function
    End Class

  End Class
End Namespace
