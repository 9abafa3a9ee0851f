Imports System
Imports System.Runtime.InteropServices
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Render


Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Rhino object display attributes.
  ''' </summary>
  <Kernel.Types.TypeName("Display Attributes")>
  <Kernel.Types.TypeDescription("Rhino object display attributes")>
  Public NotInheritable Class ObjectDisplay : Inherits ModelValue
    ' NOTE: These instances are used as tokens during value unpacking, so we have to make sure that each one represents a unique set
    ' of attributes, and there's no way to create duplicate (by-equality) values via any API.
    Shared ReadOnly _ByLayer As ObjectDisplay = New ObjectDisplay(New Attributes() With {.Mode = ModelDisplayMode.ByView, .Color = ObjectDisplayColor.Value.ByLayer, .WireDensity = 1})
    ''' <summary>
    ''' The three tokens differ only in Color. All of them use by-view mode and a wire density of 1,
    ''' so any other mode or density can never compare equal to a token.
    ''' </summary>
    Shared ReadOnly _ByParent As ObjectDisplay = New ObjectDisplay(New Attributes() With {.Mode = ModelDisplayMode.ByView, .Color = ObjectDisplayColor.Value.ByParent, .WireDensity = 1})
    Shared ReadOnly _ByMaterial As ObjectDisplay = New ObjectDisplay(New Attributes() With {.Mode = ModelDisplayMode.ByView, .Color = ObjectDisplayColor.Value.ByMaterial, .WireDensity = 1})

#Region "Equality and Hashing"
    ''' <inheritdoc/>
    Public Overrides Function GetHashCode() As Integer
      ' The hash comes from the attributes so that it agrees with Equals below. Two instances with
      ' equal attributes hash alike.
      Return _Attributes.GetHashCode()
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim value As ObjectDisplay = TryCast(other, ObjectDisplay)
      If value Is Nothing Then Return False
      Return value._Attributes.Equals(_Attributes)
    End Function

#End Region

    ''' <summary>
    ''' Convert this value to its constituent elements.
    ''' </summary>
    ''' <returns>A collection of display settings. This collection may be grown in the future.</returns>
    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function

    ''' <summary>
    ''' Make this value data frozen, i.e. all elements will be constant.
    ''' </summary>
    ''' <returns>A non-variable display data.</returns>
    Protected Friend Function AsFrozen() As ObjectDisplay
      Return Me
    End Function

    ''' <summary>
    ''' Construct a new, empty display setup.
    ''' </summary>
    ''' <remarks>
    ''' An empty display setup represents <em>no changes at all</em>.
    ''' </remarks>
    Public Sub New()
      'Nothing
    End Sub

    ''' <summary>
    ''' Construct a new display data collection from its constituent elements.
    ''' </summary>
    ''' <param name="attributes">Attributes to store.</param>
    Public Sub New(attributes As Attributes)
      ' Attributes is a structure, so this stores a copy. Later changes to the caller's variable
      ' do not reach this instance.
      _Attributes = attributes
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Attributes
    End Function

    ''' <summary>
    ''' Get a multi-line descriptive string representing the data in this instance.
    ''' </summary>
    ''' <returns></returns>
    Public Function ToDetails() As String
      Dim items = New List(Of String)
      If Color.HasValue Then
        items.Add($"Display Colour = {Color}")
      End If
      If Mode IsNot Nothing Then
        items.Add($"Display Mode = {Mode.DisplayName}")
      End If
      If WireDensity.HasValue Then
        items.Add($"Wire Density = {GH_Format.FormatInteger(WireDensity.Value)}")
      End If

      ' Each line is indented by two spaces. With no colour, mode or density set, the result is an
      ' empty string.
      Return String.Join(Environment.NewLine, items.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
    End Function

    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName() As String
      Get
        ' Equals(Me, ByLayer) is the shared Object.Equals, which calls the overridden Equals. The
        ' name therefore follows attribute equality, not reference identity, and a separately
        ' built instance with by-layer attributes is still named "By Layer".
        If Equals(Me, ByLayer) Then Return "By Layer"
        If Equals(Me, ByParent) Then Return "By Parent"
        If Equals(Me, ByMaterial) Then Return "By Material"

        Return "Custom"
      End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Mode As ModelDisplayMode
      Get
        Return _Attributes.Mode
      End Get
    End Property

    Public ReadOnly Property Color As ObjectDisplayColor.Value?
      Get
        Return _Attributes.Color
      End Get
    End Property

    Public ReadOnly Property WireDensity As Integer?
      Get
        Return _Attributes.WireDensity
      End Get
    End Property

    Friend Shared ReadOnly Property ByLayer As ObjectDisplay
      Get
        Return _ByLayer
      End Get
    End Property

    Friend Shared ReadOnly Property ByParent As ObjectDisplay
      Get
        Return _ByParent
      End Get
    End Property

    Friend Shared ReadOnly Property ByMaterial As ObjectDisplay
      Get
        Return _ByMaterial
      End Get
    End Property

    ''' <summary>
    ''' Construct an instance of this type.
    ''' </summary>
    ''' <param name="attributes"></param>
    Public Shared Widening Operator CType(attributes As Attributes) As ObjectDisplay
      'Note that returning the ByLayer etc tokens allows us to preserve this type's behaviour as
      'a value unpacker, and by extension all its instances as variable wrappers
      If attributes.Equals(ByLayer._Attributes) Then Return ByLayer
      If attributes.Equals(ByParent._Attributes) Then Return ByParent
      If attributes.Equals(ByMaterial._Attributes) Then Return ByMaterial

      ' Custom attributes get a fresh instance each time. Two such instances compare equal but are
      ' not the same reference.
      Return New ObjectDisplay(attributes)
    End Operator

#Region "Casting"
    ''' <inheritdoc/>
    ''' <remarks>
    ''' The casts provided by this type include:
    ''' <list type="bullet">
    '''   <item><see cref="ObjectDisplayColor"/></item>
    '''   <item><see cref="Kernel.Types.GH_Colour"/></item>
    '''   <item><see cref="Kernel.Types.GH_Material"/></item>
    '''   <item><see cref="ModelRenderMaterial"/></item>
    '''   <item><see cref="ModelDisplayMode"/></item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The first branch whose T can hold the tested type decides the result. A False returned
      ' inside a branch does not fall through to the later branches.
      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Colour)) Then
        ' Only a by-object source carries a concrete colour. By-layer, by-parent and by-material
        ' cannot become a GH_Colour.
        If Not Color.HasValue OrElse Color.Value.Source <> ObjectColorSource.ColorFromObject Then Return False
        target = DirectCast(DirectCast(New Kernel.Types.GH_Colour(CType(Color.Value.Color, Drawing.Color)), Object), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(ObjectDisplayColor)) Then
        If Not Color.HasValue Then Return False
        target = DirectCast(DirectCast(CType(Color.Value, ObjectDisplayColor), Object), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Material)) Then
        If Not Color.HasValue OrElse Color.Value.Source <> ObjectColorSource.ColorFromObject Then Return False
        Dim material = New Kernel.Types.GH_Material(CType(Color.Value.Color, Drawing.Color))
        ' Zero shine and a black specular leave the material with only the object colour and no
        ' highlight.
        material.Value.Shine = 0.0
        material.Value.Specular = Drawing.Color.Black
        target = DirectCast(DirectCast(material, Object), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(ModelRenderMaterial)) Then
        If Not Color.HasValue OrElse Color.Value.Source <> ObjectColorSource.ColorFromObject Then Return False
        target = DirectCast(DirectCast(CType(CType(Color.Value.Color, ColorRGBA), ModelRenderMaterial), Object), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(ModelDisplayMode)) Then
        ' This returns False when Mode is Nothing, like the other branches with unset values.
        If Mode Is Nothing Then Return False
        target = CType(DirectCast(Mode, Object), T)
        Return True
      End If

      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Cast a value to this type.
    ''' </summary>
    ''' <param name="source">Value to cast.</param>
    ''' <returns>An instance of this type if successful; null if the cast failed.</returns>
    Public Shared Shadows Function Cast(source As Object) As ObjectDisplay
      If TypeOf source Is Attributes? Then
        ' Going through the widening operator returns the shared tokens for matching attributes,
        ' so a by-layer unpack yields ByLayer itself.
        Return CType(DirectCast(source, Attributes?).GetValueOrDefault(), ObjectDisplay)
      End If

      If GetType(Kernel.Types.GH_Colour).IsAssignableFrom(source.GetType()) Then
        ' Only the colour is set. Mode and WireDensity stay unset, so the result is never one of
        ' the tokens and displays as "Custom".
        Return CType(New Attributes() With {.Color = CType(CType(DirectCast(source, Kernel.Types.GH_Colour).Value, ModelColor), ObjectDisplayColor.Value)}, ObjectDisplay)
      End If
      If GetType(ObjectDisplayColor).IsAssignableFrom(source.GetType()) Then
        Return CType(New Attributes() With {.Color = CType(DirectCast(source, ObjectDisplayColor), ObjectDisplayColor.Value)}, ObjectDisplay)
      End If
      If GetType(ModelDisplayMode).IsAssignableFrom(source.GetType()) Then
        ' Only the mode is set, and colour and wire density stay unset.
        Return CType(New Attributes() With {.Mode = DirectCast(source, ModelDisplayMode)}, ObjectDisplay)
      End If

      Return Nothing
    End Function
#End Region

    Friend Shared Function ExtractFrom(attributes As ObjectAttributes) As ObjectDisplay
      'This is used in source data extraction, so we can use cheap equality checks
      Dim mode = attributes.GetDisplayModeOverride(Guid.Empty)
      Dim source = attributes.ColorSource
      Dim wireDensity = attributes.WireDensity
      ' Only the default mode and a wire density of 1 can map to a shared token. By-object colours
      ' and any other combination get a new instance built from all three settings.
      If mode = Guid.Empty AndAlso wireDensity = 1 Then
        Select Case source
          Case ObjectColorSource.ColorFromLayer : Return ByLayer
          Case ObjectColorSource.ColorFromParent : Return ByParent
          Case ObjectColorSource.ColorFromMaterial : Return ByMaterial
        End Select

      End If

      ' The object colour is stored even for non-object sources. Value hides it from Color, Equals
      ' and GetHashCode, so it does not stop equal attributes from matching.
      Return CType(New Attributes() With {
                   .Mode = mode,
                   .Color = New ObjectDisplayColor.Value(source, CType(attributes.ObjectColor, ModelColor)),
                   .WireDensity = wireDensity
                   }, ObjectDisplay)
    End Function

    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return WriteValue(writer, _Attributes)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ReadValue(reader, _Attributes)
    End Function

    Private _Attributes As Attributes

    ''' <summary>
    ''' Rhino object display attributes.
    ''' </summary>
    Public Structure Attributes : Implements GH_IO.GH_ISerializable

#Region "Equality and Hashing"
      ''' <inheritdoc/>
      Public Overrides Function GetHashCode() As Integer
        ' Unset members box to Nothing and hash as 0. Equal attribute sets always give equal
        ' hashes.
        Dim comparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return comparer.GetHashCode(Mode) Xor
               comparer.GetHashCode(Color) Xor
               comparer.GetHashCode(WireDensity)
      End Function

      ''' <inheritdoc/>
      Public Overrides Function Equals(other As Object) As Boolean
        If Not TypeOf other Is Attributes Then Return False
        Return Equals(DirectCast(other, Attributes))
      End Function

      ''' <summary>
      ''' Check for equality with another instance.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim comparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        ' All three members must match. An unset member never equals a set one.
        Return comparer.Equals(Mode, other.Mode) AndAlso
               comparer.Equals(Color, other.Color) AndAlso
               comparer.Equals(WireDensity, other.WireDensity)
      End Function

#End Region

      ''' <summary>
      ''' Display mode.
      ''' </summary>
      Public Property Mode As ModelDisplayMode

      ''' <summary>
      ''' Display colour.
      ''' </summary>
      Public Property Color As ObjectDisplayColor.Value?

      ''' <summary>
      ''' Wire density.
      ''' </summary>
      Public Property WireDensity As Integer?

      Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ' The keys written here must stay identical to those read below. Color goes in its own
        ' chunk because Value serializes itself.
        ModelData.Write(writer, "Mode", Mode)
        ModelData.WriteChunk(writer, "Color", Color)
        ModelData.Write(writer, "WireDensity", WireDensity)
        Return True
      End Function

      Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ModelData.Read(reader, "Mode", Mode)
        ModelData.ReadChunk(reader, "Color", Color)
        ModelData.Read(reader, "WireDensity", WireDensity)
        Return True
      End Function
    End Structure

  End Class

End Namespace
