' Describes how a Rhino object gets its display color: a source (layer, parent, material or
' object) plus an optional explicit color, both held in the nested Value structure. The outer
' class wraps one Value, forwards hashing, equality and its Source and Color reads to it, and
' converts to and from it with widening operators. It serializes the Value into a "ColorValue"
' chunk. Value provides a preset for each source, orders by source and then color, and writes the
' items "ColorSource" (the enum name as text) and "ColorARGB".
Imports System.ComponentModel

Imports Rhino.DocObjects

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Represents the display color of a Rhino object.
  ''' This may be available on most (but not all) Rhino geometry
  ''' and all downloaded objects.
  ''' </summary>
  <TypeName("Display Colour")>
  <TypeDescription("Rhino object display colour")>
  Public NotInheritable Class ObjectDisplayColor
    Inherits ModelValue

    Public Overrides Function GetHashCode() As Integer
      ' Delegates to the structure, so wrappers with equal values hash alike.
      Return _value.GetHashCode
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return TypeOf other Is ObjectDisplayColor AndAlso Equals(DirectCast(other, ObjectDisplayColor))
    End Function
    Private Overloads Function Equals(other As ObjectDisplayColor) As Boolean
      If other Is Nothing Then Return False

      ' A null argument is unequal; otherwise the Value structures decide.
      Return _value.Equals(other._value)
    End Function

    ''' <summary>
    ''' Value structure; Nothing in the parameterless constructor gives its default, whose explicit
    ''' color is unset.
    ''' </summary>
    Private _value As Value

    Public Sub New()
      MyBase.New()
      _value = Nothing
    End Sub
    Public Sub New(value As Value)
      MyBase.New()
      _value = value
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      ' Scripts receive a string rather than the wrapper.
      Return DirectCast(ToString(), String)
    End Function
    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return Format("[None Colour]")
      End Get
    End Property

    Public ReadOnly Property Source As ObjectColorSource
      Get
        Return _value.Source
      End Get
    End Property
    ''' <summary>
    ''' Never null here, because Value.Color returns the default ModelColor when none is set, so the
    ''' nullable result always holds a value.
    ''' </summary>
    Public ReadOnly Property Color As ModelColor?
      Get
        Return _value.Color
      End Get
    End Property

    ''' <summary>
    ''' These presets carry only a source (layer, parent or material), with no explicit color.
    ''' </summary>
    Friend Shared ReadOnly Property ByLayer As ObjectDisplayColor
      Get
        Return New ObjectDisplayColor(Value.ByLayer)
      End Get
    End Property
    Friend Shared ReadOnly Property ByParent As ObjectDisplayColor
      Get
        Return New ObjectDisplayColor(Value.ByParent)
      End Get
    End Property
    Friend Shared ReadOnly Property ByMaterial As ObjectDisplayColor
      Get
        Return New ObjectDisplayColor(Value.ByMaterial)
      End Get
    End Property

    Public Shared Widening Operator CType(data As ObjectDisplayColor) As Value
      ' Returns the held structure. A Nothing wrapper makes the field access throw
      ' NullReferenceException.
      Return data._value
    End Operator
    Public Shared Widening Operator CType(data As Value) As ObjectDisplayColor
      Return New ObjectDisplayColor(data)
    End Operator

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Tries the wrapper first, then the raw Value, so an Object target receives the wrapper. An
      ' unsupported T gets Nothing and the method returns False.
      Dim success = False
      Dim endValue As Object = Nothing

      If Not success Then
        If GetType(T).IsAssignableFrom(GetType(ObjectDisplayColor)) Then
          endValue = Me
          success = True
        End If
      End If

      If Not success Then
        If GetType(T).IsAssignableFrom(GetType(Value)) Then
          endValue = _value
          success = True
        End If
      End If

      If success Then
        target = CType(endValue, T)
      Else
        target = Nothing
      End If

      Return success
    End Function

    Public Shared Shadows Function Cast(source As Object) As ObjectDisplayColor
      Return ModelValue.Cast(Of ObjectDisplayColor)(source)
    End Function

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Boxes the Value through the serializable interface and writes it into a new "ColorValue"
      ' chunk; always returns True.
      Call DirectCast(_value, GH_IO.GH_ISerializable).Write(writer.CreateChunk("ColorValue"))
      Return True
    End Function
    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      ' The read fills a boxed copy, and on success that copy is unboxed into _value. A missing
      ' chunk or a failed read leaves _value unchanged and returns False.
      Dim value As GH_IO.GH_ISerializable = New Value()
      Dim chunk = reader.FindChunk("ColorValue")
      If chunk IsNot Nothing AndAlso value.Read(chunk) Then
        _value = DirectCast(value, Value)
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Pairs a color source with an optional explicit color. Whether the color is set matters to
    ''' equality, hashing and serialization, but not to the Color property or CompareTo.
    ''' </summary>
    Public Structure Value
      Implements GH_IO.GH_ISerializable, IComparable

      Public Shared ReadOnly Property ByLayer As Value
        Get
          Return New Value(ObjectColorSource.ColorFromLayer)
        End Get
      End Property
      Public Shared ReadOnly Property ByParent As Value
        Get
          Return New Value(ObjectColorSource.ColorFromParent)
        End Get
      End Property
      Public Shared ReadOnly Property ByMaterial As Value
        Get
          Return New Value(ObjectColorSource.ColorFromMaterial)
        End Get
      End Property

      Public Overrides Function ToString() As String
        ' For example, ByLayer prints "ColorFromLayer|" followed by the default color's text,
        ' because Color never returns null.
        Return String.Format("{0}|{1}", Source, Color)
      End Function

#Region "Constructors"

      ''' <summary>
      ''' Sets the source only. The color stays unset, which equality and hashing distinguish from
      ''' an explicit default color.
      ''' </summary>
      Public Sub New(source As ObjectColorSource)
        _source = source
        _color = Nothing
      End Sub
      ''' <summary>
      ''' A bare color implies ColorFromObject as the source.
      ''' </summary>
      Public Sub New(color As ModelColor)
        _source = ObjectColorSource.ColorFromObject
        _color = color
      End Sub
      ''' <summary>
      ''' Any source may be paired with an explicit color; nothing checks that the two agree.
      ''' </summary>
      Public Sub New(source As ObjectColorSource, color As ModelColor)
        _source = source
        _color = color
      End Sub
      ''' <summary>
      ''' Supports tuple-style unpacking; value receives the default color when none is set.
      ''' </summary>
      Public Sub Deconstruct(ByRef source As ObjectColorSource, ByRef value As ModelColor)
        source = Me.Source
        value = Me.Color
      End Sub

#End Region

#Region "Properties"

      Public ReadOnly Property Source As ObjectColorSource
        Get
          Return _source
        End Get
      End Property
      Private _source As ObjectColorSource
      ''' <summary>
      ''' Does not reveal whether a color was set. Code that must know reads _color directly, as
      ''' Equals, GetHashCode, CompareTo and Write do.
      ''' </summary>
      Public ReadOnly Property Color As ModelColor
        Get
          Return _color.GetValueOrDefault()
        End Get
      End Property
      Private _color As ModelColor?

#End Region

      ''' <summary>
      ''' Widening conversions run both ways. A source or a color becomes a Value, and a Value
      ''' converts back to either one, dropping the part the target type lacks.
      ''' </summary>
      Public Shared Widening Operator CType(source As ObjectColorSource) As Value
        Return New Value(source)
      End Operator
      Public Shared Widening Operator CType(value As Value) As ObjectColorSource
        Return value.Source
      End Operator
      Public Shared Widening Operator CType(color As ModelColor) As Value
        Return New Value(color)
      End Operator
      Public Shared Widening Operator CType(value As Value) As ModelColor
        Return value.Color
      End Operator

#Region "IEquatable"

      Public Overrides Function GetHashCode() As Integer
        ' Folds in 1 or 2 to mark an unset or a set color, then XORs in the source's hash. For
        ' example, an unset color with source hash h gives 1 Xor h.
        Dim result As Integer = 0

        If _color Is Nothing Then
          result = result Xor 0
          result = result Xor 1
        Else
          result = result Xor _color.GetHashCode()
          result = result Xor 2
        End If
        result = result Xor Source.GetHashCode()

        Return result
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' Any object that is not a Value is unequal.
        Return TypeOf other Is Value AndAlso Equals(DirectCast(other, Value))
      End Function
      Public Overloads Function Equals(other As Value) As Boolean
        ' The sources must match, and then both colors must be unset, or both set and equal. An
        ' unset color never equals an explicit default color.
        If Source <> other.Source Then Return False

        If _color Is Nothing Then
          If Not other._color Is Nothing Then Return False
        Else
          If Not _color.Equals(other._color) Then Return False
        End If

        Return True
      End Function

#End Region

#Region "IComparable"

      Public Overloads Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
        ' Unboxes the argument with DirectCast, so an object of another type throws
        ' InvalidCastException.
        Return CompareTo(DirectCast(other, Value))
      End Function
      Public Overloads Function CompareTo(other As Value) As Integer
        ' Orders by the source enum first, then by color, with an unset color treated as the
        ' default color. Unlike Equals, an unset color and an explicit default color therefore
        ' compare as 0 when the sources match.
        Dim result As Integer

        result = Source.CompareTo(other.Source)
        If (result <> 0) Then Return result

        result = _color.GetValueOrDefault().CompareTo(other._color.GetValueOrDefault())
        If (result <> 0) Then Return result

        Return 0
      End Function

#End Region

#Region "Serialization"

      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ' Stores the source by its enum name. The color is written only when set, so an unset
        ' color stays unset after a round trip.
        If Not writer.ItemExists("ColorSource") Then writer.SetString("ColorSource", Source.ToString())
        If Not _color Is Nothing AndAlso Not writer.ItemExists("ColorARGB") Then writer.SetArgbColor("ColorARGB", _color.Value.ToArgbColor())
        Return True
      End Function
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ' A missing "ColorSource" item leaves the current source. A name that fails to parse
        ' leaves _source at the enum's default, because TryParse assigns that on failure. A
        ' present "ColorARGB" item sets the color; an absent one leaves it unchanged.
        If reader.ItemExists("ColorSource") Then
          [Enum].TryParse(reader.GetString("ColorSource"), _source)
        End If

        If reader.ItemExists("ColorARGB") Then _color = reader.GetArgbColor("ColorARGB").ToModelColor()
        Return True
      End Function

#End Region
    End Structure

  End Class

End Namespace
