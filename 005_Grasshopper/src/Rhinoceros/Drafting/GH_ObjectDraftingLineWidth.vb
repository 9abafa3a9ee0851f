' Wraps a Rhino object print width as a Grasshopper model value. The nested Value structure pairs
' an ObjectPlotWeightSource with a width, and the outer class exposes that pair to parameters,
' scripts and casts. The width matters only when the source is PlotWeightFromObject. For layer or
' parent sources the Width getters report 0, so a stored width never reaches display, equality,
' hashing or casts. Values come in through PreferredCast or the widening operators and go out
' through CastTo, ScriptVariable and ToAttributes. They are persisted by the structure's
' GH_ISerializable members, which Write and Read reach through GH_ModelValue.WriteValue and
' ReadValue.
Imports System.Runtime.CompilerServices

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents an object print width.
''' </summary>
<TypeName("Print Width")>
<TypeDescription("Rhino object print width")>
Public NotInheritable Class GH_ObjectDraftingLineWidth
    Inherits GH_ModelValue

  Public Function ToAttributes() As GH_ObjectDraftingLineWidth.Value
    Return _Value
  End Function

#Region "Instance Members, Constructor and interfacing with other Types and Goos"
  ''' <summary>
  ''' Represents the inner LineWidth of this Goo.
  ''' </summary>
  Private _Value As Value

  ''' <summary>
  ''' Default constructor.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Specifies constructor.
  ''' </summary>
  ''' <param name="value">Underlying Data object.</param>
  Public Sub New(value As Value)
    _Value = value
  End Sub

  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Value
  End Function

  <System.ComponentModel.Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      Return _Value.ToString()
    End Get
  End Property

  ''' <summary>
  ''' Print width source for this object
  ''' </summary>
  Public ReadOnly Property Source As ObjectPlotWeightSource
    Get
      Return _Value.Source
    End Get
  End Property

  ''' <summary>
  ''' The underlying width value, or 0 if the width is not set on the object itself.
  ''' </summary>
  Public ReadOnly Property Width As Double?
    Get
      ' Value.Width already yields 0 for non-object sources. Repeating the test here makes the
      ' outer property agree, so it reports 0 whenever the width is inherited from the layer or
      ' parent.
      Return If(_Value.Source = ObjectPlotWeightSource.PlotWeightFromObject, _Value.Width, 0)
    End Get
  End Property

  Public Shared Widening Operator CType(data As GH_ObjectDraftingLineWidth) As Value
    Return data._Value
  End Operator

  Public Shared Widening Operator CType(data As Value) As GH_ObjectDraftingLineWidth
    Return New GH_ObjectDraftingLineWidth(data)
  End Operator

  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    'Abuse "is assignable" to "is type T"
    If GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
      ' A width inherited from the layer or parent has no number of its own, so the cast to
      ' GH_Number is refused instead of producing 0.
      If Me.Source <> ObjectPlotWeightSource.PlotWeightFromObject Then 
        Return False
      End If
      target = CType(CType(New GH_Number(Me.Width.Value), Object), T)
      Return True
    End If
    ' Any other target type falls back to the base class casting rules.
    Return MyBase.CastTo(target)
  End Function

  ''' <summary>
  ''' Preferred cast method.
  ''' </summary>
  Public Shared Function PreferredCast(source As Object) As GH_ObjectDraftingLineWidth
    ' A wrapped Value is taken as it is. Anything else is tried as a number, so 0.35 becomes an
    ' object-sourced Value with width 0.35, and input that does not convert yields Nothing.
    If TypeOf source Is Global.System.Nullable(Of Value) Then
      Return CType(CType(source, Global.System.Nullable(Of Value)).GetValueOrDefault, GH_ObjectDraftingLineWidth)
    Else
      Dim number As Double
      If GH_Convert.ToDouble(source, number, GH_Conversion.Both) Then
        Return CType(CType(number, Value), GH_ObjectDraftingLineWidth)
      Else
        Return Nothing
      End If
    End If
  End Function

#End Region

#Region "Serialization"
  Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
    Return GH_ModelValue.WriteValue(writer, _Value)
  End Function
  Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
    Return GH_ModelValue.ReadValue(reader, _Value)
  End Function

#End Region

  Public Structure Value
    Implements GH_IO.GH_ISerializable, IComparable

    ''' <summary>
    ''' Source selects where the print width comes from; _Width has meaning only when Source is
    ''' PlotWeightFromObject.
    ''' </summary>
    Private _Source As ObjectPlotWeightSource
    Private _Width As Double
    
    Public Shared ReadOnly Property ByLayer As Value = CType(Rhino.DocObjects.ObjectPlotWeightSource.PlotWeightFromLayer, Value)

    Public Shared ReadOnly Property ByParent As Value = CType(Rhino.DocObjects.ObjectPlotWeightSource.PlotWeightFromParent, Value)

    ''' <summary>
    ''' On an object source, width 0 displays as "Default", 0.0001 as "Hairline" and a negative
    ''' width as "No Print", matching the branches in ToString.
    ''' </summary>
    Friend Shared ReadOnly Property [Default] As Value = New Value(ObjectPlotWeightSource.PlotWeightFromObject, 0)

    Friend Shared ReadOnly Property Hairline As Value = New Value(ObjectPlotWeightSource.PlotWeightFromObject, 0.0001)

    Friend Shared ReadOnly Property NoPrint As Value = New Value(ObjectPlotWeightSource.PlotWeightFromObject, -1)


    Public Overrides Function ToString() As String
      Select Case Me.Source
        Case ObjectPlotWeightSource.PlotWeightFromLayer
          Return "By Layer"
        Case ObjectPlotWeightSource.PlotWeightFromParent
          Return "By Parent"
        Case ObjectPlotWeightSource.PlotWeightFromObject
          If Me.Width < 0 Then
            Return "No Print"
          ElseIf Me.Width = 0 Then
            Return "Default"
          ElseIf Me.Width <= 100000000 / 1000000000000 Then
            Return "Hairline"
          Else
            Return GH_Format.FormatDouble(Me.Width)
          End If
        Case Else
          Return Nothing
      End Select
    End Function

    Public Sub New(source As ObjectPlotWeightSource)
      ' An undefined enum value leaves the structure at its default field values instead of
      ' storing an unknown source.
      If [Enum].IsDefined(GetType(ObjectPlotWeightSource), source) Then
        _Source = source
        If source = ObjectPlotWeightSource.PlotWeightFromObject Then
          _Width = 0
        End If
      End If
    End Sub

    Public Sub New(value As Double)
      _Source = ObjectPlotWeightSource.PlotWeightFromObject
      _Width  = value
    End Sub

    ''' <summary>
    ''' Unlike the single-argument form, this constructor keeps the width even for layer or parent
    ''' sources, but the Width getter masks it to 0 in that case.
    ''' </summary>
    Public Sub New(source As ObjectPlotWeightSource, value As Double)
      If [Enum].IsDefined(GetType(ObjectPlotWeightSource), source) Then
        _Source = source
        _Width = value
      End If
    End Sub

    Public Sub Deconstruct(ByRef source As ObjectPlotWeightSource, ByRef value As Double)
      source = Me.Source
      value = Me.Width
    End Sub

    Public ReadOnly Property Source As ObjectPlotWeightSource
      Get
        Return _Source
      End Get
    End Property

    Public ReadOnly Property Width As Double
      Get
        ' Masking here keeps Equals, GetHashCode, CompareTo and ToString blind to any width stored
        ' alongside a layer or parent source.
        Return If(Me.Source <> ObjectPlotWeightSource.PlotWeightFromObject, 0, _Width)
      End Get
    End Property

    Public Shared Widening Operator CType(source As ObjectPlotWeightSource) As Value
      Return New Value(source)
    End Operator

    Public Shared Widening Operator CType(value As Value) As ObjectPlotWeightSource
      Return value.Source
    End Operator

    ''' <summary>
    ''' A bare number always means a width set on the object itself.
    ''' </summary>
    Public Shared Widening Operator CType(color As Double) As Value
      Return New Value(color)
    End Operator

    Public Shared Widening Operator CType(value As Value) As Double
      Return value.Width
    End Operator
    
    Public Overrides Function GetHashCode() As Integer
      ' Both parts go through the masking getters, so two values that Equals treats as equal hash
      ' the same even if their stored widths differ.
      Return Me.Source.GetHashCode() Xor Me.Width.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
    End Function

    Public Overloads Function Equals(other As Value) As Boolean
      Return Me.Source = other.Source AndAlso Me.Width = other.Width
    End Function

    Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
      If TypeOf obj IsNot Value Then
          Throw New ArgumentException()
      End If

      Return Me.CompareTo(CType(obj, Value))
    End Function

    Public Overloads Function CompareTo(other As Value) As Integer
      ' By Layer ranks first, then By Parent, then object widths. The width is compared only
      ' within the same rank, so By Layer < By Parent < 0.0001 < 0.5.
      Dim sourcecmp = SourceWeight(_Source).CompareTo(SourceWeight(other._Source))
      If sourcecmp <> 0 Then
          Return sourcecmp
      End If

      Return System.Collections.Comparer.Default.Compare(Me.Width, other.Width)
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

    Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' The Source entry is left out for PlotWeightFromLayer because Read treats a missing entry
      ' as layer, so the round trip gives back the same value.
      If _Source <> ObjectPlotWeightSource.PlotWeightFromLayer Then writer.SetInt32("Source", CInt(_Source))
      ' The width is persisted only for an object source, the one case where it has meaning.
      If _Source = ObjectPlotWeightSource.PlotWeightFromObject Then
        writer.SetDouble("Width", _Width)
      End If

      Return True
    End Function

    Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Dim src As Int32 = 0
      Dim width As Double = 0

      ' A missing entry falls back to layer source and zero width, which is exactly what Write
      ' leaves out for a By Layer value.
      If Not reader.TryGetInt32("Source", src) Then
        src = CInt(ObjectPlotWeightSource.PlotWeightFromLayer)
      End If
      If Not reader.TryGetDouble("Width", width) Then
        width = 0
      End If

      If src = ObjectPlotWeightSource.PlotWeightFromObject Then
        _Source = ObjectPlotWeightSource.PlotWeightFromObject
        _Width = width
      Else
        ' An unknown stored integer maps to layer instead of becoming an undefined enum value. Any
        ' stored width is dropped for a non-object source.
        If [Enum].IsDefined(GetType(ObjectPlotWeightSource), src) Then
          _Source = CType(src, ObjectPlotWeightSource)
        Else
          _Source = ObjectPlotWeightSource.PlotWeightFromLayer
        End If
        _Width = 0
      End If

      Return True
    End Function
  End Structure
End Class
End Namespace
