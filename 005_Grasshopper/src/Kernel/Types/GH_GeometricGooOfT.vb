Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types
Partial Public MustInherit Class GH_GeometricGoo(Of T)
  Inherits GH_Goo(Of T)
  Implements IGH_GeometricGoo

  Protected m_reference As Guid = Guid.Empty

  Protected Sub New()
  End Sub
  Protected Sub New(internal_data As T)
    MyBase.New(internal_data)
  End Sub

#Region "geometry"
  Public MustOverride Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
  Public MustOverride ReadOnly Property Boundingbox As BoundingBox Implements IGH_GeometricGoo.Boundingbox
  Public MustOverride Function GetBoundingBox(xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
  Public MustOverride Function Transform(xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
  Public MustOverride Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
#End Region

#Region "casting"
  Public Overrides Function Duplicate() As IGH_Goo
    ' Subclasses override either this or DuplicateGeometry. If DuplicateGeometry calls Duplicate
    ' without Duplicate being overridden, the two recurse endlessly.
    Return DuplicateGeometry()
  End Function

  Public Overrides Function EmitProxy() As IGH_GooProxy
    ' By default geometry offers no property-grid proxy.
    Return Nothing
  End Function
#End Region

#Region "casting helpers"
  ''' <summary>
  ''' The last try of CastFrom, for geometry that is not a T. Types that can take other geometry
  ''' override it; by default nothing converts.
  ''' </summary>
  Protected Overridable Function CastFromConvertible(geo As GeometryBase) As Boolean
    Return False
  End Function
#End Region

#Region "properties"

  Public Overrides ReadOnly Property IsValid() As Boolean
    Get
      ' Geometry is valid when it is present and, for host geometry, valid itself.
      If m_value Is Nothing Then Return False
      Dim geo As GeometryBase = TryCast(m_value, GeometryBase)
      If geo IsNot Nothing Then Return geo.IsValid
      Return True
    End Get
  End Property

  Public Overrides Property Value() As T
    Get
      Return m_value
    End Get
    Set(Value As T)
      ' A duplicate is stored so later edits to the caller's geometry never reach this holder. The
      ' reference is dropped because the value no longer matches any document object.
      m_value = GH_Convert.DuplicateGeometry(Value)
      ReferenceID = Nothing  'Any reference must also be removed
    End Set

  End Property

  Public Overridable Property ReferenceID As Guid Implements IGH_GeometricGoo.ReferenceID
    Get
      Return m_reference
    End Get
    Set(Value As Guid)
      m_reference = Value
    End Set
  End Property

  Public Overridable ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
    Get
      ' A reference exists exactly when the id is not Guid.Empty.
      Return (ReferenceID <> Guid.Empty)
    End Get
  End Property

  Public Overridable ReadOnly Property IsGeometryLoaded() As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
    Get
      Return (m_value IsNot Nothing)
    End Get
  End Property

  Public Overridable Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
    ' Subclasses that support loading override this; the base has nothing to load. The document
    ' overload forwards here and ignores the document.
    Return True
  End Function

  Public Overridable Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
    Return LoadGeometry()
  End Function

  Public Overridable Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
    ' Only referenced geometry is dropped, since it can be loaded again from its document.
    If IsReferencedGeometry Then m_value = Nothing
  End Sub

#End Region

#Region "input and casting"
  ''' <summary>
  ''' Attempt to cast the provided object to a value of type T.
  ''' </summary>
  ''' <param name="source"></param>
  ''' <returns></returns>
  Public Overrides Function CastFrom(source As [Object]) As Boolean
    If (source Is Nothing) Then Return False

    '--------------------------------------------------
    ' Test for explicit casting
    '--------------------------------------------------

    If (TypeOf source Is T) Then
      ' An exact T is stored as a duplicate, so the source stays independent.
      m_value = GH_Convert.DuplicateGeometry(DirectCast(source, T))
      Return True
    End If

    '--------------------------------------------------
    ' Test for references
    '--------------------------------------------------

    'No default behaviour here, existing explicit and implicit casting rules must be used.

    '--------------------------------------------------
    ' Test for implicit casting
    '--------------------------------------------------

    Dim geo As GeometryBase = Nothing
    If GH_Convert.ToGeometryBase(source, geo) Then

      ' A converted geometry that isn't a T gets one last try through CastFromConvertible.
      If (TypeOf geo Is T) Then
        m_value = DirectCast(CObj(geo), T)
        Return True
      End If

      'return cast conversion, failing that.
      Return CastFromConvertible(geo)
    End If
    Return False
  End Function
  Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
    Return MyBase.CastTo(Of Q)(target)
  End Function
#End Region
End Class


Partial Public Class GH_Curve
  Inherits GH_GeometricGoo(Of Rhino.Geometry.Curve)
  Implements IGH_BakeAwareData
  Implements IGH_PreviewData
  Implements IGH_GeometricGooWithObjRef

End Class


Partial Public Class GH_Extrusion
  Inherits GH_GeometricGoo(Of Rhino.Geometry.Extrusion)
  Implements IGH_BakeAwareData
  Implements IGH_PreviewData
  Implements IGH_GeometricGooWithObjRef
  Implements IGH_PreviewMeshData
  Implements IGH_RenderAwareData

End Class

End Namespace
