' Wraps a Rhino item display colour setting as Grasshopper data. The nested Value structure pairs
' an ItemColorSource with a ModelColor, and the colour counts only when the source is
' ColorFromMaterial, which this code uses for an explicit colour. Value hides the colour for every
' other source, so those values compare and hash on their source alone. It also sorts By Layer, By
' Parent and By Object ahead of explicit colours, and serializes compactly by leaving out
' defaults. The outer class holds one Value, converts from Grasshopper colours, casts to GH_Colour
' and GH_Material, and reuses three shared instances for the colourless sources.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Represents a value for representing the effective item color in the Rhino viewport,
  ''' either derived from the object color, layer, or parent model definitino.
  ''' </summary>
  <Types.TypeName("Item Colour")>
  <Types.TypeDescription("Rhino item display colour")>
  Public NotInheritable Class ItemDisplayColor : Inherits ModelValue

    ''' <summary>
    ''' Represents a immutable value type for item display color values.
    ''' </summary>
    Public Structure Value : Implements IComparable, GH_ISerializable

      ''' <summary>
      ''' _Color only matters when _Source is ColorFromMaterial. The Color property hides it
      ''' otherwise, so two values with a non-material source are equal whatever colour was stored
      ''' here.
      ''' </summary>
      Private _Source As ItemColorSource
      Private _Color As ModelColor

      ''' <summary>
      ''' Each preset goes through the widening conversion from ItemColorSource, so every call
      ''' builds a fresh Value that has no visible colour.
      ''' </summary>
      Public Shared ReadOnly Property ByLayer As Value
        Get
          Return ItemColorSource.ColorFromLayer
        End Get
      End Property

      Public Shared ReadOnly Property ByParent As Value
        Get
          Return ItemColorSource.ColorFromParent
        End Get
      End Property

      Public Shared ReadOnly Property ByObject As Value
        Get
          Return ItemColorSource.ColorFromObject
        End Get
      End Property

      ''' <summary>
      ''' Non-material sources give fixed labels and the material source gives the formatted colour.
      ''' Any other source value gives Nothing, which DisplayName passes on unchanged.
      ''' </summary>
      Public Overrides Function ToString() As String
        Select Case Source
          Case ItemColorSource.ColorFromLayer : Return "By Layer"
          Case ItemColorSource.ColorFromParent : Return "By Parent"
          Case ItemColorSource.ColorFromObject : Return "By Object"
          Case ItemColorSource.ColorFromMaterial : Return GH_Format.FormatColour(Color)
          Case Else : Return Nothing
        End Select
      End Function

      ''' <summary>
      ''' An undefined enum value returns early and leaves the structure at its default.
      ''' ColorFromMaterial without a colour gets Black, so such a value still carries a definite
      ''' colour.
      ''' </summary>
      Public Sub New(source As ItemColorSource)
        If Not [Enum].IsDefined(GetType(ItemColorSource), source) Then Return
        _Source = source
        If source = ItemColorSource.ColorFromMaterial Then _Color = ModelColors.Black
      End Sub

      ''' <summary>
      ''' A bare colour always means an explicit colour, so the source is forced to
      ''' ColorFromMaterial.
      ''' </summary>
      Public Sub New(color As ModelColor)
        _Source = ItemColorSource.ColorFromMaterial
        _Color = color
      End Sub

      ''' <summary>
      ''' Unlike the single-argument form, the colour is stored for any defined source. It stays
      ''' hidden by the Color property unless the source is ColorFromMaterial.
      ''' </summary>
      Public Sub New(source As ItemColorSource, color As ModelColor)
        If Not [Enum].IsDefined(GetType(ItemColorSource), source) Then Return
        _Source = source
        _Color = color
      End Sub

      ''' <summary>
      ''' Returns the raw fields, including a stored colour that the Color property would hide for
      ''' non-material sources.
      ''' </summary>
      Public Sub Deconstruct(<Out> ByRef source As ItemColorSource, <Out> ByRef value As ModelColor)
        source = _Source
        value = _Color
      End Sub

      Public ReadOnly Property Source As ItemColorSource
        Get
          Return _Source
        End Get
      End Property

      ''' <summary>
      ''' Returns the default ModelColor for non-material sources, which makes equality and hashing
      ''' ignore any stored colour.
      ''' </summary>
      Public ReadOnly Property Color As ModelColor
        Get
          Return If(_Source = ItemColorSource.ColorFromMaterial, _Color, Nothing)
        End Get
      End Property

      ''' <summary>
      ''' These conversions let enum values and colours stand in wherever a Value is expected.
      ''' Converting back to ModelColor yields the default colour for non-material sources.
      ''' </summary>
      Public Shared Widening Operator CType(source As ItemColorSource) As Value
        Return New Value(source)
      End Operator

      Public Shared Widening Operator CType(value As Value) As ItemColorSource
        Return value.Source
      End Operator

      Public Shared Widening Operator CType(color As ModelColor) As Value
        Return New Value(color)
      End Operator

      Public Shared Widening Operator CType(value As Value) As ModelColor
        Return value.Color
      End Operator

      ''' <summary>
      ''' Uses Color rather than _Color, so values that are equal under Equals also hash equally.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return Source.GetHashCode() Xor Color.GetHashCode()
      End Function

      ''' <summary>
      ''' Accepts a Value, a ModelColor, a Color4f or a System.Drawing.Color, converting the colour
      ''' types to ModelColor first. Any other type throws ArgumentException instead of returning
      ''' False.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        If TypeOf other Is Value Then
          Return Equals(CType(other, Value))
        ElseIf TypeOf other Is ModelColor Then
          Return Equals(CType(other, ModelColor))
        ElseIf TypeOf other Is Color4f Then
          Return Equals(CType(CType(other, Color4f).AsSystemColor(), ModelColor))
        ElseIf TypeOf other Is Color Then
          Return Equals(CType(CType(other, Color), ModelColor))
        End If
        Throw New ArgumentException(String.Format("{0} can't be compared for equality with {1}", Me.GetType().Name, other.GetType().Name), NameOf(other))
      End Function

      ''' <summary>
      ''' Source and normalized colour must both match. For example, ByObject equals New
      ''' Value(ColorFromObject, anyColor), because Color is the default for both.
      ''' </summary>
      Public Overloads Function Equals(other As Value) As Boolean
        Return Source = other.Source AndAlso Color = other.Color
      End Function

      ''' <summary>
      ''' Accepts the same four types as Equals, and anything else throws.
      ''' </summary>
      Public Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
        If TypeOf other Is Value Then
          Return CompareTo(CType(other, Value))
        ElseIf TypeOf other Is ModelColor Then
          Return CompareTo(CType(other, ModelColor))
        ElseIf TypeOf other Is Color4f Then
          Return CompareTo(CType(CType(other, Color4f).AsSystemColor(), ModelColor))
        ElseIf TypeOf other Is Color Then
          Return CompareTo(CType(CType(other, Color), ModelColor))
        End If
        Throw New ArgumentException(String.Format("{0} can't be compared with {1}", Me.GetType().Name, other.GetType().Name), NameOf(other))
      End Function

      ''' <summary>
      ''' Sorts first by SourceOrder, then by the stored _Color field. For example, ByLayer (rank 1)
      ''' comes before any explicit colour (rank Integer.MaxValue), and two explicit colours are
      ''' ordered by ModelColor.CompareTo.
      ''' </summary>
      Public Function CompareTo(other As Value) As Integer
        Dim c = SourceOrder().CompareTo(other.SourceOrder())
        If c <> 0 Then Return c

        Return _Color.CompareTo(other._Color)
      End Function

      ''' <summary>
      ''' Gives the fixed sort rank. ColorFromMaterial and any undefined source share the last rank.
      ''' </summary>
      Private Function SourceOrder() As Integer
        Select Case _Source
          Case ItemColorSource.ColorFromLayer : Return 1
          Case ItemColorSource.ColorFromParent : Return 2
          Case ItemColorSource.ColorFromObject : Return 3
          Case Else : Return Integer.MaxValue
        End Select
      End Function

      ''' <summary>
      ''' Skips Source for ColorFromLayer and writes the colour chunk only for ColorFromMaterial.
      ''' Read restores both defaults, so a ByLayer value writes nothing at all.
      ''' </summary>
      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        If _Source <> ItemColorSource.ColorFromLayer Then writer.SetInt32("Source", _Source)
        If _Source = ItemColorSource.ColorFromMaterial Then ModelData.WriteChunk(writer, "Color", _Color)
        Return True
      End Function

      ''' <summary>
      ''' A missing Source reads as ColorFromLayer, which matches what Write leaves out, and an
      ''' undefined integer also falls back to ColorFromLayer. Only the material case reads a
      ''' colour; every other case clears it.
      ''' </summary>
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Dim source As Integer
        If Not reader.TryGetInt32("Source", source) Then source = ItemColorSource.ColorFromLayer

        If source = ItemColorSource.ColorFromMaterial Then
          _Source = ItemColorSource.ColorFromMaterial
          ModelData.ReadChunk(reader, "Color", _Color)
        Else
          _Source = If([Enum].IsDefined(GetType(ItemColorSource), source), CType(source, ItemColorSource), ItemColorSource.ColorFromLayer)
          _Color = Nothing
        End If

        Return True
      End Function

    End Structure

    ''' <summary>
    ''' Cached instances for the three colourless sources. The widening conversion from Value
    ''' returns these instead of allocating new wrappers.
    ''' </summary>
    Private Shared ReadOnly _ByLayer As New ItemDisplayColor(ItemDisplayColor.Value.ByLayer)
    Private Shared ReadOnly _ByParent As New ItemDisplayColor(ItemDisplayColor.Value.ByParent)
    Private Shared ReadOnly _ByObject As New ItemDisplayColor(ItemDisplayColor.Value.ByObject)

    Private _Value As Value

    Public Overrides Function GetHashCode() As Integer
      Return _Value.GetHashCode()
    End Function

    ''' <summary>
    ''' Anything that is not an ItemDisplayColor, including Nothing, is unequal; otherwise the
    ''' wrapped values decide.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim o As ItemDisplayColor = TryCast(other, ItemDisplayColor)
      If Not TypeOf other Is ItemDisplayColor Then Return False

      Return o._Value.Equals(_Value)
    End Function

    Public Sub New()
    End Sub

    Public Sub New(value As Value)
      _Value = value
    End Sub

    ''' <summary>
    ''' Scripts receive the Value structure itself rather than this wrapper.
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

    Public ReadOnly Property Source As ItemColorSource
      Get
        Return _Value.Source
      End Get
    End Property

    ''' <summary>
    ''' Unlike Value.Color, this is nullable: it is Nothing unless the source is ColorFromMaterial.
    ''' Callers can therefore tell "no explicit colour" apart from a real default colour.
    ''' </summary>
    Public ReadOnly Property Color As ModelColor?
      Get
        Return If(Source = ItemColorSource.ColorFromMaterial, CType(_Value.Color, ModelColor?), Nothing)
      End Get
    End Property

    ''' <summary>
    ''' Gets a value representing that the display color is derived from the layer object color.
    ''' </summary>
    Friend Shared ReadOnly Property ByLayer As ItemDisplayColor
      Get
        Return _ByLayer
      End Get
    End Property

    ''' <summary>
    ''' Gets a value representing that the display color is derived from the parent model color.
    ''' </summary>
    Friend Shared ReadOnly Property ByParent As ItemDisplayColor
      Get
        Return _ByParent
      End Get
    End Property

    ''' <summary>
    ''' Gets a value representing that the display color is derived from the object color.
    ''' </summary>
    Friend Shared ReadOnly Property ByObject As ItemDisplayColor
      Get
        Return _ByObject
      End Get
    End Property

    Public Shared Widening Operator CType(data As ItemDisplayColor) As Value
      Return data._Value
    End Operator

    ''' <summary>
    ''' Returns a shared instance when the value equals a preset. For example, any ColorFromParent
    ''' value maps to the same ByParent object, whatever colour it stored; other values get a new
    ''' wrapper.
    ''' </summary>
    Public Shared Widening Operator CType(data As Value) As ItemDisplayColor
      If data.Equals(ItemDisplayColor.ByLayer._Value) Then Return ItemDisplayColor.ByLayer
      If data.Equals(ItemDisplayColor.ByParent._Value) Then Return ItemDisplayColor.ByParent
      If data.Equals(ItemDisplayColor.ByObject._Value) Then Return ItemDisplayColor.ByObject
      Return New ItemDisplayColor(data)
    End Operator

    ''' <summary>
    ''' Casting to GH_Colour or GH_Material succeeds only for an explicit colour. A missing target
    ''' is created first, and the result comes from its CastFrom. Other target types fall back to
    ''' the base class.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
        If _Value.Source <> ItemColorSource.ColorFromMaterial Then Return False
        If target Is Nothing Then target = CType(CType(New GH_Colour(), Object), T)
        Return CType(CType(target, Object), GH_Colour).CastFrom(_Value.Color)
      ElseIf GetType(T).IsAssignableFrom(GetType(GH_Material)) Then
        If _Value.Source <> ItemColorSource.ColorFromMaterial Then Return False
        If target Is Nothing Then target = CType(CType(New GH_Material(), Object), T)
        Return CType(CType(target, Object), GH_Material).CastFrom(_Value.Color)
      End If
      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Tries, in order, a boxed Value, a ModelColor, then anything GH_Convert.ToColor accepts in
    ''' either conversion mode. The last two become explicit-colour items, and unconvertible input
    ''' gives Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ItemDisplayColor
      Dim systemColor As System.Drawing.Color

      If TypeOf source Is Value? Then
        Return New ItemDisplayColor(CType(source, Value?).GetValueOrDefault())
      ElseIf TypeOf source Is ModelColor? Then
        Dim color = CType(source, ModelColor?)
        Return If(color IsNot Nothing, New ItemDisplayColor(color.Value), Nothing)
      ElseIf GH_Convert.ToColor(source, systemColor, GH_Conversion.Both) Then
        Return New ItemDisplayColor(CType(systemColor, ModelColor))
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Serialization hands the wrapped Value to the base helpers.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Value)
    End Function

  End Class

End Namespace
