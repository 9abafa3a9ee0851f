' Wraps a Rhino linetype as Grasshopper model content, keeping the dash segments, cap and join
' styles, unit system, start and end widths and width taper points in the nested Attributes.
' Values arrive from a document index, a Rhino Linetype, a name string or the Continuous preset.
' ToLinetype writes them back onto a Rhino Linetype and applies only the values that are set.
' Baking adds that linetype to the document table, and pushing resolves it through
' Attributes.PushReference and records it as id:name. Attributes also hash these fields and
' serialize them under fixed keys.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Runtime

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Represents a Rhino linetype model content.
  ''' </summary>
  <Kernel.Types.TypeName("Model Linetype")>
  <Kernel.Types.TypeDescription("Rhino model linetype")>
  Public NotInheritable Class GH_ModelLinetype
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

#Region " Properties "
    ''' <summary>
    ''' Gets contextual information.
    ''' </summary>
    Public Overrides Function ToDetails() As String
      Return Nothing
    End Function

    Public Function ToAttributes() As Attributes
      Return Me.DuplicateAttributes
    End Function

    ''' <summary>
    ''' Retypes the base attribute storage as the linetype-specific Attributes so the getters below
    ''' can reach the linetype fields.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return MyBase.Attribs
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return New Attributes
      End Get
    End Property

    Public ReadOnly Property Segments As IReadOnlyList(Of Double)
      Get
        Return Attribs.Segments
      End Get
    End Property

    ''' <summary>
    ''' Nothing means the style is unspecified, and ToLinetype then keeps whatever the target
    ''' already has; the same holds for JoinStyle, StartWidth and EndWidth.
    ''' </summary>
    Public ReadOnly Property CapStyle As Rhino.DocObjects.LineCapStyle?
      Get
        Return Attribs.CapStyle
      End Get
    End Property

    Public ReadOnly Property JoinStyle As Rhino.DocObjects.LineJoinStyle?
      Get
        Return Attribs.JoinStyle
      End Get
    End Property

    ''' <summary>
    ''' The unit system the segment lengths are given in. From fills it when a document is passed,
    ''' and ReadData fills it from the stored internal id.
    ''' </summary>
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

#Region " Factory "
    ''' <summary>
    ''' Throws for a Nothing document and returns Nothing for an index with no linetype; a found
    ''' linetype is captured together with the document's model units.
    ''' </summary>
    Public Shared Function FromIndex(document As RhinoDoc, index As Integer) As GH_ModelLinetype
      If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
      Dim obj = document.Linetypes.FindIndex(index)

      If obj Is Nothing Then
        Return Nothing
      End If

      Return Attributes.From(obj, document)
    End Function

    ''' <summary>
    ''' The preset only names a linetype and sets no segments, so ToLinetype leaves a target's
    ''' segment list unchanged.
    ''' </summary>
    Public Shared ReadOnly Property Continuous As GH_ModelLinetype
      Get
        Return New Attributes With {
            .Name = "Continuous",
            .IconName = "Continuous",
            .CanBeScaled = False
        }
      End Get
    End Property

#End Region

#Region " Casting "
    Public Shared Widening Operator CType(name As String) As GH_ModelLinetype
      Return Attributes.From(name)
    End Operator
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelLinetype
      Return If(attributes Is Nothing, Nothing, New GH_ModelLinetype With {.Attribs = attributes})
    End Operator
    Public Shared Widening Operator CType(linetype As Rhino.DocObjects.Linetype) As GH_ModelLinetype
      Return Attributes.From(linetype)
    End Operator
    Protected Overrides Function CastFrom(source As Object) As Boolean
      ' Only strings are accepted, and they are converted by name through Attributes.From; any
      ' other source type reports False.
      If TypeOf source Is String Then
        Me.Attribs = Attributes.From(CStr(source))
        Return True
      Else
        Return False
      End If
    End Function
#End Region

#Region " Functions "
    ''' <summary>
    ''' Writes the set attribute values onto target, or onto a new Linetype, and returns it. Only
    ''' the name is always overwritten.
    ''' </summary>
    Friend Function ToLinetype(Optional target As Linetype = Nothing) As Linetype
      If target Is Nothing Then target = New Linetype

      With target
        ' A temporary headless document is passed to SetSegments. Its model unit system is first
        ' set to the stored units when there are any, and it is disposed as soon as the segments
        ' are set.
        Using doc = RhinoDoc.CreateHeadless(Nothing)
          If Attribs.Units.HasValue Then
            ' The False argument switches the unit setting without scaling anything in the empty
            ' headless document.
            doc.AdjustModelUnitSystem(Attribs.Units.Value.ToRhinoUnitSystem(), False)
          End If
          ' A Nothing Segments leaves the target's segments alone.
          If Attribs.Segments IsNot Nothing Then
            Dim list As New List(Of Double)
            For Each i In Attribs.Segments
              list.Add(i)
            Next
            .SetSegments(doc, list)
          End If
        End Using
        If Attribs.CapStyle.HasValue Then
          .CapStyle = Attribs.CapStyle.Value
        End If
        If Attribs.JoinStyle.HasValue Then
          .JoinStyle = Attribs.JoinStyle.Value
        End If
        If Attribs.StartWidth.HasValue Then
          .StartWidth = Attribs.StartWidth.Value
        End If
        If Attribs.EndWidth.HasValue Then
          .EndWidth = Attribs.EndWidth.Value
        End If
        ' The taper points are copied into a new list before SetWidthTaper. Nothing leaves the
        ' target's taper alone, while an empty array is still passed on.
        If Attribs.TaperPoints IsNot Nothing Then
          Dim points As New List(Of Point2d)
          points.AddRange(Attribs.TaperPoints)
          .SetWidthTaper(points)
        End If
        .SetName(Attribs.Name)
      End With

      Return target
    End Function
#End Region

#Region " Baking "
    ''' <summary>
    ''' Adds a new linetype on every bake, with no lookup of an existing one by name. att is moved
    ''' to the active layer and set to take its linetype from the layer even if Add then returns
    ''' Guid.Empty.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, <Out> ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If doc.ActiveLayer.Exists Then
        Dim id = doc.Linetypes.Add(ToLinetype())
        att.LayerIndex = doc.ActiveLayer.Index
        att.LinetypeSource = Rhino.DocObjects.ObjectLinetypeSource.LinetypeFromLayer

        ' Guid.Empty from Add means failure and falls through to the Empty result below.
        If (id <> Guid.Empty) Then
          obj_guid = id
          Return True
        End If
      End If
      obj_guid = Guid.Empty
      Return False
    End Function

    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLinetype) As Linetype
      Return value.Attribs.PushReference(context)
    End Function
#End Region

#Region " ModelContentEnabler "
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return New ModelContentEnabler
      End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLinetype)
      Protected Overrides Function SubPushContent(modelContent As GH_ModelLinetype, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim lt = PushReference(context, modelContent)
        ' The external id is the pushed linetype's id, a colon and its name.
        externalId = lt.Id.ToString() & ":" & lt.Name

        Return True
      End Function
    End Class
#End Region

#Region " Nested types "
    ''' <summary>
    ''' Holds the linetype data. Every property left Nothing is treated as unspecified by
    ''' ToLinetype.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      Public Property Segments As Double()
      Public Property CapStyle As Rhino.DocObjects.LineCapStyle?
      Public Property JoinStyle As Rhino.DocObjects.LineJoinStyle?
      Public Property Units As GH_ModelUnitSystem
      Public Property StartWidth As Double?
      Public Property EndWidth As Double?
      Public Property TaperPoints As Point2d()

      ''' <summary>
      ''' Name is left out of the hash and an unset field contributes 0. Each step multiplies in
      ''' Long and folds back to 32 bits with Long.GetHashCode, so the running value never leaves
      ''' Int32 range and the next product never overflows Long.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Const Seed As Integer = 2095487372
        Const M As Integer = 692672206

        Dim hashCode As Long = Seed
        hashCode = (hashCode * M + (If(Me.Segments Is Nothing, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.Segments)))).GetHashCode()
        hashCode = (hashCode * M + (If(Me.Units Is Nothing, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.Units)))).GetHashCode()
        hashCode = (hashCode * M + (If(Not Me.CapStyle.HasValue, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.CapStyle.Value)))).GetHashCode()
        hashCode = (hashCode * M + (If(Not Me.JoinStyle.HasValue, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.JoinStyle.Value)))).GetHashCode()
        hashCode = (hashCode * M + (If(Not Me.StartWidth.HasValue, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.StartWidth.Value)))).GetHashCode()
        hashCode = (hashCode * M + (If(Not Me.EndWidth.HasValue, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.EndWidth.Value)))).GetHashCode()
        hashCode = (hashCode * M + (If(Me.TaperPoints Is Nothing, 0, StructuralComparisons.StructuralEqualityComparer.GetHashCode(Me.TaperPoints)))).GetHashCode()
        Return CInt(hashCode)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(other, Nothing) Then Return False
        If ReferenceEquals(other, Me) Then Return True
        Return False
      End Function
      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim target = New Attributes
        Me.CopyTo(target)
        Return target
      End Function
      Public Overrides Function ToGoo() As Kernel.Types.IGH_Goo
        Return New GH_ModelLinetype With {.Attribs = Me}
      End Function
      Public Shared Widening Operator CType(name As String) As Attributes
        Return GH_ModelLinetype.Attributes.From(name)
      End Operator
      ''' <summary>
      ''' Copies every linetype field. A Nothing taper stays Nothing through ?., and Units is filled
      ''' only when a document is given, from its model unit system.
      ''' </summary>
      Public Overloads Shared Function From(linetype As Rhino.DocObjects.Linetype, Optional document As Rhino.RhinoDoc = Nothing) As GH_ModelLinetype.Attributes
        If linetype Is Nothing Then Throw New ArgumentNullException(NameOf(linetype))

        Dim attributes As Attributes = New GH_ModelLinetype.Attributes

        With linetype
          attributes.Name = .Name
          attributes.Segments = .GetSegments()
          attributes.CapStyle = .CapStyle
          attributes.JoinStyle = .JoinStyle
          attributes.StartWidth = .StartWidth
          attributes.EndWidth = .EndWidth
          attributes.TaperPoints = .GetWidthTaper()?.ToArray()
          If document IsNot Nothing Then
            attributes.Units = document.ModelUnitSystem.ToGH_ModelUnitSystem()
          End If
        End With

        Return attributes
      End Function

      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Array counts are written before their items so ReadData can size the arrays; Nothing
        ' arrays become count 0.
        If Not writer.TryWrite("LineType.Attributes.10.1.Segments.Count", If(Segments Is Nothing, 0, Segments.Length)) Then Return False
        If Segments IsNot Nothing Then
          For i = 0 To Segments.Length - 1
            Dim val = Segments(i)
            If Not writer.TryWrite("LineType.Attributes.10.1.Segments.Item", i, val) Then Return False
          Next
        End If
        If Not writer.TryWrite("LineType.Attributes.10.1.CapStyle", CapStyle) Then Return False
        If Not writer.TryWrite("LineType.Attributes.10.1.JoinStyle", JoinStyle) Then Return False
        ' Units are stored by InternalId, with 0 when no unit system is set.
        If Not writer.TryWrite("LineType.Attributes.10.1.Units", If(Units Is Nothing, 0, Units.InternalId)) Then Return False
        If Not writer.TryWrite("LineType.Attributes.10.1.StartWidth", StartWidth) Then Return False
        If Not writer.TryWrite("LineType.Attributes.10.1.EndWidth", EndWidth) Then Return False
        If Not writer.TryWrite("LineType.Attributes.10.1.TaperPoints.Count", If(TaperPoints Is Nothing, 0, TaperPoints.Length)) Then Return False
        If TaperPoints IsNot Nothing Then
          For i = 0 To TaperPoints.Length - 1
            Dim val = TaperPoints(i)
            If Not writer.TryWrite("LineType.Attributes.10.1.TaperPoints.Item", i, val) Then Return False
          Next
        End If
        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        Dim SegmentsCount As Integer = Nothing
        ' The segment and taper counts are required, and a missing one fails the read. The style,
        ' unit and width keys are optional and leave their property as it was when missing.
        If Not reader.TryRead(Of Integer)("LineType.Attributes.10.1.Segments.Count", SegmentsCount) Then Return False
        ' Count 0 gives an empty array, not Nothing, so after a round trip ToLinetype passes an
        ' empty segment list where it would have skipped a Nothing one.
        ReDim Segments(SegmentsCount - 1)
        For i As Integer = 0 To SegmentsCount - 1
          If Not reader.TryRead(Of Double)("LineType.Attributes.10.1.Segments.Item", i, Segments(i)) Then Return False
        Next
        Dim CapStyle_Internal As Rhino.DocObjects.LineCapStyle = Nothing
        If reader.TryRead(Of Rhino.DocObjects.LineCapStyle)("LineType.Attributes.10.1.CapStyle", CapStyle_Internal) Then
          CapStyle = CapStyle_Internal
        End If
        Dim JoinStyle_Internal As Rhino.DocObjects.LineJoinStyle = Nothing
        If reader.TryRead(Of Rhino.DocObjects.LineJoinStyle)("LineType.Attributes.10.1.JoinStyle", JoinStyle_Internal) Then
          JoinStyle = JoinStyle_Internal
        End If
        Dim Units_Internal As Integer = Nothing
        If reader.TryRead(Of Integer)("LineType.Attributes.10.1.Units", Units_Internal) Then
          ' Turns the stored InternalId back into a unit system object.
          Units = GH_ModelUnitSystem.GetFromInternalId(Units_Internal)
        End If
        Dim StartWidth_internal As Double = Nothing
        If reader.TryRead(Of Double)("LineType.Attributes.10.1.StartWidth", StartWidth_internal) Then
          StartWidth = StartWidth_internal
        End If
        Dim EndWidth_internal As Double = Nothing
        If reader.TryRead(Of Double)("LineType.Attributes.10.1.EndWidth", EndWidth_internal) Then
          EndWidth = EndWidth_internal
        End If
        Dim TaperPointsCount As Integer = Nothing
        If Not reader.TryRead(Of Integer)("LineType.Attributes.10.1.TaperPoints.Count", TaperPointsCount) Then Return False
        ' As with segments, count 0 gives an empty taper array, which ToLinetype then hands to
        ' SetWidthTaper.
        ReDim TaperPoints(TaperPointsCount - 1)
        For i As Integer = 0 To TaperPointsCount - 1
          ' The first failed item read returns False, and later points stay at their default
          ' Point2d.
          If Not reader.TryRead(Of Point2d)("LineType.Attributes.10.1.TaperPoints.Item", i, TaperPoints(i)) Then Return False
        Next

        Return True
      End Function
    End Class
#End Region
  End Class
End Namespace
