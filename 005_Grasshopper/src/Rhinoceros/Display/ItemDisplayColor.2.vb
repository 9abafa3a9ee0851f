Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display.Params
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>Item colour data</summary>
  <TypeName("Item Colour")>
  <TypeDescription("Rhino item display colour")>
  Public NotInheritable Class ItemDisplayColor
    Inherits ModelValue

#Region "NESTED"

    ''' <summary>Simple wrapper for a colour source and colour to create a display colour.</summary>
    Structure Value
      Implements GH_IO.GH_ISerializable
      Implements IComparable

      Shared ReadOnly Property ByLayer As Value
        Get
          Return New Value(ItemColorSource.ColorFromLayer)
        End Get
      End Property

      Shared ReadOnly Property ByParent As Value
        Get
          Return New Value(ItemColorSource.ColorFromParent)
        End Get
      End Property

      ''' <summary>
      ''' The colour stays at its default, so this value matches a by-object Value only if that
      ''' Value also holds the default colour.
      ''' </summary>
      Shared ReadOnly Property ByObject As Value
        Get
          Return New Value(ItemColorSource.ColorFromObject)
        End Get
      End Property

      Public Overrides Function ToString() As String
        ' The colour text is shown only for by-object values. Other sources print the enum member
        ' name, for example "ColorFromLayer".
        If Source = ItemColorSource.ColorFromObject Then
          Return Color.ToString
        Else
          Return Source.ToString
        End If
      End Function

      Public Sub New(source As ItemColorSource)
        Me.Source = source
        ' Nothing assigns the default ModelColor, the same as an unassigned field.
        Me.Color = Nothing
      End Sub

      ''' <summary>
      ''' A colour alone always implies the by-object source.
      ''' </summary>
      Public Sub New(color As ModelColor)
        Me.Source = ItemColorSource.ColorFromObject
        Me.Color = color
      End Sub

      Public Sub New(source As ItemColorSource, color As ModelColor)
        Me.Source = source
        Me.Color = color
      End Sub

      ''' <summary>
      ''' Allows tuple-style unpacking into source and colour.
      ''' </summary>
      Public Sub Deconstruct(<Out> ByRef source As ItemColorSource, <Out> ByRef value As ModelColor)
        source = Me.Source
        value = Me.Color
      End Sub

      ''' <summary>The colour source</summary>
      Public ReadOnly Property Source As ItemColorSource

      ''' <summary>The colour, only meaningful if <see cref="Source"/> is "by object"</summary>
      Public ReadOnly Property Color As ModelColor

      Public Shared Widening Operator CType(source As ItemColorSource) As Value
        Return New Value(source)
      End Operator

      ''' <summary>
      ''' This widening conversion drops the colour. A by-object Value converted to ItemColorSource
      ''' and back loses its colour.
      ''' </summary>
      Public Shared Widening Operator CType(value As Value) As ItemColorSource
        Return value.Source
      End Operator

      ''' <summary>
      ''' Converting a colour always produces a by-object Value.
      ''' </summary>
      Public Shared Widening Operator CType(color As ModelColor) As Value
        Return New Value(color)
      End Operator

      Public Shared Widening Operator CType(value As Value) As ModelColor
        Return value.Color
      End Operator

      Public Overrides Function GetHashCode() As Integer
        ' Equals compares both fields, so equal values produce equal hashes.
        Return Me.Source.GetHashCode() Xor Me.Color.GetHashCode()
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' A boxed Value is compared field by field. Any other type goes to ValueType.Equals, which
        ' returns False for a different type.
        If TypeOf other Is Value Then
          Return Equals(CType(other, Value))
        Else
          Return MyBase.Equals(other)
        End If
      End Function

      ''' <inheritdoc/>
      Public Overloads Function Equals(other As Value) As Boolean
        ' The colour is compared even when it is not meaningful. A by-layer Value holding red is
        ' not equal to ByLayer.
        Return Source = other.Source AndAlso Color = other.Color
      End Function

      ''' <inheritdoc/>
      Public Overloads Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
        If TypeOf other Is Value Then
          Return CompareTo(CType(other, Value))
        Else
          ' Nothing also ends up here, because TypeOf Nothing Is Value is False.
          Throw New ArgumentException($"Object must be of type {NameOf(Value)}", NameOf(other))
        End If
      End Function

      ''' <inheritdoc/>
      Public Overloads Function CompareTo(other As Value) As Integer
        ' Values sort by the source's enum value first, and by colour only when the sources match.
        Return If(Source = other.Source,
          Color.CompareTo(other.Color),
          Source.CompareTo(other.Source))
      End Function

      ''' <summary>Inheritdoc</summary>
      Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ' The source is stored as the enum's integer, so renumbering ItemColorSource would change
        ' how saved files read.
        writer.SetInt32("Source", Source)
        ' The colour is written even for non-object sources, so a write and read round trip stays
        ' equal.
        writer.SetColorARGB("Color", Color)

        Return True
      End Function

      ''' <summary>Inheritdoc</summary>
      Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ' The read-only properties force writes into the backing fields. Those writes persist only
        ' because the caller reads into a boxed copy.
        _Source = reader.GetInt32("Source")
        _Color = reader.GetColorARGB("Color")

        Return True
      End Function

    End Structure

#End Region

    ''' <summary>
    ''' This is a structure, so each ItemDisplayColor owns its own copy.
    ''' </summary>
    Private _value As Value

    ''' <inheritdoc/>
    Public Overrides Function GetHashCode() As Integer
      Return _value.GetHashCode
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Equals(other As Object) As Boolean
      ' Two wrappers are equal when their inner values are equal, regardless of identity.
      If TypeOf other Is ItemDisplayColor Then
        Return _value.Equals(CType(other, ItemDisplayColor)._value)
      Else
        Return MyBase.Equals(other)
      End If
    End Function

#Region "CONSTRUCTORS"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ItemDisplayColor"/> class.
    ''' The default colour source is by layer.
    ''' </summary>
    Public Sub New()
      ' A default Value has the enum's zero member as its source. The by-layer default holds only
      ' while ColorFromLayer is that member.
      _value = New Value
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ItemDisplayColor"/> class.
    ''' <paramref name="value"/> Colour value.
    ''' </summary>
    Public Sub New(value As Value)
      _value = value
    End Sub

#End Region

#Region "PROPERTIES"

    ''' <inheritdoc/>
    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        ' An empty name hidden from the property grid.
        Return ""
      End Get
    End Property

    ''' <summary>The colour source</summary>
    Public ReadOnly Property Source As ItemColorSource
      Get
        Return _value.Source
      End Get
    End Property

    ''' <summary>The colour value, only meaningful if <see cref="Source"/> is "by object"</summary>
    Public ReadOnly Property Color As ModelColor?
      Get
        ' The colour widens to a nullable that always has a value, even for layer or parent
        ' sources, so check Source rather than testing for Nothing.
        Return _value.Color
      End Get
    End Property

    ''' <summary>Colour by layer</summary>
    Friend Shared ReadOnly Property ByLayer As ItemDisplayColor
      Get
        ' Every access returns a new instance.
        Return New ItemDisplayColor(Value.ByLayer)
      End Get
    End Property

    ''' <summary>Colour by parent</summary>
    Friend Shared ReadOnly Property ByParent As ItemDisplayColor
      Get
        Return New ItemDisplayColor(Value.ByParent)
      End Get
    End Property

    ''' <summary>Colour by object. Only valid if colour source is "by object".</summary>
    Friend Shared ReadOnly Property ByObject As ItemDisplayColor
      Get
        ' Carries the default colour, since Value.ByObject sets no colour.
        Return New ItemDisplayColor(Value.ByObject)
      End Get
    End Property

#End Region

#Region "OPERATORS"

    ''' <summary>Cast from <see cref="ItemDisplayColor"/> to <see cref="ItemDisplayColor.Value"/></summary>
    ''' <param name="data">The value</param>
    Public Shared Widening Operator CType(data As ItemDisplayColor) As Value
      ' The structure is returned by copy, so changing the result does not affect data. A Nothing
      ' data argument throws.
      Return data._value
    End Operator

    ''' <summary>Cast from <see cref="ItemDisplayColor.Value"/> to <see cref="ItemDisplayColor"/></summary>
    ''' <param name="data">The value</param>
    Public Shared Widening Operator CType(data As Value) As ItemDisplayColor
      Return New ItemDisplayColor(data)
    End Operator

    ''' <summary>Attempts to cast this instance to <typeparamref name="T"/></summary>
    ''' <param name="target">The instance of the class to cast to</param>
    ''' <returns><see langword="True"/> on success; <see langword="False"/> on failure</returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T) = GetType(Value) Then
        ' The route through Object is required because a structure cannot be cast directly to an
        ' unconstrained T.
        target = DirectCast(CType(_value, Object), T)
        Return True
      Else
        ' All other targets are handled by the base class.
        Return MyBase.CastTo(target)
      End If
    End Function

#End Region

#Region "METHODS"

    ''' <summary>
    ''' Attempts to cast any <see cref="Object"/> to <see cref="ItemDisplayColor"/>
    ''' </summary>
    ''' <param name="source">The <see cref="Object"/> to cast</param>
    ''' <returns>The <see cref="ItemDisplayColor"/> cast from the <paramref name="source"/></returns>
    ''' <exception cref="InvalidCastException">Thrown if the cast is invalid</exception>
    Public Shared Shadows Function Cast(source As Object) As ItemDisplayColor
      With New ItemDisplayColor
        ' On success, the freshly filled temporary is returned.
        If .CastFrom(source) Then Return .Self
      End With

      ' A Nothing source is reported by the text "Nothing" instead of a type name.
      Throw New InvalidCastException($"Cannot cast object of type '{If(source Is Nothing, "Nothing", source.GetType.Name)}' to {GetType(ItemDisplayColor).Name}")
    End Function

    ''' <inheritdoc/>
    Protected Friend Overrides Function ScriptVariable() As Object
      ' Scripts receive this wrapper itself, not the inner Value structure.
      Return Me
    End Function

    ''' <summary>Inheritdoc</summary>
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The cast to the interface is needed because Value implements Write privately. The data
      ' goes into its own "Value" chunk.
      DirectCast(_value, GH_IO.GH_ISerializable).Write(writer.CreateChunk("Value"))
      Return True
    End Function

    ''' <summary>Inheritdoc</summary>
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' If the chunk is missing, the current value is kept and True is still returned.
      Dim chunk = reader.FindChunk("Value")
      If chunk IsNot Nothing Then
        ' Assigning to an interface variable boxes the structure, so the field writes in Read land
        ' in the box that is unboxed on the next line.
        Dim serializable As GH_IO.GH_ISerializable = New Value
        ' If Read returns False, _value is left unchanged.
        If serializable.Read(chunk) Then _value = DirectCast(serializable, Value)
      End If
      Return True
    End Function

#End Region

  End Class

End Namespace
