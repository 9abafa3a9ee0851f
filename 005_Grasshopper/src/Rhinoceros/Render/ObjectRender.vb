' Holds the render settings of a Rhino object (material source, shadow casting and receiving,
' meshing parameters and texture mappings) as a read-only wrapper around the Attributes structure.
' ExtractFrom builds an instance from a document object's attributes. Cast lifts a single
' material, meshing or mapping value into a partial set. AsFrozen swaps a referenced material for
' a frozen copy. Each of them builds an Attributes value and passes it through the widening
' operator, which hands back the shared ByLayer, ByParent or ByDefault instance whenever the
' values match, so equality is by value throughout. The same structure is what scripts receive and
' what serialization reads and writes.
Imports System.Collections.Generic
Imports System.ComponentModel
#If Not RHINO_SDK Then
Imports GH_IO.Serialization
#End If
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Render

''' <summary>
''' Contains the render attributes for a Rhino object.
''' </summary>
<TypeName("Render Attributes")>
<TypeDescription("Rhino object render attributes")>
Public NotInheritable Class ObjectRender : Inherits ModelValue

  ''' <summary>
  ''' Scripts receive the Attributes structure itself rather than this wrapper; as a structure it
  ''' arrives as a boxed copy.
  ''' </summary>
  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Attributes
  End Function

  ''' <summary>
  ''' Builds one line per setting that is present, each indented by two spaces and joined by
  ''' newlines; texture mappings are never listed, and when nothing is set the result is an empty
  ''' string. For example, an instance built by Cast from a meshing parameter value alone yields the
  ''' single line "Meshing Parameters = ...".
  ''' </summary>
  Public Function ToDetails() As String
    Dim list As List(Of String) = New List(Of String)
    If Material.HasValue Then
      list.Add(String.Format("Material = {0}", Material))
    End If
    If MeshingParameters IsNot Nothing Then
      list.Add(String.Format("Meshing Parameters = {0}", MeshingParameters))
    End If
    If CastsShadows.HasValue Then
      list.Add(String.Format("Casts Shadows = {0}", CastsShadows))
    End If
    If ReceivesShadows.HasValue Then
      list.Add(String.Format("Receives Shadows = {0}", ReceivesShadows))
    End If
    Return String.Join(Environment.NewLine, list _
      .Where(Function(x) Not String.IsNullOrWhiteSpace(x)) _
      .Select(Function(x) "  " & x) _
    )
  End Function

  <Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      ' The comparison goes through the overridden Equals, so any instance whose attributes match
      ' a shared constant is named after it, not only the constant itself; values matching
      ' ByDefault fall through to Custom.
      If Object.Equals(Me, ByLayer) Then
        Return "By Layer"
      ElseIf Object.Equals(Me, ByParent) Then
        Return "By Parent"
      Else
        Return "Custom"
      End If
    End Get
  End Property

  ''' <summary>
  ''' These properties read straight from the wrapped structure; Nothing means the setting was never
  ''' given, as happens for instances that Cast builds from a single value.
  ''' </summary>
  Public ReadOnly Property Material As ObjectRenderMaterial.Value?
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

  Public ReadOnly Property TextureMappings As IReadOnlyList(Of ModelTextureMapping)
    Get
      Return _Attributes.TextureMappings
    End Get
  End Property

  <Browsable(False)>
  Public ReadOnly Property MeshingParameters As ModelMeshingParameters
    Get
      Return _Attributes.MeshingParameters
    End Get
  End Property

#Region "Attributes"
  ''' <summary>
  ''' A value-typed set of optional settings in which every member may be Nothing, meaning
  ''' unspecified. Because it is a structure, copying it and changing one member, as AsFrozen does,
  ''' leaves the original instance untouched.
  ''' </summary>
  Public Structure Attributes : Implements GH_IO.GH_ISerializable

    Public Property Material As ObjectRenderMaterial.Value?
      Get
        Return _Material
      End Get
      Set(value As ObjectRenderMaterial.Value?)
        _Material = value
      End Set
    End Property
    Private _Material As ObjectRenderMaterial.Value?

    Public Property CastsShadows As Boolean?
      Get
        Return _CastsShadows
      End Get
      Set(value As Boolean?)
        _CastsShadows = value
      End Set
    End Property
    Private _CastsShadows As Boolean?

    Public Property ReceivesShadows As Boolean?
      Get
        Return _ReceivesShadows
      End Get
      Set(value As Boolean?)
        _ReceivesShadows = value
      End Set
    End Property
    Private _ReceivesShadows As Boolean?

    Public Property MeshingParameters As ModelMeshingParameters
      Get
        Return _MeshingParameters
      End Get
      Set(value As ModelMeshingParameters)
        _MeshingParameters = value
      End Set
    End Property
    Private _MeshingParameters As ModelMeshingParameters

    Public Property TextureMappings As IReadOnlyList(Of ModelTextureMapping)
      Get
        Return _TextureMappings
      End Get
      Set(value As IReadOnlyList(Of ModelTextureMapping))
        _TextureMappings = value
      End Set
    End Property
    Private _TextureMappings As IReadOnlyList(Of ModelTextureMapping)

#If Not RHINO_SDK Then
    ''' <summary>
    ''' Material and meshing parameters are stored as nested chunks and the rest as plain entries;
    ''' Read must use the same key and the same chunk-or-value form for each member to restore it.
    ''' </summary>
    Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ModelData.WriteChunk(writer, "Material", _Material)
      ModelData.Write(writer, "CastsShadows", _CastsShadows)
      ModelData.Write(writer, "ReceivesShadows", _ReceivesShadows)
      ModelData.WriteChunk(writer, "MeshingParameters", _MeshingParameters)
      ModelData.Write(writer, "TextureMappings", _TextureMappings)
      Return True
    End Function
    Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ModelData.ReadChunk(reader, "Material", _Material)
      ModelData.Read(reader, "CastsShadows", _CastsShadows)
      ModelData.Read(reader, "ReceivesShadows", _ReceivesShadows)
      ModelData.ReadChunk(reader, "MeshingParameters", _MeshingParameters)
      ModelData.Read(reader, "TextureMappings", _TextureMappings)
      Return True
    End Function
#End If

    ''' <summary>
    ''' An XOR of per-member structural hashes, consistent with Equals below: arrays and
    ''' IStructuralEquatable members such as the material value hash by content, so two distinct
    ''' empty mapping arrays give the same hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Dim c As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
      Return c.GetHashCode(Material) Xor
        c.GetHashCode(MeshingParameters) Xor
        c.GetHashCode(CastsShadows) Xor
        c.GetHashCode(ReceivesShadows) Xor
        c.GetHashCode(TextureMappings)
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
    End Function
    ''' <summary>
    ''' Members are compared through the structural comparer, so mapping arrays are compared element
    ''' by element. An Attributes value built with a fresh empty array therefore still equals
    ''' ByLayer's, which is what lets the widening operator recognise the shared constants.
    ''' </summary>
    Public Overloads Function Equals(other As Attributes) As Boolean
      Dim c As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
      Return c.Equals(Material, other.Material) AndAlso
        c.Equals(MeshingParameters, other.MeshingParameters) AndAlso
        c.Equals(CastsShadows, other.CastsShadows) AndAlso
        c.Equals(ReceivesShadows, other.ReceivesShadows) AndAlso
        c.Equals(TextureMappings, other.TextureMappings)
    End Function
  End Structure

  Public Function ToAttributes() As Attributes
    Return _Attributes
  End Function
  ''' <summary>
  ''' The only instance state; it is set by the constructor or by Read.
  ''' </summary>
  Private _Attributes As Attributes

#End Region

  ''' <summary>
  ''' When the render material is referenced data, returns an instance whose material is the frozen
  ''' copy from ModelRenderMaterial.AsFrozen; otherwise returns this instance unchanged. A Nothing
  ''' anywhere in the null-propagating chain counts as not referenced.
  ''' </summary>
  Protected Friend Function AsFrozen() As ObjectRender
    Dim result As ObjectRender = Me
    If Material?.Material?.IsReferencedData() Then
      Dim frozen As Attributes = _Attributes
      ' Wrapping the frozen material as a Value always gives an object source, which matches the
      ' original, since the Value constructors and Read keep a material only for object sources.
      frozen.Material = CType(CType(result.Material.Value.Material.AsFrozen(True), ModelRenderMaterial), ObjectRenderMaterial.Value)
      ' The widening operator may hand back a shared constant if the frozen values match one.
      result = frozen ' Implicit Operator
    End If
    Return result
  End Function

#Region "Constructors"
  Public Sub New()
  End Sub
  Public Sub New(attributes As Attributes)
    _Attributes = attributes
  End Sub
  Public Overrides Function GetHashCode() As Integer
    Return _Attributes.GetHashCode()
  End Function
  ''' <summary>
  ''' Returns False for Nothing or any other type; otherwise compares the wrapped structures member
  ''' by member.
  ''' </summary>
  Public Overrides Function Equals(other As Object) As Boolean
    Dim that As ObjectRender = TryCast(other, ObjectRender)
    If ((TypeOf (other) IsNot ObjectRender)) Then Return False
    Return that._Attributes.Equals(_Attributes)
  End Function
#End Region

#Region "Constants"
  ''' <summary>
  ''' Builds the three shared instances that the widening operator and DisplayName compare against.
  ''' They differ only in material: each casts and receives shadows, has unset meshing parameters
  ''' and holds an empty mapping array.
  ''' </summary>
  Shared Sub New()
    _ByLayer = New ObjectRender(New Attributes() With {
      .Material = ObjectRenderMaterial.Value.ByLayer,
      .CastsShadows = True,
      .ReceivesShadows = True,
      .MeshingParameters = ModelMeshingParameters.Unset,
      .TextureMappings = {}
    })
    _ByParent = New ObjectRender(New Attributes() With {
      .Material = ObjectRenderMaterial.Value.ByParent,
      .CastsShadows = True,
      .ReceivesShadows = True,
      .MeshingParameters = ModelMeshingParameters.Unset,
      .TextureMappings = {}
    })
    _ByDefault = New ObjectRender(New Attributes() With {
      .Material = ObjectRenderMaterial.Value.Default,
      .CastsShadows = True,
      .ReceivesShadows = True,
      .MeshingParameters = ModelMeshingParameters.Unset,
      .TextureMappings = {}
    })
  End Sub
  Friend Shared ReadOnly Property ByLayer As ObjectRender
    Get
      Return _ByLayer
    End Get
  End Property
  Private Shared ReadOnly _ByLayer As ObjectRender
  Friend Shared ReadOnly Property ByParent As ObjectRender
    Get
      Return _ByParent
    End Get
  End Property
  Private Shared ReadOnly _ByParent As ObjectRender
  Friend Shared ReadOnly Property ByDefault As ObjectRender
    Get
      Return _ByDefault
    End Get
  End Property
  Private Shared ReadOnly _ByDefault As ObjectRender

  ''' <summary>
  ''' Interns common values, checking in the order ByLayer, ByParent, ByDefault: an Attributes value
  ''' equal to one of them returns that shared instance, and anything else gets a new wrapper.
  ''' </summary>
  Public Shared Widening Operator CType(attributes As Attributes) As ObjectRender
    If attributes.Equals(ByLayer._Attributes) Then
      Return ByLayer
    ElseIf attributes.Equals(ByParent._Attributes) Then
      Return ByParent
    ElseIf attributes.Equals(ByDefault._Attributes) Then
      Return ByDefault
    Else
      Return New ObjectRender(attributes)
    End If
  End Operator
#End Region

#Region "System.Object"
  ''' <summary>
  ''' Each branch asks whether T can hold the given type, so order matters: a broad T such as Object
  ''' is caught by the first, colour, branch. The colour and Grasshopper material conversions
  ''' succeed only for object-sourced materials and are delegated to the render material's own
  ''' CastTo.
  ''' </summary>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
      If Not Material.HasValue OrElse Material.Value.Source <> Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject Then Return False
      Return Material.Value.Material.CastTo(target)
    ElseIf GetType(T).IsAssignableFrom(GetType(GH_Material)) Then
      If Not Material.HasValue OrElse Material.Value.Source <> Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject Then Return False
      Return Material.Value.Material.CastTo(target)
    ElseIf GetType(T).IsAssignableFrom(GetType(ModelRenderMaterial)) Then
      If Not Material.HasValue Then Return False
      target = DirectCast(CObj(Material?.Material), T)
      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(ObjectRenderMaterial)) Then
      If Not Material.HasValue Then Return False
      target = DirectCast(CObj(CType(Material.Value, ObjectRenderMaterial)), T)
      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(GH_MeshingParameters)) Then
      If MeshingParameters Is Nothing Then Return False
      ' Converts to Rhino meshing parameters, passing Nothing to ToMeshingParameters, then wraps
      ' them in a Grasshopper meshing-parameter goo.
      target = DirectCast(CObj(New GH_MeshingParameters(MeshingParameters.ToMeshingParameters(Nothing))), T)
      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(ModelMeshingParameters)) Then
      If MeshingParameters Is Nothing Then Return False
      target = DirectCast(CObj(MeshingParameters), T)
      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(ModelTextureMapping())) Then
      If TextureMappings Is Nothing Then Return False
      ' ToArray copies the stored list into a new array, so the caller never holds the wrapped
      ' list itself.
      target = DirectCast(CObj(TextureMappings.ToArray()), T)
      Return True
    Else
      Return MyBase.CastTo(target)
    End If
  End Function
#End Region

#Region "ModelValue"
  ''' <summary>
  ''' Lifts a single value into an instance. Apart from a full Attributes value, only the member the
  ''' source supplies is set and the rest stay Nothing; the returned Attributes becomes an instance
  ''' through the widening operator.
  ''' </summary>
  Public Shared Shadows Function Cast(source As Object) As ObjectRender
    If TypeOf source Is Attributes Then
      Return CType(source, Attributes)
    Else
      Dim renderMaterial As ModelRenderMaterial = ModelRenderMaterial.Cast(source)
      If renderMaterial IsNot Nothing Then
        ' The shadow flags follow opacity: both become True only when the display colour's alpha
        ' is above 0.5. An alpha of 0.3, or no display colour at all, gives False for both.
        Dim rgba As Rhino.Display.ColorRGBA? = renderMaterial.DisplayColor
        Return New Attributes() With {
          .Material = CType(renderMaterial, ObjectRenderMaterial.Value),
          .CastsShadows = If(rgba?.A > 0.5, True, False),
          .ReceivesShadows = If(rgba?.A > 0.5, True, False)
        }
      ElseIf TypeOf source Is ObjectRenderMaterial Then
        Return New Attributes() With {
          .Material = CType(CType(source, ObjectRenderMaterial), ObjectRenderMaterial.Value)
        }
      ElseIf TypeOf source Is GH_MeshingParameters Then
        Return New Attributes() With {
          .MeshingParameters = CType(CType(source, GH_MeshingParameters).Value, ModelMeshingParameters)
        }
      ElseIf TypeOf source Is ModelMeshingParameters Then
        Return New Attributes() With {
          .MeshingParameters = CType(source, ModelMeshingParameters)
        }
      ElseIf TypeOf source Is ModelTextureMapping Then
        Return New Attributes() With {
          .TextureMappings = {CType(source, ModelTextureMapping)}
        }
      Else
        Return Nothing
      End If
    End If
  End Function
#End Region

#Region "Create"
  ''' <summary>
  ''' Reads a document object's render attributes. The object is looked up by id to collect its
  ''' texture mappings, so a Nothing document passes Nothing to ModelTextureMapping.Update.
  ''' </summary>
  Friend Shared Function ExtractFrom(attributes As ObjectAttributes, document As Rhino.RhinoDoc) As ObjectRender
    Dim source As Rhino.DocObjects.ObjectMaterialSource = attributes.MaterialSource
    Dim shadowCasting As Boolean = attributes.CastsShadows
    Dim shadowReceiving As Boolean = attributes.ReceivesShadows
    Dim meshing As ModelMeshingParameters = ModelMeshingParameters.ExtractFrom(attributes)
    Dim mappings As ModelTextureMapping() = ModelTextureMapping.Update(document?.Objects.FindId(attributes.ObjectId))
    ' A shared constant is returned only in the plain case: an empty mapping array (a Nothing
    ' array does not qualify), both shadow flags on, no object material with an explicit index,
    ' and meshing parameters that are the very Unset instance. For example, a layer-sourced object
    ' with those settings yields ByLayer, and an object-sourced one with material index -1 yields
    ' ByDefault.
    If mappings?.Length = 0 AndAlso shadowCasting AndAlso shadowReceiving AndAlso
     Not (source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject AndAlso attributes.MaterialIndex <> -1) AndAlso
     Object.ReferenceEquals(meshing, ModelMeshingParameters.Unset) Then
      ' A source outside these three cases falls through to building a new value below.
      Select Case source
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer : Return ByLayer
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent : Return ByParent
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject : Return ByDefault
      End Select
    End If
    ' The material index is resolved against the document, but the Value constructor keeps that
    ' material only when the source is MaterialFromObject.
    Return New Attributes() With {
      .Material = New ObjectRenderMaterial.Value(attributes.MaterialSource, ModelRenderMaterial.FromIndex(document, attributes.MaterialIndex)),
      .CastsShadows = attributes.CastsShadows,
      .ReceivesShadows = attributes.ReceivesShadows,
      .MeshingParameters = meshing,
      .TextureMappings = mappings
    }
  End Function
#End Region

#Region "IO_SDK"
#If Not RHINO_SDK Then
  ''' <summary>
  ''' Serialization goes through the ModelValue helpers with the Attributes structure, whose own
  ''' Write and Read handle each member.
  ''' </summary>
  Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
    Return ModelValue.WriteValue(writer, _Attributes)
  End Function
  Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
    Return ModelValue.ReadValue(reader, _Attributes)
  End Function
#End If
#End Region

End Class

End Namespace
