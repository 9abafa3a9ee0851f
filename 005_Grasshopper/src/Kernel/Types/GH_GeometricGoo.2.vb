Imports System.Linq

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' GH_GeometricGoo is the base class for all Geometry-derived Goo classes.
  ''' </summary>
  Partial Public MustInherit Class GH_GeometricGoo(Of T)
    Inherits GH_Goo(Of T)
    Implements IGH_GeometricGoo

    Protected Sub New()
      MyBase.New()
    End Sub
    Protected Sub New(internal_data As T)
      MyBase.New(internal_data)
    End Sub

    ''' <summary>
    ''' Routing through DuplicateGeometry lets geometric subclasses override just that one method.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateGeometry()
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return MyBase.EmitProxy()
    End Function

    ''' <summary>
    ''' Determines whether this instance is valid.
    ''' </summary>
    ''' <returns>
    ''' 	<c>true</c> if this instance is valid; otherwise, <c>false</c>.
    ''' </returns>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' The default accepts everything; subclasses override this to check their own value.
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Gets the Geometry value of this instance.
    ''' </summary>
    Public Overrides Property Value() As T
      Get
        Return MyBase.Value
      End Get
      Set(data As T)
        MyBase.Value = data
      End Set
    End Property

    ''' <summary>
    ''' Gets a unique ID for this geometry if this is a referenced geometry.
    ''' If this is not a referenced geometry, Guid.Empty should be returned.
    ''' </summary>
    Public Overridable Property ReferenceID() As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        ' The default is unreferenced, and the setter ignores ids, so a subclass must override
        ' both to support references.
        Return System.Guid.Empty
      End Get
      Set(Value As Guid)
        'Default behaviour is No Operation
      End Set
    End Property

    ''' <summary>
    ''' Determines whether this instance represents referenced geometry.
    ''' </summary>
    ''' <returns>
    ''' 	<c>true</c> if this instance is referenced geometry; otherwise, <c>false</c>.
    ''' </returns>
    Public Overridable ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        ' Any non-empty id counts as referenced, whether or not the object still exists in a
        ' document.
        Return Not ReferenceID.Equals(Guid.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Determines whether the geometry is loaded. If the geometry is not loaded, none of the Value's
    ''' properties will successfully report anything meaningful.
    ''' </summary>
    Public Overridable ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        ' Types without lazy loading always report their value as present.
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Loads referenced geometry from the active RhinoDoc.
    ''' </summary>
    ''' <returns>True if the geometry got loaded without problems. False otherwise.</returns>
    Public Overridable Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' Without an explicit document, the active one is used.
      Return LoadGeometry(Instances.ActiveRhinoDoc)
    End Function
    ''' <summary>
    ''' Loads referenced geometry from the given document.
    ''' </summary>
    ''' <returns>True if the geometry got loaded without problems. False otherwise.</returns>
    Overridable Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      'Default behaviour is No Operation
      Return True
    End Function

    ''' <summary>
    ''' Clears all caches.
    ''' </summary>
    Overridable Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      ' Only referenced geometry is dropped, since LoadGeometry can fetch it again from its
      ' document. Unreferenced geometry has nothing to reload from, so its value is kept.
      If (IsReferencedGeometry) Then
        m_value = Nothing
      End If
    End Sub

#Region " Casting and Converting "

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

    Public Overrides Overloads Function CastTo(Of Q)(ByRef target As Q) As Boolean
      Return MyBase.CastTo(Of Q)(target)
    End Function

#End Region

  End Class
End Namespace
