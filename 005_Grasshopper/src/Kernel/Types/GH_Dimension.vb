' Wraps a Rhino Dimension as Grasshopper goo. The stored value lives in the inherited m_value
' field, which this class exposes typed as Dimension, and it converts plain text to RTF when the
' text is set. A nested proxy lets the user pick a dimension from the Rhino document, copies it
' and its reference ID into the owner, and shows the dimension's measurement as text.
Imports System.ComponentModel

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types.Transforms

Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

Namespace Grasshopper.Kernel.Types
  Public MustInherit Class GH_Dimension
    Inherits GH_AnnotationBase

#Region "Members"
#End Region

#Region "Constructor"
    Public Sub New()
      MyBase.New()
    End Sub
    Protected Sub New(dimension As Dimension)
      MyBase.New(dimension)
    End Sub
    Protected Sub New(dimension As Dimension, style As Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle)
      MyBase.New(dimension, style)
    End Sub
    Protected Sub New(other As GH_Dimension)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Protected Sub New(objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        ' Value below casts m_value to this type with DirectCast, so m_value must hold a Dimension
        ' or Nothing.
        Return GetType(Dimension)
      End Get
    End Property
    Public Overloads Property Value As Dimension
      Get
        Return DirectCast(m_value, Dimension)
      End Get
      Set(value As Dimension)
        MyBase.Value = value
      End Set
    End Property
    Friend Overrides Property PlainText As String
      Get
        Return Value?.PlainUserText
      End Get
      Set(value As String)
        ' The rich text is rewritten only when the plain text differs under ordinal comparison, so
        ' setting identical text keeps the existing formatting; with no value the assignment is
        ' silently ignored.
        If m_value IsNot Nothing AndAlso
           Not String.Equals(Me.Value.PlainUserText, value, System.StringComparison.Ordinal) Then
          m_value.RichText = Rhino.Geometry.AnnotationBase.PlainTextToRtf(value)
        End If
      End Set
    End Property
#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_DimensionProxy(Me)
    End Function
    Public Class GH_DimensionProxy
      Inherits GH_AnnotationBaseProxy(Of GH_Dimension)

      Public Sub New(Value As GH_Dimension)
        MyBase.New(Value)
      End Sub
      Public Overrides Sub Construct()
        ' The Finally block restores the editor even if picking throws or is cancelled.
        Try
          Instances.DocumentEditorFadeOut()
          Dim viewport_display As Boolean = True
          Dim gh_dimension As GH_Dimension = Grasshopper.Getters.GH_DimensionGetter.GetDimension(Of GH_Dimension, Dimension, Rhino.DocObjects.DimensionObject)(viewport_display)
          ' If nothing was picked, the owner keeps its current value and reference.
          If gh_dimension IsNot Nothing Then
            Owner.m_value = gh_dimension.m_value
            Owner.ReferenceID = gh_dimension.ReferenceID
            Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub
      <CategoryAttribute("Geometry"), DescriptionAttribute("Annotation Text")>
      Public ReadOnly Property Measure() As String
        Get
          ' An invalid owner gives an empty string instead of reading Value.
          If Not Owner.IsValid Then Return String.Empty
          ' Angular values are passed through ToDegrees, so they are treated as radians; for
          ' example, 1.5708 becomes "90.00°".
          If Owner.Value.AnnotationType = Rhino.Geometry.AnnotationType.Angular Or
             Owner.Value.AnnotationType = Rhino.Geometry.AnnotationType.Angular3pt Then
            Return $"{Rhino.RhinoMath.ToDegrees(Owner.Value.NumericValue):0.00}°"
          Else
            Return GH_Format.FormatDouble(Owner.Value.NumericValue)
          End If
        End Get
      End Property
    End Class
  End Class

End Namespace
