' Holds one texture slot of a render material. The slot has an optional number, colour, texture,
' enabled flag and amount, kept in a single Attributes structure. The RenderContent constructor
' fills the structure from a named child slot and field of the same name, and ApplyToChildSlot
' writes set values back to a RenderContent. Amount is held as a fraction: Rhino's child-slot
' amount is multiplied by 0.01 on reading and by 100 on writing. Cast turns Grasshopper numbers,
' integers, colours, booleans and textures into a slot, and CastTo extracts them again.
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Texture Slot")> <TypeDescription("Texture slot used in material definitions")>
  Public NotInheritable Class ModelTextureSlot
    Inherits ModelValue

#Region "structure"
    ''' <summary>
    ''' Every member is nullable or a reference, so "not set" is kept apart from zero or false, and
    ''' only set members are applied or converted.
    ''' </summary>
    Public Structure Attributes
      Implements GH_ISerializable
      Public Property Color As Color4f?
      Public Property Number As Double?
      Public Property Texture As ModelRenderTexture
      Public Property Enabled As Boolean?
      Public Property Amount As Double?

      Public Overrides Function ToString() As String
        ' Number comes first, then Color, then Texture, otherwise empty; DisplayName shows this
        ' text.
        If Number.HasValue Then Return GH_Format.FormatDouble(Number.Value)
        If Color.HasValue Then Return GH_Format.FormatColour(Color.Value.AsSystemColor())
        If Texture IsNot Nothing Then Return Texture.ToString()
        Return String.Empty
      End Function

      Public Overloads Overrides Function GetHashCode() As Integer
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        ' Each member is hashed with the structural comparer and the results are XOR-ed, matching
        ' the member-wise comparison in Equals.
        Return comparer.GetHashCode(Number) Xor comparer.GetHashCode(Color) Xor comparer.GetHashCode(Texture) Xor comparer.GetHashCode(Enabled) Xor comparer.GetHashCode(Amount)
      End Function

      Public Overloads Overrides Function Equals(other As Object) As Boolean
        ' Any object that is not Attributes is compared as a default Attributes value.
        Return Me.Equals(If(TypeOf other Is Attributes, DirectCast(other, Attributes), Nothing))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        Return comparer.Equals(Number, other.Number) AndAlso comparer.Equals(Color, other.Color) AndAlso comparer.Equals(Texture, other.Texture) AndAlso
               comparer.Equals(Enabled, other.Enabled) AndAlso comparer.Equals(Amount, other.Amount)
      End Function

      ''' <summary>
      ''' Members are written as named items or chunks, and Read reads the same names back in the
      ''' same order.
      ''' </summary>
      Private Function [Write](writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        ModelData.Write(writer, "Number", Number)
        ModelData.Write(writer, "Color", Color)
        ModelData.WriteChunk(writer, "Texture", Texture)
        ModelData.Write(writer, "Enabled", Enabled)
        ModelData.Write(writer, "Amount", Amount)
        Return True
      End Function

      Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        ModelData.Read(reader, "Number", Number)
        ModelData.Read(reader, "Color", Color)
        ModelData.ReadChunk(reader, "Texture", Texture)
        ModelData.Read(reader, "Enabled", Enabled)
        ModelData.Read(reader, "Amount", Amount)
        Return True
      End Function
    End Structure
#End Region

#Region "properties"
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
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub

    ''' <summary>
    ''' A null renderContent leaves every attribute unset.
    ''' </summary>
    Public Sub New(renderContent As RenderContent, slotName As String)
      If renderContent IsNot Nothing Then
        ' Attributes
        _Attributes = New Attributes With {
          .Texture = TryCast(renderContent.FindChild(slotName), RenderTexture),
          .Enabled = renderContent.ChildSlotOn(slotName)
        }

        ' Amount
        Dim scale As Double = 1.0
        ' For these two slots, the amount is also multiplied by the meters-to-model-units factor,
        ' and the factor stays 1 when there is no active document. A child-slot amount of 50 with
        ' factor 1 gives Amount 0.5.
        If slotName = "pbr-displacement" OrElse slotName = "pbr-subsurface-scattering-radius" Then
          ' We need to get the scale to adjust the amount
          If Instances.ActiveRhinoDoc IsNot Nothing Then
            scale = LengthUnit.Scale(LengthUnit.Meters, Instances.ActiveRhinoDoc.ModelUnits)
          End If
          _Attributes.Amount = renderContent.ChildSlotAmount(slotName) * scale * 0.01
        Else
          _Attributes.Amount = renderContent.ChildSlotAmount(slotName) * 0.01
        End If

        ' Field errors are swallowed, so Number and Color simply stay unset when the field cannot
        ' be read.
        Try
          Dim field = renderContent.Fields.GetField(slotName)
          If field IsNot Nothing Then
            If TypeOf field Is Fields.DoubleField Then
              Dim value = field.GetValue(Of Double)()
              ' Only the radius slot scales its number; the displacement slot scales its amount
              ' but keeps the raw field value.
              If slotName = "pbr-subsurface-scattering-radius" Then
                _Attributes.Number = value * scale
              Else
                _Attributes.Number = value
              End If
            ElseIf TypeOf field Is Fields.Color4fField Then
              Dim value = field.GetValue(Of Color4f)()
              _Attributes.Color = value
            End If
          End If
        Catch ex As Exception
        End Try
      End If
    End Sub
#End Region

#Region "methods"
    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function

    ''' <summary>
    ''' Scripts receive the slot object itself.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return Me
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Attributes.ToString()
      End Get
    End Property

    Public Overloads Shared Widening Operator CType(attributes As ModelTextureSlot.Attributes) As ModelTextureSlot
      Return New ModelTextureSlot(attributes)
    End Operator

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The branches are tried in order with IsAssignableFrom, so a request for Object, which can
      ' hold anything, is answered by the texture branch.
      If GetType(T).IsAssignableFrom(GetType(ModelRenderContent)) Then
        Dim texture = Me.Texture
        If texture IsNot Nothing Then
          target = DirectCast(CObj(texture), T)
          Return True
        Else
          target = Nothing
          Return False
        End If
      ElseIf GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
        ' When the member a branch needs is unset, the branch returns False with Nothing and does
        ' not fall back to the base cast.
        If Color IsNot Nothing Then
          target = DirectCast(CObj(New GH_Colour(Color.Value.AsSystemColor)), T)
          Return True
        Else
          target = Nothing
          Return False
        End If
      ElseIf GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
        If Number IsNot Nothing Then
          target = DirectCast(CObj(New GH_Number(Number.Value)), T)
          Return True
        Else
          target = Nothing
          Return False
        End If
      ElseIf GetType(T).IsAssignableFrom(GetType(GH_Boolean)) Then
        If Enabled IsNot Nothing Then
          target = DirectCast(CObj(New GH_Boolean(Enabled.Value)), T)
          Return True
        Else
          target = Nothing
          Return False
        End If
      End If

      ' Only target types matched by none of the branches reach the base conversion.
      Return MyBase.CastTo(target)
    End Function

    Public Shared Shadows Function Cast(source As Object) As ModelTextureSlot
      ' A boxed Attributes value also matches this nullable check, and a null value becomes a
      ' default Attributes. Unsupported sources return Nothing.
      If TypeOf source Is Attributes? Then
        Dim input = DirectCast(source, Attributes?)
        Return If(input, New Attributes)

      ElseIf TypeOf source Is GH_Number Then
        Return DirectCast(New Attributes With {.Number = DirectCast(source, GH_Number).Value}, Attributes)

      ElseIf TypeOf source Is GH_Integer Then
        ' Integers are stored as Number, so they convert back as GH_Number.
        Return DirectCast(New Attributes With {.Number = DirectCast(source, GH_Integer).Value}, Attributes)

      ElseIf TypeOf source Is GH_Colour Then
        Return DirectCast(New Attributes With {.Color = New Color4f(DirectCast(source, GH_Colour).Value)}, Attributes)

      ElseIf TypeOf source Is GH_Boolean Then
        Return DirectCast(New Attributes With {.Enabled = DirectCast(source, GH_Boolean).Value}, Attributes)

      ElseIf TypeOf source Is ModelRenderTexture Then
        ' A texture alone makes an enabled slot with full amount, 1.0, which is written back as
        ' 100.
        Return DirectCast(New Attributes With {.Enabled = True, .Amount = 1.0, .Texture = DirectCast(source, ModelRenderTexture)}, Attributes)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Number slots take only Number. Color slots take Color, or, when only Number is set, a gray
    ''' clamped to 0–1 with opaque alpha, so 1.4 gives gray 1.0.
    ''' </summary>
    Friend Sub ApplyToChildSlot(content As RenderContent, slotName As String, slotType As SlotType)
      If content IsNot Nothing Then
        Select Case slotType
          Case SlotType.Number
            If Number IsNot Nothing Then content.Fields.Set(slotName, Number.Value)

          Case SlotType.Color
            If Color IsNot Nothing Then
              content.Fields.Set(slotName, New Color4f(Color.Value))
            ElseIf Number IsNot Nothing Then
              ' For color slots, we used to set all values to a gray value before
              ' creating the slot settings UI
              Dim gray As Single = RhinoMath.Clamp(Number.Value, 0.0, 1.0)
              content.Fields.Set(slotName, New Color4f(gray, gray, gray, 1.0F))
            End If
        End Select

        ' Texture, enabled flag and amount are applied for every slot type, and only when set; an
        ' Amount of 0.5 becomes 50.
        If Texture IsNot Nothing Then content.SetChild(Texture.ToRenderTexture(Nothing), slotName)
        If Enabled IsNot Nothing Then content.SetChildSlotOn(slotName, Enabled.Value, RenderContent.ChangeContexts.Program)
        If Amount IsNot Nothing Then content.SetChildSlotAmount(slotName, Amount.Value * 100.0, RenderContent.ChangeContexts.Program)
      End If
    End Sub
#End Region

#Region "serialization"
    ''' <summary>
    ''' The whole structure is written as one value, and Read reads it back the same way.
    ''' </summary>
    Protected Friend Overrides Function [Write](writer As GH_IWriter) As Boolean
      Return WriteValue(writer, _Attributes)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Attributes)
    End Function
#End Region

#Region "data"
    ''' <summary>
    ''' Starts as a default structure, so a slot built with the parameterless constructor has every
    ''' member unset.
    ''' </summary>
    Private _Attributes As Attributes
#End Region
  End Class
End Namespace
