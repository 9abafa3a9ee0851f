' Wraps a Rhino DetailView as geometric goo that is carried for display rather than edited. The
' wrapped value is never checked, loaded or transformed: IsValid and IsGeometryLoaded are fixed
' True, LoadGeometry succeeds without work, and Transform and Morph yield Nothing. The bounding
' box is measured on demand through the detail view's own drawing context. The reference id is
' pinned to Guid.Empty, so the goo never reports a link to a document object.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display
  Partial Public Class GH_ModelDetailView
    Inherits GH_GeometricGoo(Of Rhino.Geometry.DetailView)
    Implements IGH_GeometricGooWithObjRef

#Region "generic accessors"
    ''' <summary>
    ''' Reachable only through IGH_GeometricGooWithObjRef; each call builds a fresh ObjRef around
    ''' the identifier returned by OriginalComponentIdentifier.
    ''' </summary>
    Private Function GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Return New Rhino.DocObjects.ObjRef(OriginalComponentIdentifier())
    End Function
#End Region

#Region "methods"

    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_ModelDetailView(Me)
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateDetailView()
    End Function
    Public Function DuplicateDetailView() As GH_ModelDetailView
      Return TryCast(Me.Duplicate(), GH_ModelDetailView)
    End Function

    ''' <summary>
    ''' True even when m_value is Nothing, so an empty detail view still passes validity checks;
    ''' ToString and Boundingbox handle that case themselves.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return String.Empty
      End Get
    End Property
    Public Overrides Function ToString() As String
      If m_value IsNot Nothing Then Return m_value.ToString()
      Return "Detail View"
    End Function

    ''' <summary>
    ''' The drawing context lives only for the measurement and is disposed by Using; with no value
    ''' the result stays BoundingBox.Empty.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Dim bbox = BoundingBox.Empty
        If m_value IsNot Nothing Then
          Using dc = m_value.GetDrawingContext()
            bbox = m_value.GetBoundingBox(dc)
          End Using
        End If
        Return bbox
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As BoundingBox
      Return BoundingBox.Unset 'This method is only required for Topology/Brep displays.
    End Function

    Public Overrides Property Value As Rhino.Geometry.DetailView
      Get
        Return MyBase.Value
      End Get
      Set(value2 As Rhino.Geometry.DetailView)
        MyBase.Value = value2
      End Set
    End Property

#End Region

#Region "methods_new"

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a Detail View."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "DetailView"
      End Get
    End Property

    ''' <summary>
    ''' Both accessors pin the id to Guid.Empty, whatever is assigned, so the setter's argument is
    ''' discarded.
    ''' </summary>
    Public Overrides Property ReferenceID() As Guid
      Get
        Return Guid.Empty
      End Get
      Set(ByVal ref_id As Guid)
        MyBase.ReferenceID = Guid.Empty
      End Set
    End Property

    Public Overrides Sub ClearCaches()
      'Not storing any temporary information, no caches to clear.
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      Return True 'Already has geometry because it is a display component.
    End Function

    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      Return Nothing 'Transform not supported.
    End Function

    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Return Nothing 'Morph not supported.
    End Function

    ''' <summary>
    ''' Scripts receive the raw DetailView rather than this wrapper; it is Nothing when no view is
    ''' wrapped.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class
End Namespace
