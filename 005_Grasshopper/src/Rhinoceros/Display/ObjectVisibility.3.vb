' Wraps three optional visibility settings (hidden, locked and viewport) in an Attributes
' structure, and holds one such structure as a model value. Equality and hashing both go through
' that structure. ExtractFrom reads Rhino object attributes and, for the three plain model-space
' modes, returns shared instances instead of new ones. DisplayName relies on that reuse, because
' it recognises those instances by reference. The class casts to and from GH_Boolean values, where
' True means visible, and to and from page viewports, and it stores the whole structure as a
' single value when written or read.
#If RHINO_SDK Then

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display

Imports Rhino.DocObjects

Imports System.ComponentModel

#End If

Namespace Grasshopper.Rhinoceros.Display

#If RHINO_SDK Then

  <TypeName("Visibility Attributes"), TypeDescription("Rhino object visibility attributes")>
  Public NotInheritable Class ObjectVisibility : Inherits ModelValue

    ''' <summary>
    ''' A Nothing in Hidden or Locked means the setting is unspecified, not False, so {Hidden =
    ''' Nothing} and {Hidden = False} are different values.
    ''' </summary>
    Public Structure Attributes : Implements GH_IO.GH_ISerializable

      Public Overrides Function GetHashCode() As Integer
        ' Per-field hashes are combined with Xor, so values whose fields compare equal under
        ' Equals give equal hashes.
        Return StructuralComparisons.StructuralEqualityComparer.GetHashCode(_Hidden) Xor
          StructuralComparisons.StructuralEqualityComparer.GetHashCode(_Locked) Xor
          StructuralComparisons.StructuralEqualityComparer.GetHashCode(_Viewport)
      End Function
      Public Overloads Overrides Function Equals(other As Object) As Boolean
        ' A boxed Attributes is unboxed and compared field by field; any other type, or Nothing,
        ' gives False.
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        Return StructuralComparisons.StructuralEqualityComparer.Equals(_Hidden, other._Hidden) AndAlso
          StructuralComparisons.StructuralEqualityComparer.Equals(_Locked, other._Locked) AndAlso
          StructuralComparisons.StructuralEqualityComparer.Equals(_Viewport, other._Viewport)
      End Function

      Public Property Hidden As Boolean?
      Public Property Locked As Boolean?
      Public Property Viewport As ModelViewport


      ''' <summary>
      ''' Each field is stored under its own key, and Read looks up the same three keys. Renaming a
      ''' key here without renaming it in Read would break reading stored data.
      ''' </summary>
      Private Function IGH_ISerializable_Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ModelData.Write(writer, "Hidden", _Hidden)
        ModelData.Write(writer, "Locked", _Locked)
        ModelData.Write(writer, "Viewport", _Viewport)
        Return True
      End Function
      Private Function IGH_ISerializable_Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ModelData.Read(reader, "Hidden", _Hidden)
        ModelData.Read(reader, "Locked", _Locked)
        ModelData.Read(reader, "Viewport", _Viewport)
        Return True
      End Function

    End Structure

    ''' <summary>
    ''' ExtractFrom hands out these exact objects, so DisplayName can name them by reference. Each
    ''' one is made through the widening conversion from Attributes.
    ''' </summary>
    Private Shared ReadOnly _VisibilityNormal As ObjectVisibility =
      CType(New Attributes With {
            .Hidden = False,
            .Locked = False,
            .Viewport = ModelViewport.ModelSpace}, ObjectVisibility)
    Private Shared ReadOnly _VisibilityHidden As ObjectVisibility =
      CType(New Attributes With {
            .Hidden = True,
            .Locked = False,
            .Viewport = ModelViewport.ModelSpace}, ObjectVisibility)
    Private Shared ReadOnly _VisibilityLocked As ObjectVisibility =
      CType(New Attributes With {
            .Hidden = False,
            .Locked = True,
            .Viewport = ModelViewport.ModelSpace}, ObjectVisibility)

    ''' <summary>
    ''' With the parameterless constructor all three fields stay Nothing, meaning everything is
    ''' unspecified.
    ''' </summary>
    Private _Attributes As Attributes

    Public Overrides Function GetHashCode() As Integer
      Return _Attributes.GetHashCode
    End Function
    ''' <summary>
    ''' This is value equality. A separately built instance with Hidden = False, Locked = False and
    ''' the model-space viewport equals VisibilityNormal, yet its DisplayName is the viewport's name
    ''' and not "Normal".
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim value = TryCast(other, ObjectVisibility)
      Return (value IsNot Nothing AndAlso value._Attributes.Equals(_Attributes))
    End Function
    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function
    ''' <summary>
    ''' When the viewport is referenced data, a copy of the structure gets a frozen viewport, and
    ''' the widening conversion wraps that copy in a new ObjectVisibility; this instance is left
    ''' unchanged. In every other case the instance itself is returned.
    ''' </summary>
    Protected Friend Function AsFrozen() As ObjectVisibility
      If Viewport IsNot Nothing AndAlso GH_ReferencedData.IsReferencedData(Viewport) Then
        Dim frozen = _Attributes
        frozen.Viewport = DirectCast(Viewport.AsFrozen(True), ModelViewport)
        Return frozen
      End If
      Return Me
    End Function

    Public Sub New()
    End Sub
    Public Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Attributes
    End Function
    ''' <summary>
    ''' Only specified flags appear, one per line, each indented by two spaces; the viewport is
    ''' never listed. For example, Hidden = True with Locked unspecified gives "  Hidden = True".
    ''' </summary>
    Public Function ToDetails() As String
      Dim details As New List(Of String)
      If Hidden.HasValue Then details.Add($"Hidden = {Hidden}")
      If Locked.HasValue Then details.Add($"Locked = {Locked}")
      Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        ' These reference checks match only the shared instances returned by ExtractFrom, not
        ' copies that are equal to them.
        If ReferenceEquals(Me, VisibilityNormal) Then Return "Normal"
        If ReferenceEquals(Me, VisibilityHidden) Then Return "Hidden"
        If ReferenceEquals(Me, VisibilityLocked) Then Return "Locked"
        If Viewport IsNot Nothing Then Return Viewport.DisplayName
        Return "Custom"
      End Get
    End Property
    Public ReadOnly Property Hidden As Boolean?
      Get
        Return _Attributes.Hidden
      End Get
    End Property
    Public ReadOnly Property Locked As Boolean?
      Get
        Return _Attributes.Locked
      End Get
    End Property
    Public ReadOnly Property Viewport As ModelViewport
      Get
        Return _Attributes.Viewport
      End Get
    End Property

    Private Shared ReadOnly Property VisibilityNormal As ObjectVisibility
      Get
        Return _VisibilityNormal
      End Get
    End Property
    Private Shared ReadOnly Property VisibilityHidden As ObjectVisibility
      Get
        Return _VisibilityHidden
      End Get
    End Property
    Private Shared ReadOnly Property VisibilityLocked As ObjectVisibility
      Get
        Return _VisibilityLocked
      End Get
    End Property

    Public Shared Widening Operator CType(attributes As Attributes) As ObjectVisibility
      Return New ObjectVisibility(attributes)
    End Operator

    ''' <summary>
    ''' The Boolean means visible, so Hidden = True gives False, and an unspecified Hidden counts as
    ''' not hidden and gives True. The viewport cast reports success even when the viewport is not a
    ''' page viewport, in which case target is Nothing.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Boolean)) Then
        target = CType(CObj(New GH_Boolean(Not Hidden.GetValueOrDefault)), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(ModelPageViewport)) Then
        target = CType(CObj(TryCast(Viewport, ModelPageViewport)), T)
        Return True
      End If
      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' A GH_Boolean True, meaning visible, becomes Hidden = False, with Locked and Viewport left
    ''' unspecified. A page viewport fills only Viewport. Each Attributes result is turned into
    ''' ObjectVisibility by the widening operator.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ObjectVisibility
      If TypeOf source Is Attributes? Then
        Dim nullable = CType(source, Attributes?)
        Return If(nullable IsNot Nothing, nullable.Value, New Attributes)
      End If
      If source Is Nothing Then Return Nothing
      If GetType(GH_Boolean).IsAssignableFrom(source.GetType) Then
        Return New Attributes With {
          .Hidden = New Boolean?(Not CType(source, GH_Boolean).Value)
        }
      End If
      If GetType(ModelPageViewport).IsAssignableFrom(source.GetType) Then
        Return New Attributes With {
          .Viewport = CType(source, ModelPageViewport)
        }
      End If
      Return Nothing
    End Function


    ''' <summary>
    ''' Instance definition objects give Nothing. A model-space object that uses the model-space
    ''' viewport and has mode Normal, Hidden or Locked gets the matching shared instance. Every
    ''' other case gets a new value with both flags set explicitly; for example, a hidden object on
    ''' a layout gives Hidden = True, Locked = False and the main viewport of the view found by
    ''' ViewportId. If no view has that id, the viewport is Nothing.
    ''' </summary>
    Friend Shared Function ExtractFrom(objectAttributes As ObjectAttributes, document As Rhino.RhinoDoc) As ObjectVisibility
      If objectAttributes.Mode = ObjectMode.InstanceDefinitionObject Then Return Nothing
      If objectAttributes.[Space] = ActiveSpace.ModelSpace AndAlso objectAttributes.ViewportId = ModelViewport.ModelSpace.Id Then
        If objectAttributes.Mode = ObjectMode.Normal Then Return VisibilityNormal
        If objectAttributes.Mode = ObjectMode.Hidden Then Return VisibilityHidden
        If objectAttributes.Mode = ObjectMode.Locked Then Return VisibilityLocked
      End If
      Return New Attributes With {
        .Hidden = (objectAttributes.Mode = ObjectMode.Hidden),
        .Locked = (objectAttributes.Mode = ObjectMode.Locked),
        .Viewport = CType(document.Views.Find(objectAttributes.ViewportId)?.MainViewport, ModelViewport)
      }
    End Function

    ''' <summary>
    ''' The whole structure is persisted as one value by the ModelValue helpers, with Read reading
    ''' it back in the same form.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return ModelValue.WriteValue(Of Attributes)(writer, _Attributes)
    End Function
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ModelValue.ReadValue(Of Attributes)(reader, _Attributes)
    End Function

  End Class

#End If

End Namespace
