' Holds one texture slot of a Rhino render material as a Grasshopper value: an optional number or
' colour, an optional texture, an on flag and an amount, all kept in a serializable Attributes
' structure. The RenderContent constructor fills that structure from a named child slot and field,
' scaling displacement and subsurface radius from meters to model units. ApplyToChildSlot writes
' the set values back into a content's field and child slot. Cast and CastTo convert between the
' slot and plain numbers, colours, booleans and render textures. Members left Nothing mean "not
' set" throughout and are skipped when applied.
Imports System.Runtime.InteropServices
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Display
Imports Rhino.Render
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Render

  <TypeName("Texture Slot")>
  <TypeDescription("Texture slot used in material definitions")>
  Public NotInheritable Class ModelTextureSlot : Inherits ModelValue

    ''' <summary>
    ''' Every member is nullable so that an unset value stays distinct from zero, false or black.
    ''' </summary>
    Public Structure Attributes : Implements GH_ISerializable

      Property Color As Color4f?
      Property Number As Double?

      Property Texture As ModelRenderTexture
      Property Enabled As Boolean?
      Property Amount As Double?

      ''' <summary>
      ''' Number wins over colour, and colour over texture; this text is also the DisplayName.
      ''' </summary>
      Public Overrides Function ToString() As String

        If Number IsNot Nothing Then
          Return GH_Format.FormatDouble(Number.Value)
        End If
        If Color IsNot Nothing Then
          Return GH_Format.FormatColour(Color.Value.AsSystemColor)
        End If
        If Texture IsNot Nothing Then
          Return Texture.ToString
        End If

        Return String.Empty

      End Function

      ''' <summary>
      ''' Hashes each member with the structural comparer and XORs them, covering the same five
      ''' members that Equals compares.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer

        Dim comparer As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return comparer.GetHashCode(Number) Xor
               comparer.GetHashCode(Color) Xor
               comparer.GetHashCode(Texture) Xor
               comparer.GetHashCode(Enabled) Xor
               comparer.GetHashCode(Amount)

      End Function

      Public Overrides Function Equals(ByVal other As Object) As Boolean

        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))

      End Function

      Public Overloads Function Equals(ByVal other As Attributes) As Boolean

        Dim comparer As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return comparer.Equals(Number, other.Number) AndAlso
               comparer.Equals(Color, other.Color) AndAlso
               comparer.Equals(Texture, other.Texture) AndAlso
               comparer.Equals(Enabled, other.Enabled) AndAlso
               comparer.Equals(Amount, other.Amount)

      End Function

      ''' <summary>
      ''' Each member goes under its own name, with the texture as a nested chunk; Read uses the
      ''' same names.
      ''' </summary>
      Private Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write

        ModelData.Write(writer, "Number", Number)
        ModelData.Write(writer, "Color", Color)
        ModelData.WriteChunk(writer, "Texture", Texture)
        ModelData.Write(writer, "Enabled", Enabled)
        ModelData.Write(writer, "Amount", Amount)

        Return True

      End Function

      Private Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read

        ModelData.Read(reader, "Number", Number)
        ModelData.Read(reader, "Color", Color)
        ModelData.ReadChunk(reader, "Texture", Texture)
        ModelData.Read(reader, "Enabled", Enabled)
        ModelData.Read(reader, "Amount", Amount)

        Return True

      End Function

    End Structure

    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function

    Public Sub New()
    End Sub

    Public Sub New(ByVal attributes As Attributes)
      _Attributes = attributes
    End Sub

    Public Sub New(ByVal renderContent As RenderContent, ByVal slotName As String)

      If renderContent Is Nothing Then Return

      ' A child that is not a RenderTexture leaves Texture as Nothing.
      _Attributes = New Attributes With {
        .Texture = CType(TryCast(renderContent.FindChild(slotName), RenderTexture), ModelRenderTexture),
        .Enabled = renderContent.ChildSlotOn(slotName),
        .Amount = ModelRenderContent.ChildSlotAmount(renderContent, slotName)
      }

      ' Factor from meters to the active document's units, falling back to millimeters; with
      ' millimeter units the factor is 1000, so an amount of 0.02 becomes 20.
      Dim rhinoModelScale = LengthUnit.Scale(LengthUnit.Meters, If(Instances.ActiveRhinoDoc?.ModelUnits, LengthUnit.Millimeters))

      If slotName = "pbr-displacement" OrElse
         slotName = "pbr-subsurface-scattering-radius" Then

        ' Nullable arithmetic keeps an unset amount as Nothing.
        _Attributes.Amount *= rhinoModelScale

      End If

      ' With no field of this name, or a field that is neither double nor Color4f, Number and
      ' Color stay Nothing.
      Dim field = renderContent.Fields.GetField(slotName)
      If field Is Nothing Then Return
      If TypeOf field Is Rhino.Render.Fields.DoubleField Then
        _Attributes.Number = field.GetValue(Of Double)()
        ' Only the subsurface radius number is scaled; a displacement number is kept as read.
        If slotName = "pbr-subsurface-scattering-radius" Then
          _Attributes.Number *= rhinoModelScale
        End If
      ElseIf TypeOf field Is Rhino.Render.Fields.Color4fField Then
        _Attributes.Color = field.GetValue(Of Color4f)()
      End If

    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return Me
    End Function

    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Attributes.ToString
      End Get
    End Property

    Public ReadOnly Property Number As Double?
      Get
        Return _Attributes.Number
      End Get
    End Property
    Public ReadOnly Property Color As Color4f?
      Get
        Return _Attributes.Color
      End Get
    End Property

    Public ReadOnly Property Texture As ModelRenderTexture
      Get
        Return _Attributes.Texture
      End Get
    End Property
    Public ReadOnly Property Enabled As Boolean?
      Get
        Return _Attributes.Enabled
      End Get
    End Property
    Public ReadOnly Property Amount As Double?
      Get
        Return _Attributes.Amount
      End Get
    End Property

    Public Shared Widening Operator CType(ByVal attributes As Attributes) As ModelTextureSlot
      Return New ModelTextureSlot(attributes)
    End Operator

    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

      ' Branch order matters for broad targets: Object is assignable from ModelRenderContent, so
      ' an Object target gets the texture or fails here without trying colour, number or boolean.
      If GetType(T).IsAssignableFrom(GetType(ModelRenderContent)) Then

        Dim value = Texture
        If value IsNot Nothing Then

          target = CType(CObj(value), T)
          Return True

        End If

        target = Nothing
        Return False

      End If

      If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then

        If Color IsNot Nothing Then

          target = CType(CObj(New GH_Colour(Color.Value.AsSystemColor)), T)
          Return True

        End If

        target = Nothing
        Return False

      End If

      If GetType(T).IsAssignableFrom(GetType(GH_Number)) Then

        If Number IsNot Nothing Then

          target = CType(CObj(New GH_Number(Number.Value)), T)
          Return True

        End If

        target = Nothing
        Return False

      End If

      If GetType(T).IsAssignableFrom(GetType(GH_Boolean)) Then

        If Enabled IsNot Nothing Then

          target = CType(CObj(New GH_Boolean(Enabled.Value)), T)
          Return True

        End If

        target = Nothing
        Return False

      End If

      ' Target types not handled above fall through to the base conversion.
      Return MyBase.CastTo(target)

    End Function

    ''' <summary>
    ''' Integers become numbers, and a bare texture becomes an enabled slot at amount 1; unsupported
    ''' sources give Nothing.
    ''' </summary>
    Public Shared Function Cast(ByVal source As Object) As ModelTextureSlot

      If TypeOf source Is Attributes Then

        Return CType(DirectCast(source, Attributes), ModelTextureSlot)

      End If

      If TypeOf source Is GH_Number Then

        Return CType(New Attributes With {
          .Number = DirectCast(source, GH_Number).Value
        }, ModelTextureSlot)

      End If

      If TypeOf source Is GH_Integer Then

        Return CType(New Attributes With {
          .Number = DirectCast(source, GH_Integer).Value
        }, ModelTextureSlot)

      End If

      If TypeOf source Is GH_Colour Then

        Return CType(New Attributes With {
          .Color = New Color4f(DirectCast(source, GH_Colour).Value)
        }, ModelTextureSlot)

      End If

      If TypeOf source Is GH_Boolean Then

        Return CType(New Attributes With {
          .Enabled = DirectCast(source, GH_Boolean).Value
        }, ModelTextureSlot)

      End If

      If TypeOf source Is ModelRenderTexture Then

        Return CType(New Attributes With {
          .Enabled = True,
          .Amount = 1,
          .Texture = DirectCast(source, ModelRenderTexture)
        }, ModelTextureSlot)

      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' A Number slot sets only a number. A Color slot prefers the colour, otherwise turns the
    ''' number into an opaque grey clamped to 0..1, so 1.7 gives (1, 1, 1, 1). Other slot types
    ''' leave the field untouched.
    ''' </summary>
    Friend Sub ApplyToChildSlot(ByVal content As RenderContent, ByVal slotName As String, Optional ByVal slotType As SlotType = SlotType.Color)
      If content Is Nothing Then Return

      Select Case slotType

        Case SlotType.Number

          If Number IsNot Nothing Then
            content.Fields.Set(slotName, Number.Value)
          End If

          Exit Select

        Case SlotType.Color

          If Color IsNot Nothing Then
            content.Fields.Set(slotName, New Color4f(Color.Value))
          ElseIf Number IsNot Nothing Then
            Dim n = CSng(RhinoMath.Clamp(Number.Value, 0.0, 1.0))
            content.Fields.Set(slotName, New Color4f(n, n, n, 1))
          End If

          Exit Select

      End Select

      If Texture IsNot Nothing Then
        ' A new render texture is built from the wrapped texture and set as the slot's child.
        content.SetChild(Texture.ToRenderTexture(Nothing), slotName)
      End If

      If Enabled IsNot Nothing Then
        Call content.SetChildSlotOn(slotName, Enabled.Value, RenderContent.ChangeContexts.Program)
      End If

      If Amount IsNot Nothing Then
        ' The amount is passed scaled by 100, so 0.5 is set as 50.
        Call content.SetChildSlotAmount(slotName, Amount.Value * 100, RenderContent.ChangeContexts.Program)
      End If

    End Sub

    ''' <summary>
    ''' Serializes the whole Attributes structure through WriteValue, and Read restores it the same
    ''' way.
    ''' </summary>
    Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      Return WriteValue(writer, _Attributes)
    End Function

    Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Attributes)
    End Function

    Private _Attributes As Attributes

  End Class

End Namespace
