' Represents a Rhino print colour setting as Grasshopper goo: the Value structure pairs a plot
' colour source with a colour, and the outer class wraps one Value. The stored colour only counts
' when the source is the object itself. For layer, parent or display sources the Color property
' reports the default colour, and equality, hashing, text and serialization follow that rule,
' while ordering breaks ties on the stored colour. Widening conversions link Value with
' ObjectPlotColorSource and ModelColor. CastTo and PreferredCast exchange object colours with
' colour and material goo.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino.DocObjects
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents a Grasshopper Print Colour type.
''' </summary>
<TypeName("Print Colour"), TypeDescription("Rhino object print colour")>
Public NotInheritable Class GH_ObjectDraftingColor
  Inherits GH_ModelValue

  Public Structure Value
    Implements GH_ISerializable,
               IComparable

#Region "Constructors"

    Shared Sub New()
      _ByLayer = ObjectPlotColorSource.PlotColorFromLayer
      _ByParent = ObjectPlotColorSource.PlotColorFromParent
      _ByDisplay = ObjectPlotColorSource.PlotColorFromDisplay
    End Sub

    ''' <summary>
    ''' An undefined source value is ignored and leaves the structure at its defaults; an object
    ''' source with no colour given starts as black.
    ''' </summary>
    Public Sub New(ByVal source As ObjectPlotColorSource)
      If [Enum].IsDefined(GetType(ObjectPlotColorSource), source) Then
        _Source = source
        If source = ObjectPlotColorSource.PlotColorFromObject Then
          _Color = ModelColors.Black
        End If
      End If
    End Sub
    Public Sub New(ByVal color As ModelColor)
      _Source = ObjectPlotColorSource.PlotColorFromObject
      _Color = color
    End Sub
    ''' <summary>
    ''' Keeps the colour even for non-object sources, though Color hides it; an undefined source
    ''' leaves both fields at their defaults.
    ''' </summary>
    Public Sub New(ByVal source As ObjectPlotColorSource, ByVal color As ModelColor)
      If [Enum].IsDefined(GetType(ObjectPlotColorSource), source) Then
        _Source = source
        _Color = color
      End If
    End Sub

#End Region

#Region "Static"

    Private Shared ReadOnly _ByLayer As Value
    Private Shared ReadOnly _ByParent As Value
    Private Shared ReadOnly _ByDisplay As Value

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
    Public Shared ReadOnly Property ByDisplay As Value
      Get
        Return _ByDisplay
      End Get
    End Property

#End Region

#Region "Members"

    Private _Source As ObjectPlotColorSource
    Private _Color As ModelColor

#End Region

#Region "Methods"

    Public Overrides Function ToString() As String
      Select Case Source
        Case ObjectPlotColorSource.PlotColorFromLayer
          Return "By Layer"
        Case ObjectPlotColorSource.PlotColorFromParent
          Return "By Parent"
        Case ObjectPlotColorSource.PlotColorFromDisplay
          Return "By Display"
        Case ObjectPlotColorSource.PlotColorFromObject
          Return GH_Format.FormatColour(CType(Color, System.Drawing.Color))
        Case Else
          Return Nothing
      End Select
    End Function

    Public Sub Deconstruct(<Out> ByRef source As ObjectPlotColorSource, <Out> ByRef value As ModelColor)
      source = _Source
      value = _Color
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Source() As ObjectPlotColorSource
      Get
        Return _Source
      End Get
    End Property
    ''' <summary>
    ''' Masks the stored colour unless the source is the object itself, and returns the default
    ''' ModelColor otherwise.
    ''' </summary>
    Public ReadOnly Property Color() As ModelColor
      Get
        Return If(Source = ObjectPlotColorSource.PlotColorFromObject, _Color, Nothing)
      End Get
    End Property

#End Region

#Region "Interfaces"

    Public Shared Widening Operator CType(ByVal source As ObjectPlotColorSource) As Value
      Return New Value(source)
    End Operator
    Public Shared Widening Operator CType(ByVal value As Value) As ObjectPlotColorSource
      Return value.Source
    End Operator
    Public Shared Widening Operator CType(ByVal color As ModelColor) As Value
      Return New Value(color)
    End Operator
    Public Shared Widening Operator CType(ByVal value As Value) As ModelColor
      Return value.Color
    End Operator

    ''' <summary>
    ''' Uses the masked Color, so values that differ only in a hidden colour hash alike, consistent
    ''' with Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return Source.GetHashCode _
           Xor Color.GetHashCode
    End Function
    ''' <summary>
    ''' A ModelColor is compared as an object-sourced value through the widening conversion; any
    ''' other type throws ArgumentException.
    ''' </summary>
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      If TypeOf other Is Value Then
        Return Equals(DirectCast(other, Value))
      ElseIf TypeOf other Is ModelColor Then
        Return Equals(CType(DirectCast(other, ModelColor), Value))
      Else
        Throw New ArgumentException(String.Format("{0} can't be compared for equality with {1}", [GetType].Name, other.[GetType].Name), "other")
      End If
    End Function
    ''' <summary>
    ''' Compares the source and the masked colour, so two By Layer values are equal whatever colour
    ''' each one stored.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Value) As Boolean
      Return Source = other.Source _
         AndAlso Color = other.Color
    End Function

    Public Overloads Function CompareTo(ByVal other As Object) As Integer Implements IComparable.CompareTo
      If TypeOf other Is Value Then
        Return CompareTo(DirectCast(other, Value))
      ElseIf TypeOf other Is ModelColor Then
        Return CompareTo(CType(DirectCast(other, ModelColor), Value))
      Else
        Throw New ArgumentException(String.Format("{0} can't be compared with {1}", [GetType].Name, other.[GetType].Name), "other")
      End If
    End Function
    ''' <summary>
    ''' Orders by source first (layer, then parent, then display, then anything else, including
    ''' object colours), then by the stored colour. For example, ByLayer sorts before ByDisplay,
    ''' which sorts before any object colour.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal other As Value) As Integer
      Dim wc = SourceWeight(_Source).CompareTo(SourceWeight(other._Source))
      If wc <> 0 Then
        Return wc
      End If
      Return _Color.CompareTo(other._Color)
    End Function

    Private Shared Function SourceWeight(ByVal source As ObjectPlotColorSource) As Integer
      Select Case source
        Case ObjectPlotColorSource.PlotColorFromLayer
          Return 0
        Case ObjectPlotColorSource.PlotColorFromParent
          Return 1
        Case ObjectPlotColorSource.PlotColorFromDisplay
          Return 2
        Case Else
          Return Integer.MaxValue
      End Select
    End Function

#Region "IGH_Goo"
    ''' <summary>
    ''' Writes compactly: the source is omitted for layer, and the colour is written only for object
    ''' sources. This is why Read treats a missing Source as layer.
    ''' </summary>
    Private Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      If _Source <> ObjectPlotColorSource.PlotColorFromLayer Then
        writer.SetInt32("Source", CInt(_Source))
      End If
      If _Source = ObjectPlotColorSource.PlotColorFromObject Then
        Call GH_ModelData.WriteValue(writer, "Color", _Color)
      End If
      Return True
    End Function
    ''' <summary>
    ''' A missing Source means layer, and an undefined number also falls back to layer. Every
    ''' non-object source clears the colour, so a value read from the file never carries a hidden
    ''' colour.
    ''' </summary>
    Private Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      Dim s As Integer = Nothing
      If Not reader.TryGetInt32("Source", s) Then
        s = ObjectPlotColorSource.PlotColorFromLayer
      End If
      If s = ObjectPlotColorSource.PlotColorFromObject Then
        _Source = ObjectPlotColorSource.PlotColorFromObject
        Call GH_ModelData.ReadValue(reader, "Color", _Color)
      Else
        If [Enum].IsDefined(GetType(ObjectPlotColorSource), s) Then
          _Source = CType(s, ObjectPlotColorSource)
        Else
          _Source = ObjectPlotColorSource.PlotColorFromLayer
        End If
        _Color = Nothing
      End If
      Return True
    End Function

#End Region

#End Region

  End Structure

#Region "Constructors"

  Public Sub New()
  End Sub
  Public Sub New(ByVal value As Value)
    _Value = value
  End Sub

#End Region

#Region "Methods"

  Private _Value As Value

  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Value
  End Function

  Public Function ToAttributes() As Value
    Return _Value
  End Function

#End Region

#Region "Properties"

  ''' <summary>
  ''' Shows the source name, or the formatted colour for object sources.
  ''' </summary>
  <System.ComponentModel.Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      Return _Value.ToString
    End Get
  End Property

  Public ReadOnly Property Source() As ObjectPlotColorSource
    Get
      Return _Value.Source
    End Get
  End Property
  ''' <summary>
  ''' Unlike Value.Color, returns null rather than a default colour when the source is not the
  ''' object.
  ''' </summary>
  Public ReadOnly Property Color() As ModelColor?
    Get
      Return If(Source = ObjectPlotColorSource.PlotColorFromObject, CType(_Value.Color, ModelColor?), Nothing)
    End Get
  End Property

#End Region

#Region "Interfaces"

  Public Shared Widening Operator CType(ByVal data As GH_ObjectDraftingColor) As Value
    Return data._Value
  End Operator
  Public Overloads Shared Widening Operator CType(ByVal data As Value) As GH_ObjectDraftingColor
    Return New GH_ObjectDraftingColor(data)
  End Operator

  ''' <summary>
  ''' Only object-sourced colours convert to colour or material goo; other sources return False. A
  ''' missing target is created first and then filled through its own CastFrom, whose result is
  ''' returned. GH_Colour is tested first, so a broad T such as Object receives a colour.
  ''' </summary>
  Public Overloads Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
    If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
      If _Value.Source = ObjectPlotColorSource.PlotColorFromObject Then
        If target Is Nothing Then
          target = DirectCast(CObj(New GH_Colour()), T)
        End If
        Return DirectCast(CObj(target), GH_Colour).CastFrom(CType(_Value.Color, System.Drawing.Color))
      End If
      Return False
    ElseIf GetType(T).IsAssignableFrom(GetType(GH_Material)) Then
      If _Value.Source = ObjectPlotColorSource.PlotColorFromObject Then
        If target Is Nothing Then
          target = DirectCast(CObj(New GH_Material()), T)
        End If
        Return DirectCast(CObj(target), GH_Material).CastFrom(CType(_Value.Color, System.Drawing.Color))
      End If
      Return False
    Else
      Return MyBase.CastTo(target)
    End If
  End Function
  ''' <summary>
  ''' Tries a boxed Value, then a boxed ModelColor, then anything GH_Convert can read as a colour.
  ''' The last two become object-sourced colours, and input that cannot be converted gives Nothing.
  ''' </summary>
  Public Overloads Shared Function PreferredCast(ByVal source As Object) As GH_ObjectDraftingColor
    Dim vc As System.Nullable(Of Value)
    If TypeOf source Is System.Nullable(Of Value) Then
      vc = DirectCast(source, System.Nullable(Of Value))
      Return CType(If(vc, Nothing), GH_ObjectDraftingColor)
    End If
    Dim mc As System.Nullable(Of ModelColor)
    If TypeOf source Is System.Nullable(Of ModelColor) Then
      mc = DirectCast(source, System.Nullable(Of ModelColor))
      Return If(mc IsNot Nothing, New GH_ObjectDraftingColor(CType(CType(mc, ModelColor), Value)), Nothing)
    End If
    Dim ec As System.Drawing.Color
    If GH_Convert.ToColor(source, ec, GH_Conversion.Both) Then
      Return New GH_ObjectDraftingColor(CType(CType(ec, ModelColor), Value))
    End If
    Return Nothing
  End Function

#End Region

#Region "IO"
  Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
    Return WriteValue(writer, _Value)
  End Function
  Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
    Return ReadValue(reader, _Value)
  End Function
#End Region

End Class
End Namespace
