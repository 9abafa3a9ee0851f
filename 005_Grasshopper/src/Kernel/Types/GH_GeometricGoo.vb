#Region " Usings "

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel

#End Region

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a basic traits for all Geometric Grasshopper Types (Geometry, GeometryBase, etc).
  ''' </summary>
  ''' <typeparam name="T">The Type of the Nested Value.</typeparam>
  ''' <since>5.0</since>
  Partial Public MustInherit Class GH_GeometricGoo(Of T)
    Inherits Types.GH_Goo(Of T)
    Implements IGH_GeometricGoo

#Region " Constructors "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    ''' <since>5.0</since>
    Protected Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Nested constructor.
    ''' </summary>
    ''' <since>5.0</since>
    Protected Sub New(internal_data As T)
      MyBase.New(internal_data)
    End Sub

#End Region

#Region " IGH_Goo Overrides"

    ''' <summary>
    ''' Duplicate this instance.
    ''' </summary>
    ''' <returns>An exact duplicate of this instance.</returns>
    ''' <since>5.0</since>
    Public Overrides Function Duplicate() As IGH_Goo
      ' Derived classes only need to override DuplicateGeometry to support both duplication paths.
      Return DuplicateGeometry()
    End Function

    ''' <since>5.0</since>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return MyBase.EmitProxy()
    End Function

#End Region

#Region " IGH_GeometricGoo Implementation "

    ''' <summary>
    ''' Gets a value indicating whether or not this instance contains
    ''' valid geometric data. Typically, if a class contains null
    ''' geometric data, then the instance is not valid.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides ReadOnly Property IsValid As Boolean Implements IGH_GeometricGoo.IsValid
      Get
        ' This returns True even when the value is Nothing. Derived classes that can be empty must
        ' override it.
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the value contained within this class.
    ''' </summary>
    ''' <since>5.0</since>
    Public Overrides Property Value As T
      Get
        Return MyBase.Value
      End Get
      Set(value As T)
        MyBase.Value = value
      End Set
    End Property

    Public Overridable Property ReferenceID As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        ' The base has no storage for a reference: the getter always returns Guid.Empty and the
        ' setter ignores its value, so IsReferencedGeometry stays False unless this is overridden.
        Return Guid.Empty
      End Get
      Set(value As Guid)
      End Set
    End Property

    Public Overridable ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        Return Not ReferenceID.Equals(Guid.Empty)
      End Get
    End Property

    Public Overridable ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        ' Geometry without a reference is held in memory, so it always counts as loaded.
        Return True
      End Get
    End Property

    Public Overridable Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      ' This resolves against the active Rhino document.
      Return LoadGeometry(Instances.ActiveRhinoDoc)
    End Function

    Public Overridable Function LoadGeometry(doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      Return True
    End Function

    Public Overridable Sub ClearCaches()
      ' Only referenced geometry is dropped, because it can be reloaded from the document. An
      ' embedded value is the only copy and is kept.
      If IsReferencedGeometry Then
        Me.m_value = Nothing
      End If
    End Sub

#End Region

#Region " To and From Casting "

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

    Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
      Return MyBase.CastTo(Of Q)(target)
    End Function

#End Region

  End Class


End Namespace
