' Wraps a Rhino display ColorGradient as Grasshopper goo so it can travel through parameters;
' validity, its reason text and ToString all depend only on whether the wrapped value is Nothing.
' It joins in previewing but adds no geometry: the clipping box is empty and both draw calls do
' nothing. Casting and serialization add no behaviour of their own and defer entirely to GH_Goo.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Display
  Partial Public NotInheritable Class GH_DisplayColorGradient
    Inherits GH_Goo(Of ColorGradient)
    Implements IGH_PreviewData

#Region "generic accessors"

    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_DisplayColorGradient(Value)
    End Function
    ''' <summary>
    ''' Typed shortcut over Duplicate; the TryCast cannot yield Nothing because Duplicate always
    ''' builds a GH_DisplayColorGradient.
    ''' </summary>
    Public Function DuplicateColourGradient() As GH_DisplayColorGradient
      Return TryCast(Me.Duplicate(), GH_DisplayColorGradient)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property
    ''' <summary>
    ''' Goes with IsValid: the reason is empty exactly when IsValid is True, and "No data"
    ''' otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If (Value Is Nothing) Then
          Return "No data"
        End If
        Return String.Empty
      End Get
    End Property
    Public Overrides Function ToString() As String
      If (Value Is Nothing) Then
        Return "Null Gradient"
      Else
        Return "Custom Gradient"
      End If
    End Function

#End Region

#Region "methods_new"

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a Grasshopper Colour Gradient."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "dColorGradient"
      End Get
    End Property

#End Region

#Region "methods_previewing"

    ''' <summary>
    ''' BoundingBox.Empty means the value reports no spatial extent, which matches the two empty
    ''' draw methods below.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return BoundingBox.Empty
      End Get
    End Property
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    End Sub
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

#End Region

#Region "methods_casting"

    ''' <summary>
    ''' Both casting overrides only forward to GH_Goo, so the conversions available are exactly
    ''' those the base class supports.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean

      Return MyBase.CastTo(Of Q)(target)
    End Function

#End Region

#Region "methods_io"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class
End Namespace
