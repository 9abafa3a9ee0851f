Imports System
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Grasshopper.Rhinoceros.Render
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Rhino object display colour.
  ''' </summary>
  <Kernel.Types.TypeName("Display Colour")>
  <Kernel.Types.TypeDescription("Rhino object display colour")>
  Public NotInheritable Class ObjectDisplayColor : Inherits ModelValue
    ' NOTE: These instances are used as tokens during value unpacking, so we have to make sure that each one represents a unique set
    ' of attributes, and there's no way to create duplicate (by-equality) values via any API.
    Shared ReadOnly _ByLayer As ObjectDisplayColor = New ObjectDisplayColor(Value.ByLayer)
    ''' <summary>
    ''' Each token wraps a different colour source, so no two of them are equal.
    ''' </summary>
    Shared ReadOnly _ByParent As ObjectDisplayColor = New ObjectDisplayColor(Value.ByParent)
    Shared ReadOnly _ByMaterial As ObjectDisplayColor = New ObjectDisplayColor(Value.ByMaterial)

#Region "Equality and Hashing"
    ''' <inheritdoc/>
    Public Overrides Function GetHashCode() As Integer
      ' The hash follows the wrapped value so that it agrees with Equals below.
      Return _Value.GetHashCode()
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim value As ObjectDisplayColor = TryCast(other, ObjectDisplayColor)
      If value Is Nothing Then Return False
      Return value._Value.Equals(_Value)
    End Function

#End Region

    ''' <summary>
    ''' Construct a new colour placeholder.
    ''' </summary>
    ''' <remarks>
    ''' This instance should be refined later, it’s not intended to be used as a colour.
    ''' </remarks>
    Public Sub New()
      'Nothing
    End Sub

    ''' <summary>
    ''' Construct a new display colour from its constituent elements.
    ''' </summary>
    ''' <param name="value">Colour value.</param>
    Public Sub New(value As Value)
      _Value = value
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function
    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName() As String
      Get
        Return _Value.ToString()
      End Get
    End Property

    Public ReadOnly Property Source As ObjectColorSource
      Get
        Return _Value.Source
      End Get
    End Property

    Public ReadOnly Property Color As ModelColor?
      Get
        ' Only a by-object source yields a colour, and every other source gives Nothing.
        Return If(Source = ObjectColorSource.ColorFromObject, New ModelColor?(_Value.Color), Nothing)
      End Get
    End Property

    Friend Shared ReadOnly Property ByLayer As ObjectDisplayColor
      Get
        Return _ByLayer
      End Get
    End Property

    Friend Shared ReadOnly Property ByParent As ObjectDisplayColor
      Get
        Return _ByParent
      End Get
    End Property

    Friend Shared ReadOnly Property ByMaterial As ObjectDisplayColor
      Get
        Return _ByMaterial
      End Get
    End Property

    ''' <summary>
    ''' Unpack the value in this variable.
    ''' </summary>
    ''' <param name="data">Value variable.</param>
    Public Shared Widening Operator CType(data As ObjectDisplayColor) As Value
      Return data._Value
    End Operator

    ''' <summary>
    ''' Construct an instance of this type.
    ''' </summary>
    ''' <param name="data"></param>
    Public Shared Widening Operator CType(data As Value) As ObjectDisplayColor
      'Note that returning the ByLayer etc tokens allows us to preserve this type's behaviour as a value unpacker,
      'and by extension all its instances as variable wrappers
      If data.Equals(ByLayer._Value) Then Return ByLayer
      ' Equal values come back as the shared instance, which keeps the tokens unique.
      If data.Equals(ByParent._Value) Then Return ByParent
      If data.Equals(ByMaterial._Value) Then Return ByMaterial

      Return New ObjectDisplayColor(data)
    End Operator

#Region "Casting"
    ''' <inheritdoc/>
    ''' <remarks>
    ''' The casts provided by this type include:
    ''' <list type="bullet">
    '''   <item><see cref="Kernel.Types.GH_Colour"/></item>
    '''   <item><see cref="Kernel.Types.GH_Material"/></item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Colour)) Then
        ' Only by-object values hold a concrete colour to convert.
        If _Value.Source <> ObjectColorSource.ColorFromObject Then Return False
        ' A target that already exists is filled in place through CastFrom instead of being
        ' replaced. Its CastFrom result decides success.
        If target Is Nothing Then target = DirectCast(DirectCast(New Kernel.Types.GH_Colour(), Object), T)
        Return CType(DirectCast(target, Object), Kernel.Types.GH_Colour).CastFrom(CType(_Value.Color, Drawing.Color))
      End If
      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Material)) Then
        If _Value.Source <> ObjectColorSource.ColorFromObject Then Return False
        If target Is Nothing Then target = DirectCast(DirectCast(New Kernel.Types.GH_Material(), Object), T)
        Return CType(DirectCast(target, Object), Kernel.Types.GH_Material).CastFrom(CType(_Value.Color, Drawing.Color))
      End If

      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Cast a value to this type.
    ''' </summary>
    ''' <param name="source">Value to cast.</param>
    ''' <returns>An instance of this type if successful; null if the cast failed.</returns>
    Public Shared Shadows Function Cast(source As Object) As ObjectDisplayColor
      If TypeOf source Is Value? Then
        ' The widening operator returns the shared tokens for by-layer, by-parent and by-material
        ' values.
        Return CType(DirectCast(source, Value?).GetValueOrDefault(), ObjectDisplayColor)
      End If
      If TypeOf source Is ModelColor? Then
        Dim value = DirectCast(source, ModelColor?)
        ' An empty nullable yields Nothing. A present colour always becomes a by-object value,
        ' which is never a token.
        Return If(value.HasValue, New ObjectDisplayColor(CType(value.Value, Value)), Nothing)
      End If
      Dim color As Drawing.Color
      ' The broad colour conversion is tried last, after the exact value types.
      If GH_Convert.ToColor(source, color, GH_Conversion.Both) Then
        Return New ObjectDisplayColor(CType(CType(color, ModelColor), Value))
      End If

      Return Nothing
    End Function
#End Region

    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ReadValue(reader, _Value)
    End Function

    Private _Value As Value

    ''' <summary>
    ''' Rhino object display colour.
    ''' </summary>
    Public Structure Value
      Implements GH_IO.GH_ISerializable, IComparable

      ''' <summary>
      ''' The widening operator from ObjectColorSource builds these through the source-only
      ''' constructor.
      ''' </summary>
      Shared ReadOnly _ByLayer As Value = ObjectColorSource.ColorFromLayer
      Shared ReadOnly _ByParent As Value = ObjectColorSource.ColorFromParent
      Shared ReadOnly _ByMaterial As Value = ObjectColorSource.ColorFromMaterial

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

      Public Shared ReadOnly Property ByMaterial As Value
        Get
          Return _ByMaterial
        End Get
      End Property

      Public Overrides Function ToString() As String
        Select Case Source
          Case ObjectColorSource.ColorFromLayer : Return "By Layer"
          Case ObjectColorSource.ColorFromParent : Return "By Parent"
          Case ObjectColorSource.ColorFromMaterial : Return "By Material"
          Case ObjectColorSource.ColorFromObject : Return GH_Format.FormatColour(CType(Color, Drawing.Color))
        End Select

        ' A source with no case above gives Nothing instead of a name.
        Return Nothing
      End Function

      ''' <summary>
      ''' Construct a new colour with the given source.
      ''' </summary>
      Public Sub New(source As ObjectColorSource)
        'For color sources other than 'by object' we ignore the current/given color
        '(Note ColorRGBA is a value type, so we might as well give it a nice colour)
        If System.Enum.IsDefined(GetType(ObjectColorSource), source) Then
          ' An undefined source leaves both fields at their defaults.
          _Source = source
          ' A by-object source created without a colour starts as black.
          If source = ObjectColorSource.ColorFromObject Then _Color = ModelColors.Black
        End If
      End Sub

      ''' <summary>
      ''' Construct a new object colour from a given colour.
      ''' </summary>
      Public Sub New(color As ModelColor)
        _Source = ObjectColorSource.ColorFromObject
        _Color = color
      End Sub

      ''' <summary>
      ''' Construct a new colour with the given source and color.
      ''' </summary>
      Public Sub New(source As ObjectColorSource, color As ModelColor)
        ' An undefined source also discards the given colour, leaving both fields at their
        ' defaults.
        If System.Enum.IsDefined(GetType(ObjectColorSource), source) Then
          _Source = source
          _Color = color
        End If
      End Sub

      ''' <summary>
      ''' Deconstruct this colour.
      ''' </summary>
      ''' <param name="source">Colour source, i.e. what determines the colour.</param>
      ''' <param name="value">Colour.</param>
      Public Sub Deconstruct(ByRef source As ObjectColorSource, ByRef value As ModelColor)
        source = _Source
        value = _Color
      End Sub

      ''' <summary>
      ''' Colour source, i.e. what determines a display colour.
      ''' </summary>
      Public ReadOnly Property Source As ObjectColorSource
        Get
          Return _Source
        End Get
      End Property

      ''' <summary>
      ''' Object colour.
      ''' </summary>
      Public ReadOnly Property Color As ModelColor
        Get
          ' Non-object sources report no colour even when one was stored at construction.
          If _Source = ObjectColorSource.ColorFromObject Then Return _Color
          Return Nothing
        End Get
      End Property

      ''' <summary>
      ''' Unpack the value in this variable.
      ''' </summary>
      ''' <param name="source">Colour source.</param>
      Public Shared Widening Operator CType(source As ObjectColorSource) As Value
        Return New Value(source)
      End Operator

      ''' <summary>
      ''' Unpack the value in this variable.
      ''' </summary>
      ''' <param name="value">Value variable.</param>
      Public Shared Widening Operator CType(value As Value) As ObjectColorSource
        Return value.Source
      End Operator

      ''' <summary>
      ''' Construct an instance of this type.
      ''' </summary>
      ''' <param name="color">Object colour.</param>
      Public Shared Widening Operator CType(color As ModelColor) As Value
        Return New Value(color)
      End Operator

      ''' <summary>
      ''' Unpack the value in this variable.
      ''' </summary>
      ''' <param name="value">Value variable.</param>
      Public Shared Widening Operator CType(value As Value) As ModelColor
        Return value.Color
      End Operator

#Region "Equality and Hashing"
      ''' <inheritdoc/>
      Public Overrides Function GetHashCode() As Integer
        ' The hash uses the Color property rather than the stored field, so it stays consistent
        ' with Equals for non-object sources.
        Return Source.GetHashCode() Xor Color.GetHashCode()
      End Function

      ''' <inheritdoc/>
      Public Overrides Function Equals(other As Object) As Boolean
        ' Plain colour types are compared as by-object values.
        If TypeOf other Is Value Then Return Equals(DirectCast(other, Value))
        If TypeOf other Is ModelColor Then Return Equals(CType(DirectCast(other, ModelColor), Value))
        If TypeOf other Is Color4f Then Return Equals(CType(CType(DirectCast(other, Color4f).AsSystemColor(), ModelColor), Value))
        If TypeOf other Is Drawing.Color Then Return Equals(CType(CType(DirectCast(other, Drawing.Color), ModelColor), Value))
        ' Any other type throws instead of returning False, so a Value must not share a hashed
        ' collection or equality check with unrelated types.
        Throw New ArgumentException($"{GetType(Value).Name} can't be compared for equality with {other.GetType().Name}", NameOf(other))
      End Function

      ''' <summary>
      ''' Check for equality with another instance.
      ''' </summary>
      Public Overloads Function Equals(other As Value) As Boolean
        ' This compares the Color property, which is empty for non-object sources. For example,
        ' Value(ColorFromLayer, red) equals ByLayer.
        Return Me.Source = other.Source AndAlso
               Me.Color = other.Color
      End Function

#End Region

#Region "Sorting"
      ''' <inheritdoc/>
      Public Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
        If TypeOf other Is Value Then Return CompareTo(DirectCast(other, Value))
        If TypeOf other Is ModelColor Then Return CompareTo(CType(DirectCast(other, ModelColor), Value))
        If TypeOf other Is Color4f Then Return CompareTo(CType(CType(DirectCast(other, Color4f).AsSystemColor(), ModelColor), Value))
        If TypeOf other Is Drawing.Color Then Return CompareTo(CType(CType(DirectCast(other, Drawing.Color), ModelColor), Value))
        Throw New ArgumentException($"{GetType(Value).Name} can't be compared with {other.GetType().Name}", NameOf(other))
      End Function

      ''' <summary>
      ''' Sort instances of this type.
      ''' </summary>
      ''' <param name="other">Value to compare to.</param>
      ''' <returns>If this instance is less that, equal to, or greater than <paramref name="other"/>.</returns>
      Public Function CompareTo(other As Value) As Integer
        ' Sources sort by layer, then parent, then material, then everything else. Ties are broken
        ' by the Color property, matching Equals.
        Dim diff As Integer = Me.SourceOrder().CompareTo(other.SourceOrder())
        If diff <> 0 Then Return diff
        Return Me.Color.CompareTo(other.Color)
      End Function

      Private Function SourceOrder() As Integer
        Select Case Me._Source
          Case ObjectColorSource.ColorFromLayer : Return 1
          Case ObjectColorSource.ColorFromParent : Return 2
          Case ObjectColorSource.ColorFromMaterial : Return 3
          ' ColorFromObject and any other source share the last rank, so among themselves they are
          ' ordered by colour alone.
          Case Else : Return Integer.MaxValue
        End Select
      End Function
#End Region

      Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ' By-layer writes no Source entry, and Read restores by-layer when the entry is missing,
        ' so the two methods must change together.
        If Me._Source <> ObjectColorSource.ColorFromLayer Then
          writer.SetInt32("Source", CInt(_Source))
        End If
        ' Only a by-object source has a meaningful colour to save.
        If _Source = ObjectColorSource.ColorFromObject Then
          ModelData.WriteChunk(writer, "Color", _Color)
        End If

        Return True
      End Function

      Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Dim src As Integer
        ' A missing Source entry means by-layer, matching what Write omits.
        If Not reader.TryGetInt32("Source", src) Then src = ObjectColorSource.ColorFromLayer
        If src = ObjectColorSource.ColorFromObject Then
          Me._Source = ObjectColorSource.ColorFromObject
          ModelData.ReadChunk(reader, "Color", Me._Color)
        Else
          ' An integer outside ObjectColorSource falls back to by-layer instead of storing an
          ' undefined source.
          If System.Enum.IsDefined(GetType(ObjectColorSource), src) Then
            _Source = CType(src, ObjectColorSource)
          Else
            _Source = ObjectColorSource.ColorFromLayer
          End If
          ' The colour is cleared so that a non-object value read from a file carries no stored
          ' colour.
          Me._Color = Nothing
        End If

        Return True
      End Function

      Private _Source As ObjectColorSource
      Private _Color As ModelColor

    End Structure

  End Class

End Namespace
