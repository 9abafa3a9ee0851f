' Wraps a Rhino object's hidden and locked flags and its viewport placement as a Grasshopper model
' value. All state sits in the nested Attributes structure, and equality, hashing, scripting and
' serialization all go through it. The widening conversion from Attributes and ExtractFrom both
' reuse three shared presets when the values match one of them. DisplayName finds those presets by
' equality, so it can name them "Normal", "Hidden" and "Locked". ExtractFrom builds values from
' Rhino ObjectAttributes, and Cast builds them from Attributes, GH_Boolean or ModelPageViewport
' inputs.
#Region " Imports "

Imports Grasshopper.DocObjects
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model

Imports Rhino
Imports Rhino.DocObjects

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq

Imports GH_Boolean = Grasshopper.Kernel.Types.GH_Boolean
Imports GH_IReader = GH_IO.Serialization.GH_IReader
Imports GH_IWriter = GH_IO.Serialization.GH_IWriter
Imports GH_ISerializable = GH_IO.GH_ISerializable

#End Region

Namespace Grasshopper.Rhinoceros.Display
  <TypeName("Visibility Attributes"), TypeDescription("Rhino object visibility attributes")>
  Public NotInheritable Class ObjectVisibility : Inherits ModelValue

    ''' <summary>
    ''' Returns a shared preset when the attributes equal one, otherwise a new wrapper. For example,
    ''' Hidden=True, Locked=False and Viewport=ModelSpace yield AsHidden. An unset flag (Nothing)
    ''' never equals False, so New Attributes() becomes a new custom instance.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ObjectVisibility
      If attributes.Equals(AsNormal._Attributes) Then Return AsNormal
      If attributes.Equals(AsHidden._Attributes) Then Return AsHidden
      If attributes.Equals(AsLocked._Attributes) Then Return AsLocked
      Return New ObjectVisibility(attributes)
    End Operator

    Public Overrides Function GetHashCode() As Int32
      Return _Attributes.GetHashCode()
    End Function

    ''' <summary>
    ''' Any two wrappers with equal Attributes compare equal, whether or not they are the same
    ''' instance. Nothing and other types give False.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim o = TryCast(other, ObjectVisibility)
      If (TypeOf other IsNot ObjectVisibility) Then Return False
      Return o._Attributes.Equals(_Attributes)
    End Function

    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function

#Region " Frozen "

    ''' <summary>
    ''' Values whose viewport points at referenced data get a copy holding a frozen viewport. Every
    ''' other value is returned unchanged as Me.
    ''' </summary>
    Protected Friend Function AsFrozen() As ObjectVisibility
      Dim visibility = Me
      If (Viewport?.IsReferencedData = True) Then
        ' Attributes is a structure, so this is a copy and editing it leaves this instance's
        ' _Attributes untouched.
        Dim value = _Attributes
        value.Viewport = DirectCast(visibility.Viewport.AsFrozen(True), ModelViewport)
        ' Assigning the structure runs the widening operator, which may return a shared preset
        ' instead of a new object.
        visibility = value
      End If
      Return visibility
    End Function

#End Region

#Region " Construction "

    Public Sub New()
    End Sub

    Public Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub

#End Region

#Region " Scripting "

    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Attributes
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Each preset sets both flags explicitly and uses the model-space viewport, so a value with
    ''' any flag left unset never matches a preset.
    ''' </summary>
    Private Shared ReadOnly Property AsNormal As New ObjectVisibility(New Attributes() With {.Hidden = False, .Locked = False, .Viewport = ModelViewport.ModelSpace})
    Private Shared ReadOnly Property AsHidden As New ObjectVisibility(New Attributes() With {.Hidden = True, .Locked = False, .Viewport = ModelViewport.ModelSpace})
    Private Shared ReadOnly Property AsLocked As New ObjectVisibility(New Attributes() With {.Hidden = False, .Locked = True, .Viewport = ModelViewport.ModelSpace})

    <Browsable(False)>
    Public  Overrides ReadOnly Property DisplayName As String
      Get
        ' The two-argument Equals dispatches to the overridden Equals. A value that matches no
        ' preset takes its viewport's name, or "Custom" when it has no viewport, e.g. Hidden=True,
        ' Locked=True with no viewport.
        If (Equals(Me, AsNormal)) Then Return "Normal"
        If (Equals(Me, AsHidden)) Then Return "Hidden"
        If (Equals(Me, AsLocked)) Then Return "Locked"
        Return If(Viewport Is Nothing, "Custom", Viewport.DisplayName)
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
    ''' <summary>
    ''' Left at its default by the parameterless constructor, which means all three components are
    ''' Nothing, until Read fills it.
    ''' </summary>
    Private _Attributes As Attributes

#End Region

#Region " Casting "

    ''' <summary>
    ''' Converts to a GH_Boolean holding visibility, the inverse of Hidden, with an unset Hidden
    ''' counted as visible. The viewport target returns True even when the viewport is not a
    ''' ModelPageViewport, in which case the target is Nothing.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Boolean)) Then
        target = CType(CObj(New GH_Boolean(Not (Hidden.GetValueOrDefault()))), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(ModelPageViewport)) Then
        target = CType(CObj(TryCast(Viewport, ModelPageViewport)), T)
        Return True
      Else
        Return MyBase.CastTo(target)
      End If
    End Function

    Public Shared Shadows Function Cast(source As Object) As ObjectVisibility
      If source Is Nothing Then Return Nothing
      If TypeOf source Is Attributes? Then
        Dim value = DirectCast(source, Attributes?)
        ' A boxed Attributes? with no value falls back to an all-unset Attributes instead of
        ' returning Nothing.
        Return CType(If(value, New Attributes()), ObjectVisibility)
      ElseIf GetType(GH_Boolean).IsAssignableFrom(source.GetType()) Then
        Dim visible = DirectCast(source, GH_Boolean)
        ' Only Hidden is set here, so True becomes Hidden=False with Locked and Viewport unset.
        ' The result is a custom value, not AsNormal.
        Return New Attributes() With {.Hidden = Not visible.Value}
      ElseIf GetType(ModelPageViewport).IsAssignableFrom(source.GetType()) Then
        Dim view = DirectCast(source, ModelPageViewport)
        Return New Attributes() With {.Viewport = view}
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Instance definition objects give Nothing. A model-space object on the model-space viewport
    ''' maps straight to a preset for the Normal, Hidden and Locked modes. Any other case falls
    ''' through and gets explicit flags plus the viewport of the matching document view.
    ''' </summary>
    Friend Shared Function ExtractFrom(attributes As ObjectAttributes, document As RhinoDoc) As ObjectVisibility
      If (attributes.Mode = ObjectMode.InstanceDefinitionObject) Then Return Nothing
      If (attributes.Space = ActiveSpace.ModelSpace) AndAlso ModelViewport.ModelSpace.Id IsNot Nothing AndAlso attributes.ViewportId = ModelViewport.ModelSpace.Id.Value Then
        If (attributes.Mode = ObjectMode.Normal) Then Return AsNormal
        If (attributes.Mode = ObjectMode.Hidden) Then Return AsHidden
        If (attributes.Mode = ObjectMode.Locked) Then Return AsLocked
      End If
      Dim isHidden = (attributes.Mode = ObjectMode.Hidden)
      Dim isLocked = (attributes.Mode = ObjectMode.Locked)
      ' The viewport is Nothing when no view in the document has the object's ViewportId.
      Dim vport = CType(document.Views.Find(attributes.ViewportId)?.MainViewport, ModelViewport)
      Return New Attributes() With {.Hidden = isHidden, .Locked = isLocked, .Viewport = vport}
    End Function

#End Region

#Region " Details "

    ''' <summary>
    ''' Lists only the flags that are set, one per line and indented two spaces, e.g. "  Hidden =
    ''' True". The viewport is never included, and the result is an empty string when both flags are
    ''' unset.
    ''' </summary>
    Public Function ToDetails() As String
      Dim details = New List(Of String)()
      If (Hidden.HasValue) Then details.Add($"Hidden = {Hidden}")
      If (Locked.HasValue) Then details.Add($"Locked = {Locked}")
      Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
    End Function

#End Region

#Region " Serialization "

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(Of Attributes)(writer, _Attributes)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(Of Attributes)(reader, _Attributes)
    End Function

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Each component is nullable, with Nothing meaning "not specified" rather than False.
    ''' </summary>
    Public Structure Attributes : Implements GH_ISerializable

      Public Overrides Function GetHashCode() As Int32
        ' The structural comparer accepts Nothing components. Equal values hash alike, which keeps
        ' this consistent with Equals.
        Dim com = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return com.GetHashCode(Hidden) Xor com.GetHashCode(Locked) Xor com.GetHashCode(Viewport)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim com = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return com.Equals(Hidden, other.Hidden) AndAlso com.Equals(Locked, other.Locked) AndAlso com.Equals(Viewport, other.Viewport)
      End Function

      Public Property Hidden As Boolean?

      Public Property Locked As Boolean?

      Public Property Viewport As ModelViewport

      ''' <summary>
      ''' Fields are written by name and always report success. Read must use the same names to
      ''' restore them.
      ''' </summary>
      Private Function Write(chunk As GH_IWriter) As Boolean Implements GH_ISerializable.Write
        ModelData.Write(chunk, NameOf(Hidden), Hidden)
        ModelData.Write(chunk, NameOf(Locked), Locked)
        ModelData.Write(chunk, NameOf(Viewport), Viewport)
        Return True
      End Function

      Private Function Read(chunk As GH_IReader) As Boolean Implements GH_ISerializable.Read
        ModelData.Read(chunk, NameOf(Hidden), Hidden)
        ModelData.Read(chunk, NameOf(Locked), Locked)
        ModelData.Read(chunk, NameOf(Viewport), Viewport)
        Return True
      End Function

    End Structure

#End Region

  End Class

End Namespace
