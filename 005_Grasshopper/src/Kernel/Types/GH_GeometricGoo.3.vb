Imports System
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Undo.Actions
Imports Grasshopper.Kernel.Undo

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Provides a base class for all varieties of geometry.
  ''' </summary>
  Partial Public MustInherit Class GH_GeometricGoo(Of T)
    Inherits GH_Goo(Of T)
    Implements IGH_GeometricGoo

    ''' <summary>
    ''' Creates a new empty <see cref="Grasshopper.Kernel.Types.GH_GeometricGoo(Of T)">GH_GeometricGoo</see>.
    ''' </summary>
    Protected Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="Grasshopper.Kernel.Types.GH_GeometricGoo(Of T)">GH_GeometricGoo</see> instance wrapped around <paramref name="internal_data"/>.
    ''' </summary>
    Protected Sub New(ByVal internal_data As T)
      MyBase.New(internal_data)
    End Sub


    ''' <summary>
    ''' Gets a unique ID that identifies this instance for reference purposes.
    ''' </summary>
    Public Overridable Property ReferenceID() As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        ' The base class holds no reference: this always returns Guid.Empty and the setter
        ' discards the value.
        Return Guid.Empty
      End Get
      Set(ByVal value As Guid)
      End Set
    End Property

    ''' <summary>
    ''' Gets whether this geometry is referenced by an ID.
    ''' </summary>
    Public Overridable ReadOnly Property IsReferencedGeometry() As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        ' Any non-empty ReferenceID counts as referenced, so at this level it is always False.
        Return (ReferenceID.Equals(System.Guid.Empty) = False)
      End Get
    End Property

    ''' <summary>
    ''' Is "real" geometry present?
    ''' </summary>
    Public Overridable ReadOnly Property IsGeometryLoaded() As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        ' At this level the value is always in memory.
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Load geometry into memory. If reference is not found, false is returned.
    ''' </summary>
    Public Overridable Overloads Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' Uses whichever Rhino document is active when this is called.
      Return LoadGeometry(Rhino.RhinoDoc.ActiveDoc)
    End Function

    ''' <summary>
    ''' Load geometry into memory from a specified document. If reference is not found, false is returned.
    ''' </summary>
    Public Overridable Overloads Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' The base class has nothing to load, so it reports success.
      Return True
    End Function

    ''' <summary>
    ''' Clear all possible caches (should be extended).
    ''' </summary>
    Public Overridable Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      ' Only referenced geometry drops its value; unreferenced geometry has no document to be
      ' reloaded from.
      If (IsReferencedGeometry) Then
        Me.m_value = Nothing
      End If
    End Sub


    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function
    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      Return MyBase.CastTo(Of Q)(target)
    End Function


    Public Overrides Function Duplicate() As IGH_Goo
      ' Goes through DuplicateGeometry, so a general copy and a geometry copy are made the same
      ' way.
      Return DuplicateGeometry()
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return MyBase.EmitProxy()
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' At this level any value counts as valid.
        Return True
      End Get
    End Property

    Public Overloads Overrides Property Value() As T
      Get
        Return MyBase.Value
      End Get
      Set(ByVal vValue As T)
        MyBase.Value = vValue
      End Set
    End Property
  End Class

End Namespace
