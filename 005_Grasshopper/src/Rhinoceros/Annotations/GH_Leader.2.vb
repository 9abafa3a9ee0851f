' Wraps a Rhino Leader as Grasshopper annotation data on top of GH_AnnotationBase, which holds
' either the value or a document reference. The constructors copy a Leader, bind to a document
' object by id, or copy another wrapper. The typed Value property reads the stored base value back
' as a Leader, and duplication, naming and casting all build on it.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports System
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Annotations

  ''' <summary>
  ''' Represents a single leader geometry Grasshopper goo from Grasshopper.
  ''' </summary>
  Public Class GH_Leader
    Inherits GH_AnnotationBase

#Region "Constructor"
    ''' <inheritdoc cref="GH_AnnotationBase.New()"/>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Create a new duplicate of an existing GH_Leader.
    ''' </summary>
    ''' <param name="leader">
    ''' A leader to duplicate
    ''' </param>
    Public Sub New(ByVal leader As Leader)
      ' The parameterless constructor runs first so base setup is done before a value is stored;
      ' the Leader is duplicated so later edits to the caller's object do not reach this wrapper.
      Me.New
      Value = CType(leader.Duplicate(), Leader)
    End Sub

    Public Sub New(ref_guid As Guid)
      ' The id is wrapped in an ObjRef, so this wrapper starts as a reference to a document object
      ' instead of holding its own geometry.
      MyBase.New(New ObjRef(ref_guid))
    End Sub

    ''' <summary>
    ''' <inheritdoc/>
    ''' </summary>
    ''' <param name="other"></param>
    Public Sub New(other As GH_Leader)
      MyBase.New(other)
    End Sub

    ''' <inheritdoc cref="GH_Leader.New(Guid)"/>
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#End Region

#Region "Methods"

    ''' <inheritdoc cref="GH_AnnotationBase.DuplicateAnnotation()"/>
    ''' <remarks>A <see cref="GH_Leader"/> is returned.</remarks>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      ' Routes the base-typed duplicate through DuplicateLeader, so callers of either method get a
      ' GH_Leader built by the copy constructor.
      Return DuplicateLeader()
    End Function

    ''' <inheritdoc cref="GH_AnnotationBase.DuplicateAnnotation()"/>
    Public Function DuplicateLeader() As GH_Leader
      Return New GH_Leader(Me)
    End Function

#End Region

#Region "Properties"

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(Leader)
      End Get
    End Property

    ''' <inheritdoc cref="GH_AnnotationBase.Value"/>
    Public Shadows Property Value As Leader
      Get
        ' TryCast returns Nothing, not an exception, when the base holds no value or holds
        ' something other than a Leader.
        Return TryCast(MyBase.Value, Leader)
      End Get
      Set(value As Leader)
        MyBase.Value = value
      End Set
    End Property

#End Region

#Region "Abstract Members"

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Rhino leader Grasshopper data type."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Leader"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Dim name As String = Me.TypeName
      If Value IsNot Nothing Then
        ' With a value set, its runtime type name replaces TypeName; a plain Leader gives
        ' "Grasshopper Leader", and an empty wrapper falls back to the same text through TypeName.
        name = Value.GetType.Name
      End If
      Return String.Format("Grasshopper {0}", name)
    End Function

#End Region

#Region "Casting"

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

    ''' <inheritdoc cref="GH_AnnotationBase.CastTo(Of T)(ByRef T)"/>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

#End Region

  End Class

End Namespace
