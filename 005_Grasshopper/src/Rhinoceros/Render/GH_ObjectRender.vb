' Wraps the render-related parts of a Rhino object's attributes as Grasshopper values: where the
' material comes from and which material it is, whether the object casts and receives shadows, and
' its meshing parameters. GH_ObjectRender holds an Attributes structure whose fields are all
' optional and exposes them read-only. ExtractFrom builds it from a Rhino ObjectAttributes and
' returns shared preset instances for the common cases, and DisplayName recognises those presets
' by identity. GH_ObjectRenderMaterial and its Value structure pair an ObjectMaterialSource with a
' GH_ModelRenderMaterial and fill the Material field of Attributes. Both classes cast to
' GH_ModelRenderMaterial and store their structure through the GH_IO reader and writer.
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Render

  <TypeName("Render Attributes")>
  <TypeDescription("Rhino object render attributes")>
  Public NotInheritable Class GH_ObjectRender : Inherits GH_ModelValue

    ''' <summary>
    ''' A <see cref="GH_ObjectRender"/> replica which can be used to share states between objects.
    ''' </summary>
    Public Structure Attributes : Implements GH_ISerializable

      ''' <summary>
      ''' Hashes the four fields with the structural comparer and combines them with XOR, so fields
      ''' that are Nothing add 0. XOR ignores order, so CastsShadows=True with ReceivesShadows=False
      ''' hashes like the reverse; Equals still tells them apart.
      ''' </summary>
      Public Overrides Function GetHashCode() As Int32
        Dim c = System.Collections.StructuralComparisons.StructuralEqualityComparer

        Return  _
          c.GetHashCode(_Material) Xor
          c.GetHashCode(_MeshingParameters) Xor
          c.GetHashCode(_CastsShadows) Xor
          c.GetHashCode(_ReceivesShadows)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' A boxed Attributes passes this test; any other type, including Nothing, is never equal.
        If TypeOf other IsNot Attributes Then Return False
        Return Equals(DirectCast(other, Attributes))
      End Function

      ''' <summary>
      ''' Compares field by field with the same comparer used by GetHashCode, so equal values hash
      ''' alike; two fields that are both Nothing count as equal.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim c = System.Collections.StructuralComparisons.StructuralEqualityComparer

        Return  _
          c.Equals(_Material, other._Material) AndAlso
          c.Equals(_MeshingParameters, other._MeshingParameters) AndAlso
          c.Equals(_CastsShadows, other._CastsShadows) AndAlso
          c.Equals(_ReceivesShadows, other._ReceivesShadows)
      End Function

      ''' <summary>
      ''' Nothing means the material is not specified, and ToDetails leaves it out; a value carries
      ''' both the source and the material.
      ''' </summary>
      Private _Material As GH_ObjectRenderMaterial.Value?
      Public Property Material As GH_ObjectRenderMaterial.Value?
        Get
          Return _Material
        End Get
        Set(value As GH_ObjectRenderMaterial.Value?)
          _Material = value
        End Set
      End Property

      ''' <summary>
      ''' Tri-state: True, False, or Nothing when not specified.
      ''' </summary>
      Private _CastsShadows As Boolean?
      Public Property CastsShadows As Boolean?
        Get
          Return _CastsShadows
        End Get
        Set(value As Boolean?)
          _CastsShadows = value
        End Set
      End Property

      Private _ReceivesShadows As Boolean?
      Public Property ReceivesShadows As Boolean?
        Get
          Return _ReceivesShadows
        End Get
        Set(value As Boolean?)
          _ReceivesShadows = value
        End Set
      End Property

      ''' <summary>
      ''' Reference type, so copies of this structure share the same meshing parameters object; the
      ''' presets use GH_ModelMeshingParameters.Unset.
      ''' </summary>
      Private _MeshingParameters As GH_ModelMeshingParameters
      Public Property MeshingParameters As GH_ModelMeshingParameters
        Get
          Return _MeshingParameters
        End Get
        Set(value As GH_ModelMeshingParameters)
          _MeshingParameters = value
        End Set
      End Property

#Region "IO"

      ''' <summary>
      ''' Each field goes under a fixed key, and Read must use the same keys in the same way for
      ''' values to round-trip.
      ''' </summary>
      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        GH_ModelData.WriteValue(writer, "Material", _Material)
        GH_ModelData.Write(writer, "CastsShadows", _CastsShadows)
        GH_ModelData.Write(writer, "ReceivesShadows", _ReceivesShadows)
        GH_ModelData.Write(writer, "MeshingParameters", _MeshingParameters)
        Return True
      End Function

      ''' <summary>
      ''' Reads the keys written by Write back into the fields.
      ''' </summary>
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        GH_ModelData.ReadValue(reader, "Material", _Material)
        GH_ModelData.Read(reader, "CastsShadows", _CastsShadows)
        GH_ModelData.Read(reader, "ReceivesShadows", _ReceivesShadows)
        GH_ModelData.Read(reader, "MeshingParameters", _MeshingParameters)
        Return True
      End Function

#End Region

    End Structure

    ''' <summary>
    ''' Returns a copy of the structure, so changing it does not touch this instance; the meshing
    ''' parameters object is still shared.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function

    Public Sub New()
    End Sub

    Public Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub

    ''' <summary>
    ''' A new GH_ObjectRender made with the parameterless constructor has every field Nothing.
    ''' </summary>
    Private _Attributes As Attributes

    ' Object is mutable
    Protected Friend Overrides Function ScriptVariable() As Object
      ' Boxing copies the structure, so a script that changes the returned value leaves this
      ' instance unchanged.
      Return _Attributes
    End Function

    ''' <summary>
    ''' Builds one line per field that is set, each indented by two spaces and joined by newlines.
    ''' With Material ByLayer and CastsShadows True it gives "  Material = By Layer" and "  Casts
    ''' Shadows = True" on two lines; with nothing set it returns an empty string.
    ''' </summary>
    Public Function ToDetails() As String
      Dim lines As New List(Of String)
      If Material IsNot Nothing Then lines.Add($"Material = {Material}")
      If MeshingParameters IsNot Nothing Then lines.Add($"Meshing Parameters = {MeshingParameters}")
      If CastsShadows IsNot Nothing Then lines.Add($"Casts Shadows = {CastsShadows}")
      If ReceivesShadows IsNot Nothing Then lines.Add($"Receives Shadows = {ReceivesShadows}")

      Return String.Join(Environment.NewLine, lines.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " + x))
    End Function

    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        ' Checks identity, not value: a separate instance with the same attributes as a preset
        ' shows "Custom", and so does RenderByDefault.
        If ReferenceEquals(Me, RenderByLayer) Then
          Return "By Layer"
        End If

        If ReferenceEquals(Me, RenderByParent) Then
          Return "By Parent"
        End If

        Return "Custom"
      End Get
    End Property

    Public ReadOnly Property Material As GH_ObjectRenderMaterial.Value?
      Get
        Return _Attributes.Material
      End Get
    End Property

    Public ReadOnly Property CastsShadows As Boolean?
      Get
        Return _Attributes.CastsShadows
      End Get
    End Property

    Public ReadOnly Property ReceivesShadows As Boolean?
      Get
        Return _Attributes.ReceivesShadows
      End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property MeshingParameters As GH_ModelMeshingParameters
      Get
        Return _Attributes.MeshingParameters
      End Get
    End Property

    ''' <summary>
    ''' Shared presets that ExtractFrom hands out, so that DisplayName can recognise them by
    ''' reference.
    ''' </summary>
    Shared ReadOnly _RenderByLayer As New GH_ObjectRender(New Attributes With {
      .Material = GH_ObjectRenderMaterial.Value.ByLayer,
      .CastsShadows = True,
      .ReceivesShadows = True,
      .MeshingParameters = GH_ModelMeshingParameters.Unset
    })

    Friend Shared ReadOnly Property RenderByLayer As GH_ObjectRender
      Get
        Return _RenderByLayer
      End Get
    End Property

    Shared ReadOnly _RenderByParent As New GH_ObjectRender(New Attributes With {
      .Material = GH_ObjectRenderMaterial.Value.ByParent,
      .CastsShadows = True,
      .ReceivesShadows = True,
      .MeshingParameters = GH_ModelMeshingParameters.Unset
    })

    Friend Shared ReadOnly Property RenderByParent As GH_ObjectRender
      Get
        Return _RenderByParent
      End Get
    End Property


    Shared ReadOnly _RenderByDefault As New GH_ObjectRender(New Attributes With {
      .Material = GH_ObjectRenderMaterial.Value.Default,
      .CastsShadows = True,
      .ReceivesShadows = True,
      .MeshingParameters = GH_ModelMeshingParameters.Unset
    })

    Friend Shared ReadOnly Property RenderByDefault As GH_ObjectRender
      Get
        Return _RenderByDefault
      End Get
    End Property

    ''' <summary>
    ''' Lets an Attributes value be returned wherever a GH_ObjectRender is expected; PreferredCast
    ''' and ExtractFrom rely on this.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ObjectRender
      Return New GH_ObjectRender(attributes)
    End Operator

    ''' <summary>
    ''' Any T that can hold a GH_ModelRenderMaterial, Object included, takes this branch. It returns
    ''' True even when the material is Nothing, which happens when Material is unset or its source
    ''' is layer or parent.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_ModelRenderMaterial)) Then
        target = CType(CObj(Material?.Material), T)
        Return True
      End If

      Return MyBase.CastTo(target)

    End Function

    ''' <summary>
    ''' A boxed Attributes is wrapped directly. Otherwise the source is tried as a
    ''' GH_ModelRenderMaterial, directly or through its own PreferredCast.
    ''' </summary>
    Public Overloads Shared Function PreferredCast(source As Object) As GH_ObjectRender

      If TypeOf source Is Attributes? Then
        Return CType(source, Attributes?)
      End If

      Dim rm = If(TryCast(source, GH_ModelRenderMaterial), GH_ModelRenderMaterial.PreferredCast(source))
      If rm IsNot Nothing Then
        Dim dc = rm.DisplayColor
        ' The material widens to a Value with source MaterialFromObject. Both shadow flags are
        ' True only when a display colour exists and its alpha is above 0.5; with no colour both
        ' are False.
        Return New Attributes With {
          .Material = rm,
          .CastsShadows = If(dc.HasValue, dc.Value.A > 0.5, False),
          .ReceivesShadows = If(dc.HasValue, dc.Value.A > 0.5, False)
        }
      End If

      ' Sources that match neither case give Nothing.
      Return Nothing

    End Function

    ''' <summary>
    ''' Reads the material source, the shadow flags and the meshing parameters from the Rhino
    ''' attributes and turns them into render attributes.
    ''' </summary>
    Friend Overloads Shared Function ExtractFrom(attributes As Rhino.DocObjects.ObjectAttributes, document As Rhino.RhinoDoc) As GH_ObjectRender

      Dim ms = attributes.MaterialSource
      Dim cs = attributes.CastsShadows
      Dim rs = attributes.ReceivesShadows
      Dim mp = GH_ModelMeshingParameters.ExtractFrom(attributes)

      ' Returns a shared preset only when both shadow flags are on, meshing is exactly the Unset
      ' instance, and the object has no explicit material of its own. For example,
      ' MaterialFromObject with MaterialIndex -1 gives RenderByDefault, while index 3 falls
      ' through to a new instance.
      If cs AndAlso rs AndAlso Not (ms = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject AndAlso attributes.MaterialIndex <> -1) AndAlso ReferenceEquals(mp, GH_ModelMeshingParameters.Unset) Then
        Select Case ms
          Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer : Return RenderByLayer
          Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent : Return RenderByParent
          Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject : Return RenderByDefault
        End Select
      End If

      ' General case, also reached by source values the Select does not list: all fields are
      ' copied, and the material is looked up by index in the document.
      Return New Attributes() With
      {
        .Material = New GH_ObjectRenderMaterial.Value(attributes.MaterialSource, GH_ModelRenderMaterial.FromIndex(document, attributes.MaterialIndex)),
        .CastsShadows = attributes.CastsShadows,
        .ReceivesShadows = attributes.ReceivesShadows,
        .MeshingParameters = mp
      }

    End Function

    ''' <summary>
    ''' The whole attribute set is stored as one value through the base class helper.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(writer, _Attributes)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Attributes)
    End Function

  End Class

  ''' <summary>
  ''' Grasshopper value holding a single Value: where an object's material comes from, and which
  ''' material when it comes from the object.
  ''' </summary>
  <TypeName("Object Material")>
  <TypeDescription("Rhino object material")>
  Public NotInheritable Class GH_ObjectRenderMaterial : Inherits GH_ModelValue

    Public Structure Value : Implements GH_ISerializable : Implements IComparable

      ''' <summary>
      ''' Built through the widening operator from ObjectMaterialSource, so its material is Nothing.
      ''' </summary>
      Shared ReadOnly _ByLayer As Value = ObjectMaterialSource.MaterialFromLayer

      Public Shared ReadOnly Property ByLayer As Value
        Get
          Return _ByLayer
        End Get
      End Property

      Shared ReadOnly _ByParent As Value = ObjectMaterialSource.MaterialFromParent

      Public Shared ReadOnly Property ByParent As Value
        Get
          Return _ByParent
        End Get
      End Property

      ''' <summary>
      ''' Widens from a GH_ModelRenderMaterial, so its source is MaterialFromObject and it carries
      ''' the default material.
      ''' </summary>
      Shared ReadOnly _Default As Value = GH_ModelRenderMaterial.Default

      Public Shared ReadOnly Property [Default] As Value
        Get
          Return _Default
        End Get
      End Property

      Public Overrides Function ToString() As String
        ' Object-sourced values show the material's display name, or an empty string when there is
        ' none. Any other source value falls through and returns Nothing.
        Select Case Source
          Case ObjectMaterialSource.MaterialFromLayer : Return "By Layer"
          Case ObjectMaterialSource.MaterialFromParent : Return "By Parent"
          Case ObjectMaterialSource.MaterialFromObject : Return If(_Material?.DisplayName, String.Empty)
        End Select

        Return Nothing
      End Function

#Region "Construction"

      Public Sub New(source As ObjectMaterialSource)
        ' An undefined source returns early and leaves the structure at its zero value instead of
        ' throwing.
        If Not [Enum].IsDefined(GetType(ObjectMaterialSource), source) Then Return
        _Source = source
        If source = ObjectMaterialSource.MaterialFromObject Then _Material = Nothing
      End Sub

      Public Sub New(value As GH_ModelRenderMaterial)
        _Source = ObjectMaterialSource.MaterialFromObject
        _Material = value
      End Sub

      ''' <summary>
      ''' Unlike Read, this keeps the given material even when the source is layer or parent.
      ''' </summary>
      Public Sub New(source As ObjectMaterialSource, value As GH_ModelRenderMaterial)
        If Not [Enum].IsDefined(GetType(ObjectMaterialSource), source) Then Return
        _Source = source
        _Material = value
      End Sub

      ''' <summary>
      ''' Lets a Value be unpacked into its source and material.
      ''' </summary>
      Public Sub Deconstruct(ByRef source As ObjectMaterialSource, ByRef value As GH_ModelRenderMaterial)
        source = Me.Source
        value = Me.Material
      End Sub

#End Region

#Region "Properties"

      Private _Source As ObjectMaterialSource
      Public ReadOnly Property Source As ObjectMaterialSource
        Get
          Return _Source
        End Get
      End Property

      Private _Material As GH_ModelRenderMaterial
      Public ReadOnly Property Material As GH_ModelRenderMaterial
        Get
          Return _Material
        End Get
      End Property

#End Region

#Region "Operators"

      Public Shared Widening Operator CType(source As ObjectMaterialSource) As Value
        Return New Value(source)
      End Operator

      Public Shared Widening Operator CType(value As Value) As ObjectMaterialSource
        Return value.Source
      End Operator

      Public Shared Widening Operator CType(color As GH_ModelRenderMaterial) As Value
        Return New Value(color)
      End Operator

      Public Shared Widening Operator CType(value As Value) As GH_ModelRenderMaterial
        Return value.Material
      End Operator

#End Region

#Region "Actions"

      Public Overrides Function GetHashCode() As Int32
        ' Equal values share a source and equal materials, so hashing the material alone, or the
        ' source when there is no material, stays consistent with Equals.
        If Material IsNot Nothing Then
          Return Material.GetHashCode()
        Else
          Return Source.GetHashCode()
        End If
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        If TypeOf other IsNot Value Then Return False
        Return Equals(DirectCast(other, Value))
      End Function

      Public Overloads Function Equals(other As Value) As Boolean
        If Source <> other.Source Then Return False
        ' When this material is Nothing, the values are equal only if the other material is
        ' Nothing too.
        Return If(Material?.Equals(other.Material), other.Material Is Nothing)
      End Function

      Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Comparing with anything that is not a Value, including Nothing, throws.
        If TypeOf obj IsNot Value Then Throw New ArgumentException
        Return CompareTo(DirectCast(obj, Value))
      End Function

      Public Overloads Function CompareTo(other As Value) As Integer

        ' Orders by source weight first: ByLayer compared with Default gives 0 against
        ' Integer.MaxValue, so -1.
        Dim compareSource = SourceWeight(_Source).CompareTo(SourceWeight(other._Source))
        If compareSource <> 0 Then Return compareSource

        ' Ties go to Comparer.Default, which puts Nothing first and needs the materials to
        ' implement IComparable.
        Return System.Collections.Comparer.Default.Compare(Material, other.Material)

      End Function

      Private Shared Function SourceWeight(source As ObjectMaterialSource) As Integer
        Select Case source
          Case ObjectMaterialSource.MaterialFromLayer : Return 0
          Case ObjectMaterialSource.MaterialFromParent : Return 1
          ' MaterialFromObject and every other source share the highest weight, so the materials
          ' alone decide their order.
          Case Else : Return Integer.MaxValue
        End Select
      End Function

#End Region

#Region "IO"

      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        ' Source is left out for MaterialFromLayer; Read treats a missing key as 0.
        If _Source <> ObjectMaterialSource.MaterialFromLayer Then
          writer.SetInt32("Source", CInt(_Source))
        End If
        ' The material is stored only for object-sourced values, since the other sources drop it
        ' on Read.
        If _Source = ObjectMaterialSource.MaterialFromObject Then
          GH_ModelData.Write(writer, "Material", _Material)
        End If
        Return True
      End Function

      Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
        Dim source As Int32
        Dim value As GH_ModelRenderMaterial = Nothing

        If Not reader.TryGetInt32("Source", source) Then source = 0
        ' The material key is read whatever the source is, but it is kept only for
        ' MaterialFromObject.
        GH_ModelData.Read(reader, "Material", value)

        If source = ObjectMaterialSource.MaterialFromObject Then
          _Source = ObjectMaterialSource.MaterialFromObject
          _Material = value
        Else
          If [Enum].IsDefined(GetType(ObjectMaterialSource), source) Then
            _Source = CType(source, ObjectMaterialSource)
          Else
            _Source = ObjectMaterialSource.MaterialFromLayer
          End If
          _Material = Nothing
        End If

        Return True
      End Function

#End Region

    End Structure

#Region "Construction"

    Public Sub New()
    End Sub

    Public Sub New(value As Value)
      _Value = value
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The zero value of the structure is used when the parameterless constructor is called.
    ''' </summary>
    Private _Value As Value

    ' Object is immutable
    Protected Friend Overrides Function ScriptVariable() As Object
      ' Returns a boxed copy of the structure.
      Return _Value
    End Function

    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        ' Can be Nothing when the source is not a defined enum value.
        Return _Value.ToString()
      End Get
    End Property

    Public ReadOnly Property Source As ObjectMaterialSource
      Get
        Return _Value.Source
      End Get
    End Property

    Public ReadOnly Property Material As GH_ModelRenderMaterial
      Get
        Return _Value.Material
      End Get
    End Property

#End Region

#Region "Converters"

    ''' <summary>
    ''' Conversions in both directions let a Value and its Grasshopper wrapper be used
    ''' interchangeably.
    ''' </summary>
    Public Shared Widening Operator CType(data As GH_ObjectRenderMaterial) As Value
      Return data._Value
    End Operator

    Public Shared Widening Operator CType(data As Value) As GH_ObjectRenderMaterial
      Return New GH_ObjectRenderMaterial(data)
    End Operator

    ''' <summary>
    ''' Returns True with a Nothing material for layer or parent sources.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_ModelRenderMaterial)) Then
        target = DirectCast(CObj(Material), T)
        Return True
      End If

      Return MyBase.CastTo(target)

    End Function

    Public Overloads Shared Function PreferredCast(source As Object) As GH_ObjectRenderMaterial
      ' A boxed Value is wrapped directly.
      If TypeOf source Is Value? Then Return CType(source, Value?)

      Dim om = TryCast(source, GH_ModelRenderMaterial)
      ' A plain material becomes an object-sourced value through the widening operator.
      If om IsNot Nothing Then Return New GH_ObjectRenderMaterial(om)

      Dim gh = TryCast(source, Kernel.Types.GH_Material)
      ' A Grasshopper material is first turned into a render material with MaterialBestGuess.
      If gh IsNot Nothing Then Return New GH_ObjectRenderMaterial(New GH_ModelRenderMaterial(gh.MaterialBestGuess()))

      Return Nothing
    End Function

#End Region

#Region "IO"

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The Value is stored as one nested item through the base class helper.
      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Value)
    End Function

#End Region

  End Class

End Namespace
