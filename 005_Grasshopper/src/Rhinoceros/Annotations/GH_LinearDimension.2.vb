' Wraps a Rhino LinearDimension as Grasshopper data through GH_Dimension, which stores it in
' GH_AnnotationBase. The typed Value reads the stored object back through
' GH_Convert.ToLinearDimension, and that is the only read path that Value and ToString use.
' Duplication goes through the copy constructor. Casting defers to GH_Dimension, which tries
' geometry conversion before the base rules.
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports System
Imports System.Drawing
Imports Rhino
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Annotations

  ''' <summary>
  ''' Represents a single dimension geometry Grasshopper goo from Grasshopper.
  ''' </summary>
  Public Class GH_LinearDimension
    Inherits GH_Dimension

#Region "Constructor"
    ''' <inheritdoc cref="GH_Dimension.New()"/>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Create a new duplicate of an existing GH_LinearDimension.
    ''' </summary>
    ''' <param name="dimension">
    ''' A dimension to duplicate
    ''' </param>
    Public Sub New(ByVal dimension As LinearDimension)
      Me.New
      ' Stores a duplicate so the wrapper never shares the caller's dimension; the setter forwards
      ' to GH_Dimension's Value and from there to the base store.
      Value = dimension.Duplicate()
    End Sub

    ''' <summary>
    ''' <inheritdoc/>
    ''' </summary>
    ''' <param name="other"></param>
    Public Sub New(other As GH_LinearDimension)
      MyBase.New(other)
    End Sub

    ''' <inheritdoc cref="GH_Dimension.New(Guid)"/>
    Public Sub New(ref_guid As Guid)
      ' Builds an ObjRef from the id and hands it to GH_Dimension's ObjRef constructor, so the
      ' wrapper refers to a document object rather than holding a copy.
      MyBase.New(New ObjRef(ref_guid))
    End Sub

    ''' <inheritdoc cref="GH_Dimension.New(ObjRef)"/>
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#End Region

#Region "Methods"

    ''' <inheritdoc cref="GH_AnnotationBase.DuplicateAnnotation()"/>
    ''' <example>
    ''' See <see cref="GH_AnnotationBase.DuplicateAnnotation()"/> for examples.
    ''' </example>
    ''' <remarks>A <see cref="GH_LinearDimension"/> is returned.</remarks>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      ' Returns the linear-specific duplicate, so code that only knows GH_AnnotationBase still
      ' receives a GH_LinearDimension.
      Return DuplicateLinearDimension()
    End Function

    ''' <inheritdoc cref="GH_AnnotationBase.DuplicateAnnotation()"/>
    Public Function DuplicateLinearDimension() As GH_LinearDimension
      Return New GH_LinearDimension(Me)
    End Function

#End Region

#Region "Properties"

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(LinearDimension)
      End Get
    End Property

    ''' <inheritdoc cref="GH_Dimension.Value"/>
    Public Shadows Property Value As LinearDimension
      Get
        ' The conversion helper decides whether the stored object counts as a linear dimension;
        ' when it does not, Value reads as Nothing and ToString falls back to TypeName.
        Return GH_Convert.ToLinearDimension(MyBase.Value)
      End Get
      Set(value As LinearDimension)
        MyBase.Value = value
      End Set
    End Property
#End Region

#Region "Abstract Members"

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Rhino linear dimension Grasshopper data type."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Linear Dimension"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Dim name As String = Me.TypeName
      If Value IsNot Nothing Then
        ' For a stored LinearDimension the text becomes "Grasshopper LinearDimension"; with no
        ' value it is "Grasshopper Linear Dimension".
        name = Value.GetType.Name
      End If
      Return String.Format("Grasshopper {0}", name)
    End Function

#End Region

#Region "Casting"

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Nothing is rejected here, before the base cast rules run.
      If source Is Nothing Then Return False

      Return MyBase.CastFrom(source)

    End Function

    ''' <inheritdoc cref="GH_Dimension.CastTo(Of T)(ByRef T)"/>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      ' Goes to GH_Dimension.CastTo, which first tries turning the value into geometry and only
      ' then falls back to the annotation base.
      Return MyBase.CastTo(target)
    End Function

#End Region
  End Class
End Namespace
