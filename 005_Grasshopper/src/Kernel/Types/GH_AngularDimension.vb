' Wraps a Rhino AngularDimension as a Grasshopper value type on top of GH_Dimension, with a typed
' Value property over the base storage. Arc, Offset, DimlinePoint, Line1 and Line2 forward to the
' matching members of the wrapped dimension. When Value is Nothing, they return unset or default
' results instead. Duplication and casting both go through the base class.
Imports System.Drawing
Imports Renderer = Grasshopper.GUI.GH_GDI
Imports Grasshopper.GUI.Canvas

Imports Grasshopper.GUI.Base
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Annotations
Imports Grasshopper.Rhinoceros.UI
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.NodeInCode
Imports GH_Convert = Grasshopper.Kernel.GH_Convert
Imports System.ComponentModel
Imports GH_IO.Serialization


Namespace Grasshopper.Kernel.Types

  Public Class GH_AngularDimension
    Inherits GH_Dimension

#Region "constructors"
    ''' <summary>
    ''' Hands the base a fresh AngularDimension rather than passing nothing.
    ''' </summary>
    Public Sub New()
      MyBase.New(New AngularDimension())
    End Sub

    Public Sub New(ByVal dimension As AngularDimension)
      MyBase.New(dimension)
    End Sub

    Public Sub New(ByVal dimension As AngularDimension, ByVal style As ModelAnnotationStyle)
      MyBase.New(dimension, style)
    End Sub

    Public Sub New(ByVal other As GH_AngularDimension)
      MyBase.New(other)
    End Sub

    Public Sub New(ByVal ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Friend Sub New(ByVal objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub
#End Region

    ''' <summary>
    ''' Returns the base Duplicate result without narrowing its type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return Duplicate()
    End Function

    Public Function DuplicateAngularDimension() As GH_AngularDimension
      ' TryCast yields Nothing if the duplicate is not a GH_AngularDimension.
      Return TryCast(Duplicate(), GH_AngularDimension)
    End Function

#Region "Properties"

    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(AngularDimension)
      End Get
    End Property

    Public Overloads Property Value() As AngularDimension
      Get
        ' TryCast returns Nothing, rather than throwing, when the base holds some other type.
        Return TryCast(MyBase.Value, AngularDimension)
      End Get
      Set
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a angular dimension of model space."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "AngularDimension"
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' An invalid wrapper prints a fixed text instead of calling into the dimension.
      If IsValid Then
        Return Value.ToString()
      End If
      Return "Invalid Angular Dimension"
    End Function

#End Region

#Region "Math Properties"

    Public ReadOnly Property Arc() As Arc
      Get
        If Value IsNot Nothing Then
          Return Value.Arc
        End If
        ' Arc is a structure, so Nothing here returns its default value rather than Arc.Unset.
        Return Nothing
      End Get
    End Property

    Public ReadOnly Property Offset() As Double
      Get
        If Value IsNot Nothing Then
          Return Value.Offset
        End If
        ' A missing dimension reports RhinoMath.UnsetValue, not zero.
        Return RhinoMath.UnsetValue
      End Get
    End Property

    Public ReadOnly Property DimlinePoint() As Point3d
      Get
        If Value IsNot Nothing Then
          Return Value.DimlinePoint
        End If
        Return Point3d.Unset
      End Get
    End Property

    Public ReadOnly Property Line1() As Line
      Get
        If Value IsNot Nothing Then
          Return Value.Line1
        End If
        Return Line.Unset
      End Get
    End Property

    Public ReadOnly Property Line2() As Line
      Get
        If Value IsNot Nothing Then
          Return Value.Line2
        End If
        Return Line.Unset
      End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Both cast overrides pass straight through to GH_Dimension.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      Return MyBase.CastTo(target)
    End Function
#End Region


  End Class
End Namespace
