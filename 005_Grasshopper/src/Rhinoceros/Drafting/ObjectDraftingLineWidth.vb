' Represents a Rhino object's print width as a value that either defers to the layer or parent, or
' carries the object's own width. The nested Value structure holds the source and the width, and
' keeps the width only for object-sourced values. It also supplies display text, equality,
' ordering and serialization. The outer class wraps one Value as Grasshopper data and adds casts
' to numbers and conversion from numbers. Widening conversions run both ways between the source
' enum, a plain Double, Value and the wrapper, so any of them can be used where another is
' expected.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports GH_IO
Imports GH_IO.Serialization

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
  <TypeName("Print Width")>
  <TypeDescription("Rhino object print width")>
  Public NotInheritable Class ObjectDraftingLineWidth
    Inherits ModelValue

    ''' <summary>
    ''' Pairs the source of the print width with the width itself; for non-object sources Width
    ''' reads as 0.0, so two By Layer values compare equal whatever the stored field holds.
    ''' </summary>
    Public Structure Value
      Implements GH_ISerializable, IComparable

      ''' <summary>
      ''' Built through the widening conversion from the source enum, so it is the same as New
      ''' Value(PlotWeightFromLayer).
      ''' </summary>
      Private Shared ReadOnly _ByLayer As Value = ObjectPlotWeightSource.PlotWeightFromLayer
      Private Shared ReadOnly _ByParent As Value = ObjectPlotWeightSource.PlotWeightFromParent
      ''' <summary>
      ''' The three object-sourced presets differ only in width: 0.0 shows as Default, 0.0001 as
      ''' Hairline and -1.0 as No Print in ToString.
      ''' </summary>
      Private Shared ReadOnly _Default As New Value(ObjectPlotWeightSource.PlotWeightFromObject, 0.0)
      Private Shared ReadOnly _Hairline As New Value(ObjectPlotWeightSource.PlotWeightFromObject, 0.0001)
      Private Shared ReadOnly _NoPrint As New Value(ObjectPlotWeightSource.PlotWeightFromObject, -1.0)

      Private _Width As Double

      Public Shared ReadOnly Property ByLayer As Value
        Get
          Return _ByLayer
        End Get
      End Property

      Public Shared ReadOnly Property ByParent As Value
        Get
          Return _ByParent
        End Get
      End Property

      Friend Shared ReadOnly Property [Default] As Value
        Get
          Return _Default
        End Get
      End Property

      Friend Shared ReadOnly Property Hairline As Value
        Get
          Return _Hairline
        End Get
      End Property

      Friend Shared ReadOnly Property NoPrint As Value
        Get
          Return _NoPrint
        End Get
      End Property

      Public Overrides Function ToString() As String
        ' Widths are grouped by sign and size rather than matched exactly: -0.5 prints No Print,
        ' 0.00005 prints Hairline and 0.35 prints the formatted number.
        Select Case Source
          Case ObjectPlotWeightSource.PlotWeightFromLayer
            Return "By Layer"
          Case ObjectPlotWeightSource.PlotWeightFromParent
            Return "By Parent"
          Case ObjectPlotWeightSource.PlotWeightFromObject
            If Width < 0.0 Then
              Return "No Print"
            ElseIf Width = 0.0 Then
              Return "Default"
            ElseIf Width <= 0.0001 Then
              Return "Hairline"
            Else
              Return GH_Format.FormatDouble(Width)
            End If
        End Select
        Return Nothing
      End Function

      Public Sub New(source As ObjectPlotWeightSource)
        ' An undefined enum value is ignored, and the structure keeps its zeroed fields instead of
        ' storing the bad source.
        If [Enum].IsDefined(GetType(ObjectPlotWeightSource), source) Then
          _Source = source
          If source = ObjectPlotWeightSource.PlotWeightFromObject Then _Width = 0.0
        End If
      End Sub

      ''' <summary>
      ''' Any number is accepted, including negative ones, which display as No Print.
      ''' </summary>
      Public Sub New(value As Double)
        _Source = ObjectPlotWeightSource.PlotWeightFromObject
        _Width = value
      End Sub

      Public Sub New(source As ObjectPlotWeightSource, value As Double)
        ' The width is stored even for layer or parent sources, but Width hides it because its
        ' getter checks the source.
        If [Enum].IsDefined(GetType(ObjectPlotWeightSource), source) Then
          _Source = source
          _Width = value
        End If
      End Sub

      Public Sub Deconstruct(<Out> ByRef source As ObjectPlotWeightSource, <Out> ByRef value As Double)
        source = Me.Source
        value = Me.Width
      End Sub

      Public ReadOnly Property Source As ObjectPlotWeightSource

      Public ReadOnly Property Width As Double
        Get
          ' Nothing here is the Double default 0.0, so non-object sources report a width of zero.
          Return If(Source = ObjectPlotWeightSource.PlotWeightFromObject, _Width, Nothing)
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

      Public Overrides Function GetHashCode() As Integer
        ' Consistent with Equals because both use the filtered Width rather than the raw field.
        Return Source.GetHashCode() Xor Width.GetHashCode()
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Value AndAlso Equals(DirectCast(other, Value))
      End Function

      Public Overloads Function Equals(other As Value) As Boolean
        Return Source = other.Source AndAlso Width = other.Width
      End Function

      Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj IsNot Value Then Throw New ArgumentException()
        Return CompareTo(DirectCast(obj, Value))
      End Function

      Public Function CompareTo(other As Value) As Integer
        ' Sorts By Layer first, By Parent second and every other source last; for example, By
        ' Parent sorts before a 0.5 width.
        Dim weight = SourceWeight(_Source).CompareTo(SourceWeight(other._Source))
        If weight <> 0 Then Return weight
        ' Reached only when both weights match, so object-sourced values are ordered by width,
        ' e.g. 0.1 before 0.5.
        Return Comparer.Default.Compare(Width, other.Width)
      End Function

      Private Shared Function SourceWeight(source As ObjectPlotWeightSource) As Integer
        Select Case source
          Case ObjectPlotWeightSource.PlotWeightFromLayer
            Return 0
          Case ObjectPlotWeightSource.PlotWeightFromParent
            Return 1
          Case Else
            Return Integer.MaxValue
        End Select
      End Function

      ''' <summary>
      ''' A By Layer value writes no entries, and the width is written only for object sources,
      ''' which is why Read treats missing entries as By Layer and 0.0.
      ''' </summary>
      Private Function ISerializable_Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        If _Source <> ObjectPlotWeightSource.PlotWeightFromLayer Then
          writer.SetInt32(NameOf(Source), _Source)
        End If

        If _Source = ObjectPlotWeightSource.PlotWeightFromObject Then
          writer.SetDouble(NameOf(Width), _Width)
        End If

        Return True
      End Function

      Private Function ISerializable_Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Dim sourceValue As Integer = Nothing
        Dim widthValue As Double = Nothing

        ' A missing Source entry means the value was written as By Layer, matching the omission in
        ' Write.
        If Not reader.TryGetInt32(NameOf(Source), sourceValue) Then
          sourceValue = ObjectPlotWeightSource.PlotWeightFromLayer
        End If
        If Not reader.TryGetDouble(NameOf(Width), widthValue) Then
          widthValue = 0.0
        End If

        If sourceValue = ObjectPlotWeightSource.PlotWeightFromObject Then
          _Source = ObjectPlotWeightSource.PlotWeightFromObject
          _Width = widthValue
        Else
          ' Unknown integers fall back to By Layer instead of producing an undefined source, and
          ' the width is cleared so the value equals its original after a round trip.
          _Source = If([Enum].IsDefined(GetType(ObjectPlotWeightSource), sourceValue), CType(sourceValue, ObjectPlotWeightSource), ObjectPlotWeightSource.PlotWeightFromLayer)
          _Width = 0.0
        End If

        Return True
      End Function
    End Structure

    Private _Value As Value

    ''' <summary>
    ''' Only object-sourced widths convert to GH_Number; layer and parent values refuse the cast so
    ''' they are not read as a zero width.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
        If Source <> ObjectPlotWeightSource.PlotWeightFromObject Then Return False
        target = DirectCast(DirectCast(New GH_Number(Width.Value), Object), T)
        Return True
      End If
      Return MyBase.CastTo(target)
    End Function

    Public Overrides Function GetHashCode() As Integer
      Return _Value.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Dim item = TryCast(other, ObjectDraftingLineWidth)
      Return item IsNot Nothing AndAlso item._Value.Equals(_Value)
    End Function

    Public Function ToAttributes() As Value
      Return _Value
    End Function

    Public Sub New()

    End Sub

    Public Sub New(value As Value)
      _Value = value
    End Sub

    ''' <summary>The object's own width of the default print weight.</summary>
    Friend Shared ReadOnly Property [Default] As New ObjectDraftingLineWidth(Value.Default)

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

    Public ReadOnly Property Width As Double?
      Get
        Return If(_Value.Source = ObjectPlotWeightSource.PlotWeightFromObject, _Value.Width, Nothing)
      End Get
    End Property

    Public Shared Widening Operator CType(data As ObjectDraftingLineWidth) As ObjectDraftingLineWidth.Value
      Return data._Value
    End Operator

    Public Shared Widening Operator CType(data As ObjectDraftingLineWidth.Value) As ObjectDraftingLineWidth
      Return New ObjectDraftingLineWidth(data)
    End Operator

    ''' <summary>
    ''' Accepts a Value, or anything GH_Convert can turn into a number using both primary and
    ''' secondary conversions, which becomes an object-sourced width; anything else yields Nothing.
    ''' </summary>
    Public Overloads Shared Function Cast(source As Object) As ObjectDraftingLineWidth
      If TypeOf source Is Value Then
        Return CType(DirectCast(source, Value), ObjectDraftingLineWidth)
      End If

      Dim number As Double
      If GH_Convert.ToDouble(source, number, GH_Conversion.Both) Then
        Return New ObjectDraftingLineWidth(CType(number, ObjectDraftingLineWidth.Value))
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Serialization is handed to the base class helper together with the wrapped Value, which
    ''' implements GH_ISerializable itself.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Value)
    End Function

  End Class
End Namespace
