' Wraps the visibility state of a Rhino object (hidden, locked and an optional viewport) in a
' nested Attributes structure. The outer class forwards reads, hashing, equality and serialization
' to that structure. Serialization nests the structure in a "Visibility" chunk that holds optional
' "Hidden" and "Locked" booleans and a "ViewportId" guid. The viewport is stored by its content id
' and rebuilt as a ModelViewport on read through ModelViewport.Cast.
Imports System.ComponentModel

Imports Rhino
Imports Rhino.DocObjects

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Represents the visibility of a specific Rhino object.
  ''' This may be available on most (but not all) Rhino geometry
  ''' and all downloaded objects.
  ''' </summary>
  <TypeName("Visibility Attributes")>
  <TypeDescription("Rhino object visibility attributes")>
  Public NotInheritable Class ObjectVisibility
    Inherits ModelValue

    Public Overrides Function GetHashCode() As Integer
      ' Delegates to the structure, so wrappers with equal attributes hash alike.
      Return _attributes.GetHashCode
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return TypeOf other Is ObjectVisibility AndAlso Equals(DirectCast(other, ObjectVisibility))
    End Function
    Private Overloads Function Equals(other As ObjectVisibility) As Boolean
      ' A null argument is unequal. Otherwise the structure decides, comparing only Hidden and
      ' Locked, so wrappers that differ only in viewport count as equal.
      If other Is Nothing Then Return False

      Return _attributes.Equals(other._attributes)
    End Function

    ''' <summary>
    ''' A structure, so assigning Nothing in the parameterless constructor gives its default, with
    ''' every member unset.
    ''' </summary>
    Private _attributes As Attributes

    Public Function ToAttributes() As Attributes
      Return _attributes
    End Function
    ''' <summary>
    ''' Returns this instance itself, and CastTo hands it out unchanged.
    ''' </summary>
    Protected Friend Function AsFrozen() As ObjectVisibility
      Return Me
    End Function

    Public Sub New()
      MyBase.New()
      _attributes = Nothing
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New()
      _attributes = attributes
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return DirectCast(ToDetails(), String)
    End Function
    Public Function ToDetails() As String
      ' Hidden prints H or V, and Locked prints L or U; an unset value prints empty. For example,
      ' hidden with the lock unknown gives "V:H, L:".
      Return String.Format("V:{0}, L:{1}", If(Hidden.HasValue, If(Hidden.Value, "H", "V"), ""), If(Locked.HasValue, If(Locked.Value, "L", "U"), ""))
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return Format("None Object Visibility")
      End Get
    End Property
    Public ReadOnly Property Hidden As Boolean?
      Get
        Dim value = _attributes.Hidden
        Return value
      End Get
    End Property
    Public ReadOnly Property Locked As Boolean?
      Get
        Dim value = _attributes.Locked
        Return value
      End Get
    End Property
    Public ReadOnly Property Viewport As ModelViewport
      Get
        Dim value = _attributes.Viewport
        Return value
      End Get
    End Property

    Public Shared Widening Operator CType(attributes As Attributes) As ObjectVisibility
      Return New ObjectVisibility(attributes)
    End Operator
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Tries the wrapper first, then the raw structure, so an Object target receives the wrapper.
      ' An unsupported T gets Nothing and the method returns False.
      Dim success = False
      Dim endValue As Object = Nothing

      If Not success Then
        If GetType(T).IsAssignableFrom(GetType(ObjectVisibility)) Then
          endValue = AsFrozen()
          success = True
        End If
      End If

      If Not success Then
        If GetType(T).IsAssignableFrom(GetType(Attributes)) Then
          endValue = _attributes
          success = True
        End If
      End If

      If success Then
        target = CType(endValue, T)
      Else
        target = Nothing
      End If

      Return success
    End Function

    Public Shared Shadows Function Cast(source As Object) As ObjectVisibility
      Return ModelValue.Cast(Of ObjectVisibility)(source)
    End Function

    ''' <summary>
    ''' Fills a fresh structure from the object attributes and the document. On success it converts
    ''' through the widening operator; on failure it throws a bare Exception.
    ''' </summary>
    Friend Shared Function ExtractFrom(attributes As ObjectAttributes, document As RhinoDoc) As ObjectVisibility
      Dim value As New Attributes()

      If value.ExtractFrom(attributes, document) Then Return value
      Throw New Exception()
    End Function

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Boxes the structure through the serializable interface and writes it into a new
      ' "Visibility" chunk; always returns True.
      Call DirectCast(_attributes, GH_IO.GH_ISerializable).Write(writer.CreateChunk("Visibility"))
      Return True
    End Function
    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      ' The read fills a boxed copy, and on success that copy is unboxed into _attributes. A
      ' missing chunk or a failed read returns False and leaves the field unchanged.
      Dim value As GH_IO.GH_ISerializable = New Attributes()
      Dim chunk = reader.FindChunk("Visibility")
      If chunk IsNot Nothing AndAlso value.Read(chunk) Then
        _attributes = DirectCast(value, Attributes)
        Return True
      End If
      Return False
    End Function

    Public Structure Attributes
      Implements GH_IO.GH_ISerializable

      Public Overrides Function GetHashCode() As Integer
        ' Gives each member its own marker bits: Hidden adds 1 when unset or 2 when set, Locked
        ' adds 4 or 8. For example, both unset gives 1 Xor 4 = 5. The viewport does not take part.
        Dim result As Integer = 0

        If Hidden Is Nothing Then
          result = result Xor 0
          result = result Xor 1
        Else
          result = result Xor Hidden.GetHashCode()
          result = result Xor 2
        End If
        If Locked Is Nothing Then
          result = result Xor 0
          result = result Xor 4
        Else
          result = result Xor Locked.GetHashCode()
          result = result Xor 8
        End If

        Return result
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' Any object that is not this structure is unequal.
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        ' Nullable.Equals treats two unset values as equal and an unset value as unequal to either
        ' boolean.
        If Not Nullable.Equals(Hidden, other.Hidden) Then Return False
        If Not Nullable.Equals(Locked, other.Locked) Then Return False

        Return True
      End Function

      ''' <summary>
      ''' Null means the state is unknown; such a member is neither written nor changed on read.
      ''' </summary>
      Public Property Hidden As Boolean?
      Public Property Locked As Boolean?
      ''' <summary>
      ''' Held by reference as a ModelViewport and serialized only through its content id.
      ''' </summary>
      Public Property Viewport As ModelViewport

      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ' Writes the booleans only when set, never replacing existing items of the same name. The
        ' viewport is written only when GetContentId yields an id, so a viewport without one is
        ' not written.
        If Hidden.HasValue AndAlso Not writer.ItemExists("Hidden") Then writer.SetBoolean("Hidden", Hidden.Value)
        If Locked.HasValue AndAlso Not writer.ItemExists("Locked") Then writer.SetBoolean("Locked", Locked.Value)
        Dim published = Viewport
        If Not published Is Nothing AndAlso Not writer.ItemExists("ViewportId") Then
          Dim contentId As ModelContentId
          If published.GetContentId(contentId) Then
            Call writer.SetGuid("ViewportId", contentId)
          End If
        End If
        Return True
      End Function
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ' Missing items leave the current values. "ViewportId" is turned back into a viewport by
        ' passing the guid to ModelViewport.Cast.
        If reader.ItemExists("Hidden") Then Hidden = reader.GetBoolean("Hidden")
        If reader.ItemExists("Locked") Then Locked = reader.GetBoolean("Locked")
        If reader.ItemExists("ViewportId") Then
          Dim contentId = reader.GetGuid("ViewportId")
          Viewport = CType(ModelViewport.Cast(contentId), ModelViewport)
        End If
        Return True
      End Function
    End Structure

  End Class

End Namespace
