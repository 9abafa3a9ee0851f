' Wraps the linetype and print-width settings of a Rhino object as Grasshopper model values. Each
' is a sealed class holding a nested Value structure that records where the setting comes from
' (layer, parent or the object itself) and, for the object case, the linetype or the width. The
' classes hand display, equality, hashing and serialization to their structure. Their widening
' conversions map a structure equal to one of the shared instances back to that instance instead
' of allocating a new one. Cast turns loosely typed input into a wrapper, or Nothing when it
' cannot, and each structure writes only the keys its source needs.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino.DocObjects
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Rhino object linetype.
  ''' </summary>
  <TypeName("Linetype")>
  <TypeDescription("Rhino object linetype")>
  Public NotInheritable Class ObjectDraftingLinetype : Inherits ModelValue

    ''' <summary>
    ''' Holds the whole setting. Every property, comparison and the stored form of this wrapper come
    ''' from this structure.
    ''' </summary>
    Private _Value As Value

    ''' <summary>
    ''' Hashes only the structure, which matches Equals below since that also compares nothing but
    ''' _Value.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return _Value.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Dim otherLinetype = TryCast(other, ObjectDraftingLinetype)
      If TypeOf other IsNot ObjectDraftingLinetype Then
        Return False
      End If
      Return otherLinetype._Value.Equals(_Value)
    End Function

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Shared instances returned by the conversion from Value whenever a structure equals their
    ''' value, so the common settings reuse one object.
    ''' </summary>
    Friend Shared ReadOnly Property ByLayer As ObjectDraftingLinetype = New ObjectDraftingLinetype(ObjectDraftingLinetype.Value.ByLayer)
    Friend Shared ReadOnly Property ByParent As ObjectDraftingLinetype = New ObjectDraftingLinetype(ObjectDraftingLinetype.Value.ByParent)
    Friend Shared ReadOnly Property Continuous As ObjectDraftingLinetype = New ObjectDraftingLinetype(ObjectDraftingLinetype.Value.Continuous)

    Public Sub New(value As Value)
      _Value = value
    End Sub
    ''' <summary>
    ''' Scripts receive the bare structure rather than this wrapper.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Value.ToString()
      End Get
    End Property

    Public ReadOnly Property Source As ObjectLinetypeSource
      Get
        Return _Value.Source
      End Get
    End Property

    ''' <summary>
    ''' For an object source with no stored linetype this reports Continuous, because the
    ''' structure's property substitutes it.
    ''' </summary>
    Public ReadOnly Property Linetype As ModelLinetype
      Get
        Return _Value.Linetype
      End Get
    End Property

    Public Shared Widening Operator CType(data As ObjectDraftingLinetype) As Value
      Return data._Value
    End Operator

    ''' <summary>
    ''' Each test uses the structure's Equals, so a value matching a shared instance returns that
    ''' instance. Anything else gets a new wrapper.
    ''' </summary>
    Public Shared Widening Operator CType(data As Value) As ObjectDraftingLinetype
      If data.Equals(ByLayer._Value) Then
        Return ObjectDraftingLinetype.ByLayer
      ElseIf data.Equals(ObjectDraftingLinetype.ByParent._Value) Then
        Return ObjectDraftingLinetype.ByParent
      ElseIf data.Equals(ObjectDraftingLinetype.Continuous._Value) Then
        Return ObjectDraftingLinetype.Continuous
      Else
        Return New ObjectDraftingLinetype(data)
      End If
    End Operator


    ''' <summary>
    ''' Any T that a ModelLinetype can be assigned to receives the Linetype property, whatever the
    ''' source. For a layer or parent source built by the shown constructors or by Read, that is
    ''' Nothing.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(ModelLinetype)) Then
        target = CType(CObj(Me.Linetype), T)
        Return True
      End If
      Return MyBase.CastTo(Of T)(target)
    End Function

    ''' <summary>
    ''' Accepts a bare structure or a ModelLinetype and returns Nothing for anything else, so
    ''' callers must check the result.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ObjectDraftingLinetype
      If TypeOf source Is ObjectDraftingLinetype.Value Then
        Return CType(CType(source, ObjectDraftingLinetype.Value), ObjectDraftingLinetype)
      End If
      Dim data = TryCast(source, ModelLinetype)
      If data IsNot Nothing Then
        ' A none linetype maps to the shared By Layer instance rather than to an object source
        ' holding it.
        If data.IsNone Then
          Return ObjectDraftingLinetype.ByLayer
        Else
          ' Goes through the structure conversion, which gives an object source. This path builds
          ' a new wrapper without the shared-instance lookup.
          Return New ObjectDraftingLinetype(CType(data, ObjectDraftingLinetype.Value))
        End If
      Else
        Return Nothing
      End If
    End Function


    ''' <summary>
    ''' Stored through the structure's own serialization, so the keys written are those chosen in
    ''' ISerializable_Write below.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(Of ObjectDraftingLinetype.Value)(writer, _Value)
    End Function


    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(Of ObjectDraftingLinetype.Value)(reader, _Value)
    End Function


    ''' <summary>
    ''' Pairs a source with an optional linetype. Only an object source keeps a linetype, and the
    ''' Linetype property reports Continuous when that source has none.
    ''' </summary>
    Public Structure Value
      Implements GH_ISerializable, IStructuralEquatable, IComparable
      Implements IEquivatable(Of Value)

      Private _Source As ObjectLinetypeSource
      Private _Linetype As ModelLinetype

      ''' <summary>
      ''' Built through the widening conversions: By Layer and By Parent from a source alone,
      ''' Continuous from a linetype alone.
      ''' </summary>
      Public Shared ReadOnly Property ByLayer As Value = ObjectLinetypeSource.LinetypeFromLayer
      Public Shared ReadOnly Property ByParent As Value = ObjectLinetypeSource.LinetypeFromParent
      Public Shared ReadOnly Property Continuous As Value = ModelLinetype.Continuous

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
      ''' <summary>
      ''' An object source shows the linetype path. A missing linetype therefore displays the path
      ''' of Continuous, since the property substitutes it.
      ''' </summary>
      Public Overrides Function ToString() As String
        Select Case Source
          Case ObjectLinetypeSource.LinetypeFromLayer
            Return "By Layer"
          Case ObjectLinetypeSource.LinetypeFromParent
            Return "By Parent"
          Case ObjectLinetypeSource.LinetypeFromObject
            Dim path As ModelContentName? = Linetype?.Path
            Return CType(path.Value, String)
        End Select
      End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

      ''' <summary>
      ''' An undefined source value is ignored, leaving the structure with its default fields.
      ''' </summary>
      Public Sub New(source As ObjectLinetypeSource)
        If System.Enum.IsDefined(GetType(ObjectLinetypeSource), source) Then
          Me._Source = source
          If source = ObjectLinetypeSource.LinetypeFromObject Then
            Me._Linetype = Nothing
          End If
        End If
      End Sub

      ''' <summary>
      ''' A linetype alone always means an object source. Nothing is kept as is and later reads back
      ''' as Continuous.
      ''' </summary>
      Public Sub New(value As ModelLinetype)
        Me._Source = ObjectLinetypeSource.LinetypeFromObject
        Me._Linetype = value
      End Sub

      ''' <summary>
      ''' The linetype is kept only for an object source. For a layer or parent source it is
      ''' dropped, so (LinetypeFromLayer, any linetype) equals By Layer.
      ''' </summary>
      Public Sub New(source As ObjectLinetypeSource, value As ModelLinetype)
        If System.Enum.IsDefined(GetType(ObjectLinetypeSource), source) Then
          Me._Source = source
          If source = ObjectLinetypeSource.LinetypeFromObject Then
            Me._Linetype = value
          End If
        End If
      End Sub

      ''' <summary>
      ''' Returns the properties, not the fields, so an object source without a linetype
      ''' deconstructs to Continuous.
      ''' </summary>
      Public Sub Deconstruct(<Out> ByRef source As ObjectLinetypeSource, <Out> ByRef value As ModelLinetype)
        source = Me.Source
        value = Me.Linetype
      End Sub

      Public ReadOnly Property Source As ObjectLinetypeSource
        Get
          Return Me._Source
        End Get
      End Property

      ''' <summary>
      ''' For a layer or parent source this returns the field, which the shown constructors and Read
      ''' never set.
      ''' </summary>
      Public ReadOnly Property Linetype As ModelLinetype
        Get
          If Me.Source = ObjectLinetypeSource.LinetypeFromObject Then
            Return If(Me._Linetype, ModelLinetype.Continuous)
          Else
            Return Me._Linetype
          End If
        End Get
      End Property

      Public Shared Widening Operator CType(source As ObjectLinetypeSource) As Value
        Return New Value(source)
      End Operator


      Public Shared Widening Operator CType(value As Value) As ObjectLinetypeSource
        Return value.Source
      End Operator

      Public Shared Widening Operator CType(color As ModelLinetype) As Value
        Return New Value(color)
      End Operator

      Public Shared Widening Operator CType(value As Value) As ModelLinetype
        Return value.Linetype
      End Operator

      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      Public Overrides Function GetHashCode() As Integer
        Return Me.GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' Hashes the linetype when there is one and the source otherwise. Two values equal by
      ''' Equivalents compare the same linetype, so they land on the same branch.
      ''' </summary>
      Public Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        If Me.Linetype IsNot Nothing Then
          Return comparer.GetHashCode(DirectCast(CType(Me.Linetype, ModelLinetype), Object))
        End If
        Return comparer.GetHashCode(CType(Me.Source, Object))
      End Function

      ''' <summary>
      ''' Compares linetypes with Object.Equals, whereas Equals(Object) goes through Equivalents
      ''' with the default equality comparison.
      ''' </summary>
      Public Overloads Function Equals(other As Value) As Boolean
        Return Me.Source = other.Source AndAlso Object.Equals(Me.Linetype, other.Linetype)
      End Function

      ''' <summary>
      ''' Wraps the standard comparer so that both source and linetype are compared by the same
      ''' rules as Equivalents.
      ''' </summary>
      Public Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        Return TypeOf other Is Value AndAlso Me.Equivalents(CType(other, Value), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Friend Function Equivalents(other As Value, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Value).Equivalents
        Return comparer.Equivalents(Me.Source, other.Source) AndAlso
          comparer.Equivalents(Me.Linetype, other.Linetype)
      End Function

      Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If Not TypeOf obj Is Value Then
          Throw New ArgumentException()
        End If
        Return Me.CompareTo(CType(obj, Value))
      End Function
      ''' <summary>
      ''' Orders by source rank first and only then by linetype path. For example, a none linetype
      ''' (rank 0) sorts before By Layer (1), By Parent (2) and any other object linetype (4).
      ''' </summary>
      Public Overloads Function CompareTo(other As Value) As Integer
        Dim comp As Integer = Me.SourceOrder().CompareTo(other.SourceOrder())
        If comp <> 0 Then
          Return comp
        End If
        Return ModelContentName.Comparer.Compare(Me.Linetype?.Path, other.Linetype?.Path)
      End Function

      ''' <summary>
      ''' Gives the sort rank of the source. An undefined source gets Integer.MaxValue, so it sorts
      ''' after every defined one.
      ''' </summary>
      Private Function SourceOrder() As Integer
        Select Case Me._Source
          Case ObjectLinetypeSource.LinetypeFromLayer
            Return 1
          Case ObjectLinetypeSource.LinetypeFromParent
            Return 2
          Case ObjectLinetypeSource.LinetypeFromObject
            ' Calls IsNone on the property, which for an object source is never Nothing because of
            ' the Continuous substitution.
            If Me.Linetype.IsNone Then
              Return 0
            End If

            Return 4
          Case Else
            Return Integer.MaxValue
        End Select
      End Function


      ''' <summary>
      ''' The Source key is omitted for the layer source, so By Layer is written with no keys at
      ''' all.
      ''' </summary>
      Private Function ISerializable_Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        If Me._Source <> ObjectLinetypeSource.LinetypeFromLayer Then
          writer.SetInt32("Source", CInt(Me._Source))
        End If

        ' The linetype is written only for an object source with a linetype stored. When
        ' it is omitted, reading leaves _Linetype as Nothing, which the Linetype property reports
        ' as Continuous.
        If Me._Source = ObjectLinetypeSource.LinetypeFromObject AndAlso Me._Linetype IsNot Nothing Then
          ModelData.Write(Of ModelLinetype)(writer, "Linetype", Me._Linetype)
        End If

        Return True
      End Function


      ''' <summary>
      ''' Rebuilds both fields from the reader, replacing whatever the structure held before.
      ''' </summary>
      Private Function ISerializable_Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Dim storedSource As Integer

        Dim storedLinetype As ModelLinetype = Nothing
        ' A missing Source key reads as 0 and then goes through the same checks as a stored
        ' number.
        If Not reader.TryGetInt32("Source", storedSource) Then
          storedSource = 0
        End If

        ' The linetype is read before the source is known. It is kept only if the source turns out
        ' to be an object source.
        ModelData.Read(Of ModelLinetype)(reader, "Linetype", storedLinetype)

        ' A stored 1 is taken as an object source with whatever linetype was read. Any other
        ' defined value becomes that source with no linetype, and an undefined one falls back to
        ' the layer source.
        If storedSource = 1 Then
          Me._Source = ObjectLinetypeSource.LinetypeFromObject
          Me._Linetype = storedLinetype
        Else

          If System.Enum.IsDefined(GetType(ObjectLinetypeSource), storedSource) Then
            Me._Source = CType(storedSource, ObjectLinetypeSource)
          Else
            Me._Source = ObjectLinetypeSource.LinetypeFromLayer
          End If
          Me._Linetype = Nothing
        End If

        Return True
      End Function
      ''' <summary>
      ''' Works on a copy of this structure, so this value keeps its own linetype. The copy holds
      ''' the result of the linetype's AsFrozen(True), or Nothing when there is no linetype.
      ''' </summary>
      Friend Function AsFrozen() As Value
        Dim clone As Value = Me
        clone._Linetype = DirectCast(Me._Linetype?.AsFrozen(True), ModelLinetype)
        Return clone
      End Function

    End Structure

  End Class

  ''' <summary>
  ''' Rhino object print width.
  ''' </summary>
  <TypeName("Print Width")>
  <TypeDescription("Rhino object print width")>
  Public NotInheritable Class ObjectDraftingLineWidth : Inherits ModelValue

    ''' <summary>
    ''' Holds the whole setting. Display, equality, hashing and the stored form all come from this
    ''' structure.
    ''' </summary>
    Private _Value As Value

    Public Overrides Function GetHashCode() As Integer
      Return _Value.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Dim otherWidth = TryCast(other, ObjectDraftingLineWidth)
      If TypeOf other IsNot ObjectDraftingLineWidth Then
        Return False
      End If
      Return otherWidth._Value.Equals(_Value)
    End Function

    ''' <summary>
    ''' Returns the structure itself, the same result as the widening conversion to Value.
    ''' </summary>
    Public Function ToAttributes() As Value
      Return _Value
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Shared instances returned by the conversion from Value below when a structure equals one of
    ''' these five settings.
    ''' </summary>
    Friend Shared ReadOnly Property ByLayer As ObjectDraftingLineWidth = New ObjectDraftingLineWidth(ObjectDraftingLineWidth.Value.ByLayer)
    Friend Shared ReadOnly Property ByParent As ObjectDraftingLineWidth = New ObjectDraftingLineWidth(ObjectDraftingLineWidth.Value.ByParent)
    Friend Shared ReadOnly Property [Default] As ObjectDraftingLineWidth = New ObjectDraftingLineWidth(ObjectDraftingLineWidth.Value.Default)
    Friend Shared ReadOnly Property Hairline As ObjectDraftingLineWidth = New ObjectDraftingLineWidth(ObjectDraftingLineWidth.Value.Hairline)
    Friend Shared ReadOnly Property NoPrint As ObjectDraftingLineWidth = New ObjectDraftingLineWidth(ObjectDraftingLineWidth.Value.NoPrint)

    Public Sub New(value As Value)
      _Value = value
    End Sub
    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Value.ToString()
      End Get
    End Property

    Public ReadOnly Property Source As ObjectPlotWeightSource
      Get
        Return _Value.Source
      End Get
    End Property

    ''' <summary>
    ''' Returns 0 for a layer or parent source, the same number as the Default width, so Source is
    ''' what tells the two apart.
    ''' </summary>
    Public ReadOnly Property Width As Double?
      Get
        Return If(_Value.Source = ObjectPlotWeightSource.PlotWeightFromObject, _Value.Width, 0.0)
      End Get
    End Property

    Public Shared Widening Operator CType(data As ObjectDraftingLineWidth) As Value
      Return data._Value
    End Operator

    ''' <summary>
    ''' Equality compares source and width. A number 0.0001 therefore returns the shared Hairline,
    ''' while 0.00005 displays as Hairline but gets its own wrapper.
    ''' </summary>
    Public Shared Widening Operator CType(data As Value) As ObjectDraftingLineWidth
      If data.Equals(ByLayer._Value) Then
        Return ObjectDraftingLineWidth.ByLayer
      ElseIf data.Equals(ObjectDraftingLineWidth.ByParent._Value) Then
        Return ObjectDraftingLineWidth.ByParent
      ElseIf data.Equals(ObjectDraftingLineWidth.Default._Value) Then
        Return ObjectDraftingLineWidth.Default
      ElseIf data.Equals(ObjectDraftingLineWidth.Hairline._Value) Then
        Return ObjectDraftingLineWidth.Hairline
      ElseIf data.Equals(ObjectDraftingLineWidth.NoPrint._Value) Then
        Return ObjectDraftingLineWidth.NoPrint
      Else
        Return New ObjectDraftingLineWidth(data)
      End If
    End Operator


    ''' <summary>
    ''' A number is offered only for an object source. For a layer or parent source this returns
    ''' False without trying the base cast. No Print casts to -1 and Default to 0.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
        If Me.Source <> ObjectPlotWeightSource.PlotWeightFromObject Then
          Return False
        End If
        target = CType(CObj(New GH_Number(Me.Width.Value)), T)
        Return True
      End If
      Return MyBase.CastTo(Of T)(target)
    End Function

    ''' <summary>
    ''' Accepts a bare structure, a ModelLineWidth or anything GH_Convert can turn into a double,
    ''' and returns Nothing for anything else.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ObjectDraftingLineWidth
      If TypeOf source Is ObjectDraftingLineWidth.Value Then
        Return CType(CType(source, ObjectDraftingLineWidth.Value), ObjectDraftingLineWidth)
      End If
      If TypeOf source Is ModelLineWidth Then
        With CType(source, ModelLineWidth)
          ' The inner Value of the ModelLineWidth is converted through the structure conversion,
          ' so it gets an object source unless it is NaN.
          Return New ObjectDraftingLineWidth(CType(.Value, ObjectDraftingLineWidth.Value))
        End With
      Else
        Dim number As Double
        ' A converted NaN becomes a layer source through the Double constructor rather than an
        ' object width.
        If GH_Convert.ToDouble(source, number, GH_Conversion.Both) Then
          Return New ObjectDraftingLineWidth(CType(number, ObjectDraftingLineWidth.Value))
        Else
          Return Nothing
        End If
      End If
    End Function


    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(Of ObjectDraftingLineWidth.Value)(writer, _Value)
    End Function


    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(Of ObjectDraftingLineWidth.Value)(reader, _Value)
    End Function


    ''' <summary>
    ''' Pairs a source with a width. The width is stored for any source but is reported only for an
    ''' object source.
    ''' </summary>
    Public Structure Value
      Implements GH_ISerializable, IComparable

      Private _Source As ObjectPlotWeightSource
      Private _Width As Double

      Public Shared ReadOnly Property ByLayer As Value = ObjectPlotWeightSource.PlotWeightFromLayer
      Public Shared ReadOnly Property ByParent As Value = ObjectPlotWeightSource.PlotWeightFromParent
      ''' <summary>
      ''' These three are object-source widths that ToString and SourceOrder single out: 0 shows as
      ''' Default, 0.0001 as Hairline and -1 as No Print.
      ''' </summary>
      Friend Shared ReadOnly Property [Default] As Value = New Value(ObjectPlotWeightSource.PlotWeightFromObject, value:=0.0)
      Friend Shared ReadOnly Property Hairline As Value = New Value(ObjectPlotWeightSource.PlotWeightFromObject, value:=0.0001)
      Friend Shared ReadOnly Property NoPrint As Value = New Value(ObjectPlotWeightSource.PlotWeightFromObject, value:=-1.0)

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
      ''' <summary>
      ''' The tests run in order, so every negative width shows as No Print, exactly 0 shows as
      ''' Default, and anything up to 0.0001 shows as Hairline. For example, 0.5 is formatted as a
      ''' number.
      ''' </summary>
      Public Overrides Function ToString() As String
        Select Case Me.Source
          Case ObjectPlotWeightSource.PlotWeightFromLayer
            Return "By Layer"
          Case ObjectPlotWeightSource.PlotWeightFromParent
            Return "By Parent"
          Case ObjectPlotWeightSource.PlotWeightFromObject
            If Me.Width < 0 Then
              Return "No Print"
            End If
            If Me.Width = 0 Then
              Return "Default"
            End If
            If Me.Width <= 0.0001 Then
              Return "Hairline"
            End If
            Return GH_Format.FormatDouble(Me.Width)
        End Select
      End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

      ''' <summary>
      ''' An undefined source is ignored and the default fields stay. An object source starts at
      ''' width 0, which displays as Default.
      ''' </summary>
      Public Sub New(source As ObjectPlotWeightSource)
        If System.Enum.IsDefined(GetType(ObjectPlotWeightSource), source) Then
          Me._Source = source
          If source = ObjectPlotWeightSource.PlotWeightFromObject Then
            Me._Width = 0
          End If
        End If
      End Sub

      ''' <summary>
      ''' NaN is treated as no width and falls back to the layer source. Every other number,
      ''' including negatives, is an object width.
      ''' </summary>
      Public Sub New(value As Double)
        If Double.IsNaN(value) Then
          Me._Source = ObjectPlotWeightSource.PlotWeightFromLayer
          Return
        End If

        Me._Source = ObjectPlotWeightSource.PlotWeightFromObject
        Me._Width = value
      End Sub

      ''' <summary>
      ''' Unlike the linetype structure, this keeps the width whatever the source. The Width
      ''' property hides it unless the source is an object source.
      ''' </summary>
      Public Sub New(source As ObjectPlotWeightSource, value As Double)
        If System.Enum.IsDefined(GetType(ObjectPlotWeightSource), source) Then
          Me._Source = source
          Me._Width = value
        End If
      End Sub

      Public Sub Deconstruct(<Out> ByRef source As ObjectPlotWeightSource, <Out> ByRef value As Double)
        source = Me.Source
        value = Me.Width
      End Sub

      Public ReadOnly Property Source As ObjectPlotWeightSource
        Get
          Return Me._Source
        End Get
      End Property
      ''' <summary>
      ''' Returns 0 for every source other than an object source, so a width kept behind a layer or
      ''' parent source never shows.
      ''' </summary>
      Public ReadOnly Property Width As Double
        Get
          Return If(Me.Source = ObjectPlotWeightSource.PlotWeightFromObject, Me._Width, 0.0)
        End Get
      End Property

      Public Shared Widening Operator CType(source As ObjectPlotWeightSource) As Value
        Return New Value(source)
      End Operator


      Public Shared Widening Operator CType(value As Value) As ObjectPlotWeightSource
        Return value.Source
      End Operator

      Public Shared Widening Operator CType(width As Double) As Value
        Return New Value(width)
      End Operator

      Public Shared Widening Operator CType(value As Value) As Double
        Return value.Width
      End Operator

      ''' <summary>
      ''' Both parts come from properties, so a width hidden behind a layer or parent source does
      ''' not change the hash, matching Equals.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return Me.Source.GetHashCode() Xor Me.Width.GetHashCode()
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
      End Function

      Public Overloads Function Equals(other As Value) As Boolean
        ' Compares through Width, so (PlotWeightFromLayer, 3) equals By Layer.
        Return Me.Source = other.Source AndAlso Me.Width = other.Width
      End Function

      Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If Not TypeOf obj Is Value Then
          Throw New ArgumentException()
        End If
        Return Me.CompareTo(CType(obj, Value))
      End Function
      ''' <summary>
      ''' Orders by source rank first: By Layer, then By Parent, then object widths by value.
      ''' Negative widths come last, because their rank is Integer.MaxValue - 1. Two negative widths
      ''' then compare by value, so -2 sorts before -1.
      ''' </summary>
      Public Overloads Function CompareTo(other As Value) As Integer
        Dim comp As Integer = Me.SourceOrder().CompareTo(other.SourceOrder())
        If comp <> 0 Then
          Return comp
        End If
        ' Comparer.Default compares the boxed doubles numerically.
        Return System.Collections.Comparer.Default.Compare(Me.Width, other.Width)
      End Function

      Private Function SourceOrder() As Integer
        Select Case Me._Source
          Case ObjectPlotWeightSource.PlotWeightFromLayer
            Return 1
          Case ObjectPlotWeightSource.PlotWeightFromParent
            Return 2
          Case ObjectPlotWeightSource.PlotWeightFromObject
            If Me.Width < 0 Then
              Return Integer.MaxValue - 1
            End If

            Return 4
          Case Else
            Return Integer.MaxValue
        End Select
      End Function


      ''' <summary>
      ''' The Source key is omitted for the layer source, and Width is written only for an object
      ''' source, raw from the field.
      ''' </summary>
      Private Function ISerializable_Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        If Me._Source <> ObjectPlotWeightSource.PlotWeightFromLayer Then
          writer.SetInt32("Source", CInt(Me._Source))
        End If

        If Me._Source = ObjectPlotWeightSource.PlotWeightFromObject Then
          writer.SetDouble("Width", Me._Width)
        End If

        Return True
      End Function

      ''' <summary>
      ''' Rebuilds both fields, with missing keys reading as 0. A stored Source of 1 is taken as an
      ''' object source with the stored width. Any other defined value becomes that source with the
      ''' width reset to 0, and an undefined one falls back to the layer source.
      ''' </summary>
      Private Function ISerializable_Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Dim storedSource As Integer
        If Not reader.TryGetInt32("Source", storedSource) Then
          storedSource = 0
        End If
        Dim storedWidth As Double
        If Not reader.TryGetDouble("Width", storedWidth) Then
          storedWidth = 0
        End If

        If storedSource = 1 Then
          Me._Source = ObjectPlotWeightSource.PlotWeightFromObject
          Me._Width = storedWidth
        Else
          If System.Enum.IsDefined(GetType(ObjectPlotWeightSource), storedSource) Then
            Me._Source = CType(storedSource, ObjectPlotWeightSource)
          Else
            Me._Source = ObjectPlotWeightSource.PlotWeightFromLayer
          End If
          Me._Width = 0
        End If

        Return True
      End Function
    End Structure

  End Class

End Namespace
