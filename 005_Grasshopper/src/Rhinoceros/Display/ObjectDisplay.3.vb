' Wraps Rhino object display attributes (display mode, colour with its source, and adaptive wire
' density) and a display colour on its own as model values that Grasshopper can compare, describe,
' cast and serialize. ObjectDisplay holds an Attributes structure whose Color member is an
' ObjectDisplayColor.Value. Display data enters from Rhino ObjectAttributes through ExtractFrom or
' from other values through Cast. It leaves through CastTo as Grasshopper colour, material, render
' material or display mode values. Three shared ObjectDisplay instances stand for the by-layer,
' by-parent and by-material defaults, and DisplayName recognises them only by reference. Both
' wrappers pass their single field to the base WriteValue and ReadValue, and each inner structure
' implements GH_ISerializable, writing and reading the same keys in the same order.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Render

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Encapsulates the value of object display attributes.
  ''' </summary>
  <TypeName("Display Attributes"), TypeDescription("Rhino object display attributes")>
  Public NotInheritable Class ObjectDisplay
    Inherits ModelValue

    ''' <summary>
    ''' The single piece of state: the properties, equality, hashing, details text and serialization
    ''' all read through this structure.
    ''' </summary>
    Private _Attributes As Attributes

#Region "equality"

    ''' <inheritdoc />
    Public Overrides Function GetHashCode() As Integer

      ' Delegates to the structure so that instances that are equal under Equals also hash alike.
      Return _Attributes.GetHashCode()
    End Function

    ''' <inheritdoc />
    Public Overrides Function Equals(<AllowNull> ByVal other As Object) As Boolean

      ' TryCast gives Nothing for other types and for Nothing, and the TypeOf check stops
      ' evaluation before data is used; equality is by value, so a separately built instance equal
      ' to ByLayer still compares equal even though its DisplayName is Custom.
      Dim data = TryCast(other, ObjectDisplay)
      Return (TypeOf other Is ObjectDisplay) AndAlso
        data._Attributes.Equals(_Attributes)
    End Function

    ''' <summary>
    ''' Converts this object to its raw serializable structure.
    ''' </summary>
    Public Function ToAttributes() As Attributes

      ' Attributes is a structure, so callers receive a copy and cannot change this instance
      ' through it.
      Return _Attributes
    End Function
    ''' <summary>
    ''' Returns this same instance; no copy is made.
    ''' </summary>
    Protected Friend Function AsFrozen() As ObjectDisplay

      Return Me
    End Function

#End Region

    ''' <summary>
    ''' Initializes a mutable object display with default values.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance from a raw set of attributes.
    ''' </summary>
    Public Sub New(ByVal attributes As Attributes)

      _Attributes = attributes
    End Sub

    ''' <inheritdoc />
    Protected Friend Overrides Function ScriptVariable() As Object

      Return _Attributes
    End Function

    ''' <summary>
    ''' Gets details about non-default attributes.
    ''' </summary>
    Public Function ToDetails() As String

      ' Adds one line for each attribute that is set, so with nothing set the result is an empty
      ' string; a colour plus a wire density gives two lines.
      Dim details As New List(Of String)

      If Color.HasValue Then
        details.Add($"Display Colour = {Color}")
      End If

      ' Mode is a reference type, so an unset mode is Nothing rather than an empty nullable.
      If Mode IsNot Nothing Then
        details.Add($"Display Mode = {Mode.DisplayName}")
      End If

      If WireDensity.HasValue Then
        details.Add($"Wire Density = {GH_Format.FormatInteger(WireDensity.Value)}")
      End If

      ' Drops any entry that formatted as blank, indents the rest by two spaces and joins them
      ' with the platform newline.
      Return String.Join(System.Environment.NewLine,
                         (From line In details
                          Where Not String.IsNullOrWhiteSpace(line)
                          Select "  " & line))
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        ' Only the three shared instances get a name; any other instance, even one with identical
        ' attributes, reports Custom, which is why ExtractFrom hands out the shared objects for
        ' those cases.
        If ReferenceEquals(Me, ByLayer) Then
          Return "By Layer"
        ElseIf ReferenceEquals(Me, ByParent) Then
          Return "By Parent"
        ElseIf ReferenceEquals(Me, ByMaterial) Then
          Return "By Material"
        Else
          Return "Custom"
        End If
      End Get
    End Property

    ''' <summary>
    ''' Gets the object's display mode.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Mode As ModelDisplayMode
      Get

        ' Nothing when no mode was set, as after Cast from a colour alone.
        Return _Attributes.Mode
      End Get
    End Property

    ''' <summary>
    ''' Gets the object's display colour. if one is set.
    ''' </summary>
    Public ReadOnly Property Color As ObjectDisplayColor.Value?
      Get

        Return _Attributes.Color
      End Get
    End Property

    ''' <summary>
    ''' Gets the object's adaptive wire density, if one is set.
    ''' </summary>
    Public ReadOnly Property WireDensity As Integer?
      Get

        Return _Attributes.WireDensity
      End Get
    End Property
    ''' <summary>
    ''' Represents the display attributes commonly shared by object and model layers.
    ''' </summary>
    Public Structure Attributes
      Implements GH_IO.GH_ISerializable

      ''' <summary>
      ''' XORs the per-member hashes from the structural comparer, the same comparer Equals uses
      ''' member by member, so equal attributes hash alike and unset members are handled without a
      ''' null check.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer = StructuralComparisons.StructuralEqualityComparer

        Return comparer.GetHashCode(Mode) Xor
               comparer.GetHashCode(Color) Xor
               comparer.GetHashCode(WireDensity)
      End Function

      Public Overrides Function Equals(<AllowNull> ByVal other As Object) As Boolean

        ' Only a boxed Attributes can be equal; any other type, including Nothing, gives False.
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function

      Public Overloads Function Equals(<AllowNull> ByVal other As Attributes) As Boolean
        Dim comparer = StructuralComparisons.StructuralEqualityComparer

        Return comparer.Equals(Mode, other.Mode) AndAlso
               comparer.Equals(Color, other.Color) AndAlso
               comparer.Equals(WireDensity, other.WireDensity)
      End Function

      ''' <summary>
      ''' Gets the object's display mode.
      ''' </summary>
      Public Property Mode As ModelDisplayMode

      ''' <summary>
      ''' Gets the object's display colour. if one is set.
      ''' </summary>
      Public Property Color As ObjectDisplayColor.Value?

      ''' <summary>
      ''' Gets the object's adaptive wire density, if one is set.
      ''' </summary>
      Public Property WireDensity As Integer?

      ''' <summary>
      ''' Writes the mode, the colour as a chunk and the density under fixed keys; Read must use the
      ''' same keys. NameOf(ObjectDisplay.WireDensity) yields the same text as the structure's own
      ''' property name.
      ''' </summary>
      Private Function GH_IO_GH_ISerializable_Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ModelData.Write(writer, NameOf(Mode), _Mode)
        ModelData.WriteChunk(writer, NameOf(Color), _Color)
        ModelData.Write(writer, NameOf(ObjectDisplay.WireDensity), _WireDensity)

        Return True
      End Function
      ''' <summary>
      ''' Mirrors Write key for key, filling the auto-property backing fields directly.
      ''' </summary>
      Private Function GH_IO_GH_ISerializable_Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ModelData.Read(reader, NameOf(Mode), _Mode)
        ModelData.ReadChunk(reader, NameOf(Color), _Color)
        ModelData.Read(reader, NameOf(ObjectDisplay.WireDensity), _WireDensity)

        Return True
      End Function
    End Structure

#Region "framework"
    ''' <summary>
    ''' Shared defaults: mode by view, density 1 and one colour source each, built through the
    ''' widening operator below. ExtractFrom returns these exact objects and DisplayName compares
    ''' against them by reference.
    ''' </summary>
    Friend Shared Shadows ReadOnly Property ByLayer As ObjectDisplay = CType(New Attributes With {.Mode = ModelDisplayMode.ByView, .Color = ObjectDisplayColor.Value.ByLayer, .WireDensity = 1}, ObjectDisplay)
    Friend Shared Shadows ReadOnly Property ByParent As ObjectDisplay = CType(New Attributes With {.Mode = ModelDisplayMode.ByView, .Color = ObjectDisplayColor.Value.ByParent, .WireDensity = 1}, ObjectDisplay)
    Friend Shared Shadows ReadOnly Property ByMaterial As ObjectDisplay = CType(New Attributes With {.Mode = ModelDisplayMode.ByView, .Color = ObjectDisplayColor.Value.ByMaterial, .WireDensity = 1}, ObjectDisplay)


    ''' <summary>
    ''' Each conversion creates a new instance, so its result is never one of the shared defaults by
    ''' reference.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As ObjectDisplay

      Return New ObjectDisplay(attributes)
    End Operator
    ''' <summary>
    ''' Branches are tried in order and the first whose type T can hold wins, so a broad T such as
    ''' Object is served as a GH_Colour. The colour-based targets need an explicit object colour;
    ''' layer, parent and material sources return False rather than supply a colour.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Colour)) Then
        If Not Color.HasValue OrElse Color.Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Return False

        target = CType(CType(New Kernel.Types.GH_Colour(CType(Color.Value.Color, System.Drawing.Color)), Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(ObjectDisplayColor)) Then
        If Not Color.HasValue Then Return False

        target = CType(CType(CType(Color.Value, ObjectDisplayColor), Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Material)) Then
        If Not Color.HasValue OrElse Color.Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Return False

        ' Builds a material from the colour, then sets shine to zero and specular to black so no
        ' highlight is added.
        Dim material As New Kernel.Types.GH_Material(CType(Color.Value.Color, System.Drawing.Color))
        material.Value.Shine = 0.0
        material.Value.Specular = System.Drawing.Color.Black
        target = CType(CType(material, Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(ModelRenderMaterial)) Then
        If Not Color.HasValue OrElse Color.Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Return False

        ' Goes through ColorRGBA to reach the render material conversion.
        target = CType(CType(CType(CType(Color.Value.Color, Rhino.Display.ColorRGBA), ModelRenderMaterial), Object), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(ModelDisplayMode)) Then
        ' Succeeds even when Mode is Nothing, yielding Nothing as the target.
        target = CType(CType(Mode, Object), T)
        Return True
      Else
        Return MyBase.CastTo(target)
      End If
    End Function
    ''' <summary>
    ''' Every source except Attributes yields attributes with one member set; a GH_Colour, for
    ''' example, becomes an object-source colour with Mode and WireDensity left Nothing, so its
    ''' DisplayName is Custom. Unrecognised sources give Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(ByVal source As Object) As ObjectDisplay

      If TypeOf source Is Attributes Then
        Return CType(CType(source, Attributes), ObjectDisplay)
      ElseIf GetType(Kernel.Types.GH_Colour).IsAssignableFrom(source.GetType()) Then
        Return CType(New Attributes With {.Color = CType(CType(DirectCast(source, Kernel.Types.GH_Colour).Value, ModelColor), ObjectDisplayColor.Value)}, ObjectDisplay)
      ElseIf GetType(ObjectDisplayColor).IsAssignableFrom(source.GetType()) Then
        Return CType(New Attributes With {.Color = CType(DirectCast(source, ObjectDisplayColor), ObjectDisplayColor.Value)}, ObjectDisplay)
      ElseIf GetType(ModelDisplayMode).IsAssignableFrom(source.GetType()) Then
        Return CType(New Attributes With {.Mode = DirectCast(source, ModelDisplayMode)}, ObjectDisplay)
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Reads the display mode override, colour source and wire density from Rhino attributes.
    ''' </summary>
    Friend Shared Function ExtractFrom(ByVal attributes As Rhino.DocObjects.ObjectAttributes) As ObjectDisplay

      Dim displayMode = attributes.GetDisplayModeOverride(Guid.Empty)
      Dim source = attributes.ColorSource
      Dim density = attributes.WireDensity

      ' Mode by view with density 1 and a layer, parent or material source maps to a shared
      ' instance; density 0, an object colour or any other mode falls through to a new Custom
      ' instance.
      If displayMode = ModelDisplayMode.ByView.Id Then
        If density = 1 Then
          Select Case source
            Case Rhino.DocObjects.ObjectColorSource.ColorFromLayer : Return ObjectDisplay.ByLayer
            Case Rhino.DocObjects.ObjectColorSource.ColorFromParent : Return ObjectDisplay.ByParent
            Case Rhino.DocObjects.ObjectColorSource.ColorFromMaterial : Return ObjectDisplay.ByMaterial
          End Select
        End If
      End If

      ' The object colour is stored whatever the source, but Value.Color and Value.Equals ignore
      ' it unless the source is ColorFromObject.
      Return New ObjectDisplay(New Attributes With {
                               .Mode = CType(displayMode, ModelDisplayMode),
                               .Color = New ObjectDisplayColor.Value(source, CType(attributes.ObjectColor, ModelColor)),
                               .WireDensity = density
                               })
    End Function

    ''' <summary>
    ''' Hands the attributes to the base helper; Read reverses it.
    ''' </summary>
    Protected Friend Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

      Return WriteValue(writer, _Attributes)
    End Function

    Protected Friend Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

      Return ReadValue(reader, _Attributes)
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Encapsulates the value (source and colour) of object display attributes.
  ''' </summary>
  <TypeName("Display Colour"), TypeDescription("Rhino object display colour")>
  Public NotInheritable Class ObjectDisplayColor
    Inherits ModelValue

    ''' <summary>
    ''' The single piece of state; the colour source decides whether the stored colour is visible.
    ''' </summary>
    Private _Value As Value

#Region "equality"

    ''' <inheritdoc />
    Public Overrides Function GetHashCode() As Integer

      ' Delegates to Value so that instances equal under Equals hash alike.
      Return _Value.GetHashCode()
    End Function

    ''' <inheritdoc />
    Public Overrides Function Equals(<AllowNull> ByVal other As Object) As Boolean

      Dim data = TryCast(other, ObjectDisplayColor)
      ' Same pattern as ObjectDisplay: Nothing and other types give False, otherwise the values
      ' are compared.
      Return (TypeOf other Is ObjectDisplayColor) AndAlso
        data._Value.Equals(_Value)
    End Function

#End Region

    ''' <summary>
    ''' Initializes a mutable object display colour with default values.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance from a raw set of attributes.
    ''' </summary>
    Public Sub New(ByVal value As Value)

      _Value = value
    End Sub

    ''' <inheritdoc />
    Protected Friend Overrides Function ScriptVariable() As Object

      Return _Value
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get

        ' Layer, parent and material sources show their names; an object colour shows the
        ' formatted colour.
        Return _Value.ToString()
      End Get
    End Property

    ''' <summary>
    ''' Gets the display colour's source.
    ''' </summary>
    Public ReadOnly Property Source As Rhino.DocObjects.ObjectColorSource
      Get

        Return _Value.Source
      End Get
    End Property

    ''' <summary>
    ''' Gets the display colour value, if one is set.
    ''' </summary>
    Public ReadOnly Property Color As ModelColor?
      Get

        ' Reports a colour only for ColorFromObject, and Nothing for the other sources.
        Dim result = If(Me.Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject,
                        CType(_Value.Color, ModelColor?),
                        CType(Nothing, ModelColor?))
        Return result
      End Get
    End Property
    ''' <summary>
    ''' Represents the display colour shared by the object, model layers and material.
    ''' </summary>
    Public Structure Value
      Implements GH_IO.GH_ISerializable
      Implements IComparable

      ''' <summary>
      ''' The raw colour may hold a value even for non-object sources; the Color property hides it
      ''' there.
      ''' </summary>
      Private _Source As Rhino.DocObjects.ObjectColorSource
      Private _Color As ModelColor

      ''' <summary>
      ''' Each shared value is built through the conversion from a colour source.
      ''' </summary>
      Public Shared Shadows ReadOnly Property ByLayer As Value = CType(Rhino.DocObjects.ObjectColorSource.ColorFromLayer, Value)
      Public Shared Shadows ReadOnly Property ByParent As Value = CType(Rhino.DocObjects.ObjectColorSource.ColorFromParent, Value)
      Public Shared Shadows ReadOnly Property ByMaterial As Value = CType(Rhino.DocObjects.ObjectColorSource.ColorFromMaterial, Value)

      Public Overrides Function ToString() As String

        ' Any source outside the four handled ones gives Nothing.
        Select Case Source
          Case Rhino.DocObjects.ObjectColorSource.ColorFromLayer : Return "By Layer"
          Case Rhino.DocObjects.ObjectColorSource.ColorFromParent : Return "By Parent"
          Case Rhino.DocObjects.ObjectColorSource.ColorFromMaterial : Return "By Material"
          Case Rhino.DocObjects.ObjectColorSource.ColorFromObject : Return GH_Format.FormatColour(CType(Color, System.Drawing.Color))
          Case Else : Return Nothing
        End Select
      End Function

      Public Sub New(ByVal source As Rhino.DocObjects.ObjectColorSource)

        ' An undefined source leaves both fields at their defaults instead of storing an
        ' out-of-range value; an object source starts black so it always has a concrete colour.
        If [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectColorSource), source) Then
          Me._Source = source
          If source = Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Me._Color = ModelColors.Black
        End If
      End Sub

      ''' <summary>
      ''' A bare colour always means an object-source colour.
      ''' </summary>
      Public Sub New(ByVal color As ModelColor)

        Me._Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject
        Me._Color = color
      End Sub

      ''' <summary>
      ''' Keeps the given colour even for non-object sources; an undefined source leaves both fields
      ''' at their defaults.
      ''' </summary>
      Public Sub New(ByVal source As Rhino.DocObjects.ObjectColorSource, ByVal color As ModelColor)

        If [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectColorSource), source) Then
          Me._Source = source
          Me._Color = color
        End If
      End Sub

      ''' <summary>
      ''' Returns the raw stored colour, unlike the Color property, which hides it for non-object
      ''' sources.
      ''' </summary>
      Public Sub Deconstruct(<Out> ByRef source As Rhino.DocObjects.ObjectColorSource, <Out> ByRef value As ModelColor)

        source = _Source
        value = _Color
      End Sub

      Public ReadOnly Property Source As Rhino.DocObjects.ObjectColorSource
        Get

          Return _Source
        End Get
      End Property

      Public ReadOnly Property Color As ModelColor
        Get

          ' For any source other than ColorFromObject this is the default ModelColor, not the
          ' stored colour.
          Return If(_Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject, _Color, Nothing)
        End Get
      End Property
      Public Shared Widening Operator CType(ByVal source As Rhino.DocObjects.ObjectColorSource) As Value

        Return New Value(source)
      End Operator

      ''' <summary>
      ''' Converting to a source drops the colour.
      ''' </summary>
      Public Shared Widening Operator CType(ByVal value As Value) As Rhino.DocObjects.ObjectColorSource

        Return value.Source
      End Operator

      Public Shared Widening Operator CType(ByVal color As ModelColor) As Value

        Return New Value(color)
      End Operator

      ''' <summary>
      ''' Converting to a colour loses the source; a ByLayer value gives the default ModelColor.
      ''' </summary>
      Public Shared Widening Operator CType(ByVal value As Value) As ModelColor

        Return value.Color
      End Operator
      ''' <summary>
      ''' Uses the Color property, as Equals does, so hidden stored colours do not change the hash.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return Source.GetHashCode() Xor
               Color.GetHashCode()
      End Function

      ''' <summary>
      ''' A ModelColor is compared as an object-source Value; any other type throws
      ''' ArgumentException rather than returning False.
      ''' </summary>
      Public Overrides Function Equals(<AllowNull> ByVal other As Object) As Boolean

        If TypeOf other Is Value Then
          Return Me.Equals(DirectCast(other, Value))
        ElseIf TypeOf other Is ModelColor Then
          Return Me.Equals(CType(DirectCast(other, ModelColor), Value))
        Else
          Throw New ArgumentException($"{Me.GetType().Name} can't be compared for equality with {other.GetType().Name}", NameOf(other))
        End If
      End Function

      Public Overloads Function Equals(<AllowNull> ByVal other As Value) As Boolean

        ' Two ByLayer values with different hidden colours are equal because Color hides the raw
        ' colour for both.
        Return Me.Source = other.Source AndAlso
               Me.Color = other.Color
      End Function

      Public Function CompareTo(<AllowNull> ByVal other As Object) As Integer Implements IComparable.CompareTo

        If TypeOf other Is Value Then
          Return CompareTo(DirectCast(other, Value))
        ElseIf TypeOf other Is ModelColor Then
          Return CompareTo(CType(DirectCast(other, ModelColor), Value))
        Else
          Throw New ArgumentException($"{Me.GetType().Name} can't be compared with {other.GetType().Name}", NameOf(other))
        End If
      End Function

      Public Function CompareTo(ByVal other As Value) As Integer

        ' Orders by source weight first and then by raw colour: layer before parent before
        ' material before everything else. ByParent against an object red compares 1 with
        ' Integer.MaxValue and gives a negative result.
        Dim sourceComparison = SourceWeight(Me._Source).CompareTo(SourceWeight(other._Source))

        Return If(sourceComparison <> 0,
                  sourceComparison,
                  Me._Color.CompareTo(other._Color))
      End Function

      ''' <summary>
      ''' ColorFromObject and any other source share the top weight, so object colours sort last and
      ''' among themselves by colour.
      ''' </summary>
      Private Shared Function SourceWeight(ByVal source As Rhino.DocObjects.ObjectColorSource) As Integer

        Select Case source
          Case Rhino.DocObjects.ObjectColorSource.ColorFromLayer : Return 0
          Case Rhino.DocObjects.ObjectColorSource.ColorFromParent : Return 1
          Case Rhino.DocObjects.ObjectColorSource.ColorFromMaterial : Return 2

          Case Else
            Return Integer.MaxValue

        End Select
      End Function
      ''' <summary>
      ''' The default layer source writes no Source key, and only an object colour writes a Color
      ''' chunk, so a ByLayer value writes nothing at all.
      ''' </summary>
      Private Function GH_IO_GH_ISerializable_Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        If _Source <> Rhino.DocObjects.ObjectColorSource.ColorFromLayer Then
          writer.SetInt32(NameOf(Value.Source), CInt(_Source))
        End If

        If _Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject Then
          ModelData.WriteChunk(writer, NameOf(Value.Color), _Color)
        End If

        Return True
      End Function

      ''' <summary>
      ''' A missing Source key reads as ColorFromLayer; an undefined stored number also falls back
      ''' to ColorFromLayer, and every non-object source has its colour cleared.
      ''' </summary>
      Private Function GH_IO_GH_ISerializable_Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Dim sourceValue As Integer
        If Not reader.TryGetInt32(NameOf(Value.Source), sourceValue) Then
          sourceValue = CInt(Rhino.DocObjects.ObjectColorSource.ColorFromLayer)
        End If

        If sourceValue = CInt(Rhino.DocObjects.ObjectColorSource.ColorFromObject) Then
          Me._Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject
          ModelData.ReadChunk(reader, NameOf(Value.Color), Me._Color)
        Else
          If [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectColorSource), sourceValue) Then
            Me._Source = CType(sourceValue, Rhino.DocObjects.ObjectColorSource)
          Else
            Me._Source = Rhino.DocObjects.ObjectColorSource.ColorFromLayer
          End If
          Me._Color = Nothing
        End If

        Return True
      End Function
    End Structure

#Region "framework"
    ''' <summary>
    ''' Unwraps to the stored structure, which callers receive as a copy.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal data As ObjectDisplayColor) As Value

      Return data._Value
    End Operator
    ''' <summary>
    ''' Each conversion creates a new wrapper instance.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal data As Value) As ObjectDisplayColor

      Return New ObjectDisplayColor(data)
    End Operator
    ''' <summary>
    ''' Fills a supplied target through its own CastFrom, creating one first only when target is
    ''' Nothing, and returns that CastFrom result; non-object sources return False.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Colour)) Then
        If _Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Return False

        If target Is Nothing Then target = CType(CType(New Kernel.Types.GH_Colour(), Object), T)
        Return CType(CType(target, Object), Kernel.Types.GH_Colour).CastFrom(CType(_Value.Color, System.Drawing.Color))
      ElseIf GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Material)) Then
        If _Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Return False

        If target Is Nothing Then target = CType(CType(New Kernel.Types.GH_Material(), Object), T)
        Return CType(CType(target, Object), Kernel.Types.GH_Material).CastFrom(CType(_Value.Color, System.Drawing.Color))
      Else
        Return MyBase.CastTo(target)
      End If
    End Function
    ''' <summary>
    ''' Accepts a raw Value, a ModelColor, or anything Grasshopper can convert to a colour with both
    ''' conversion levels allowed; colours become object-source values, and anything else gives
    ''' Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(ByVal source As Object) As ObjectDisplayColor

      Dim c As System.Drawing.Color
      If TypeOf source Is ObjectDisplayColor.Value Then
        Return CType(CType(source, ObjectDisplayColor.Value), ObjectDisplayColor)
      ElseIf TypeOf source Is ModelColor Then
        ' The boxed colour unboxes to a nullable that has a value, so it becomes an object-source
        ' Value.
        Dim colorValue = CType(source, ModelColor?)
        Return If(colorValue.HasValue, New ObjectDisplayColor(CType(colorValue.Value, Value)), Nothing)
      ElseIf GH_Convert.ToColor(source, c, GH_Conversion.Both) Then
        Return New ObjectDisplayColor(CType(CType(c, ModelColor), Value))
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Hands the value to the base helper; Read reverses it through the structure's own reader.
    ''' </summary>
    Protected Friend Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

      Return ReadValue(reader, _Value)
    End Function

#End Region
  End Class

End Namespace
