Imports Grasshopper.GUI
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
  ''' Represents a single dimension Grasshopper goo from Grasshopper.
  ''' </summary>
  Public MustInherit Class GH_Dimension
    Inherits GH_AnnotationBase


#Region "Constructor"

    ''' <summary>
    ''' Create a new "blank" dimension.  You can modify the properties of this
    ''' dimension.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Create a new duplicate of an existing dimension.
    ''' </summary>
    ''' <param name="dimension">
    ''' A dimension to duplicate
    ''' </param>
    Public Sub New(ByVal dimension As Dimension)
      Me.New
      ' Stores a duplicate, so later edits to this goo never reach the caller's dimension. The
      ' cast is needed because Duplicate returns GeometryBase.
      Value = CType(dimension.Duplicate, Dimension)
    End Sub

    ''' <summary>
    ''' <inheritdoc/>
    ''' </summary>
    ''' <param name="other"></param>
    Protected Sub New(other As GH_Dimension)
      MyBase.New(other)
    End Sub

    ''' <inheritdoc cref="GH_Dimension.New(Guid)"/>
    Public Sub New(ref_guid As Guid)
      MyBase.New(New ObjRef(ref_guid))
    End Sub

    ''' <inheritdoc cref="GH_AnnotationBase.New(ObjRef)"/>
    Protected Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#End Region

#Region "Properties"

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(Dimension)
      End Get
    End Property

    ''' <inheritdoc cref="GH_AnnotationBase.Value"/>
    Public Shadows Property Value As Dimension
      Get
        ' The getter converts through GH_Convert.ToDimension instead of casting the base value
        ' directly.
        Return GH_Convert.ToDimension(MyBase.Value)
      End Get
      Set(value As Dimension)
        MyBase.Value = value
      End Set
    End Property

    Friend Overrides Property TextFormula As String
      Get
        ' With no dimension the formula reads as an empty string.
        If Value Is Nothing Then Return ""

        ' The getter returns PlainText but the setter writes Text, so formatting carried by Text
        ' is not part of what is read back.
        Return Value.PlainText
      End Get
      Set(formula As String)
        ' With no dimension, assigning a formula is silently dropped.
        If Value Is Nothing Then Return

        Value.Text = formula
      End Set
    End Property

#End Region


#Region "Methods"

    ''' <summary>
    ''' <see cref="GH_AnnotationBase.CastTo(Of T)(ByRef T)"/>
    ''' </summary>
    ''' <typeparam name="T">Quasi-dynamic type to cast to</typeparam>
    ''' <param name="target">Variable to hold output object</param>
    ''' <returns>True on succes, False or exception on failure</returns>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      ' First try to reach T through a geometry conversion. If there is no value, or T is not
      ' reachable that way, fall back to the base cast.
      If Value IsNot Nothing Then
        Dim r As Object = Nothing

        'Convert to geometry
        If GH_Convert.ToGeometryBase(Value, r) Then
          If GH_Convert.CastTo(Of T)(r, target) Then
            Return True
          End If
        End If
      End If
      Return MyBase.CastTo(target)
    End Function

#End Region

  End Class

End Namespace
