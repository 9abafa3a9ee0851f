Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Goo that carries geometry, so it can be boxed, transformed and morphed. Transform and Morph
  ''' return an IGH_GeometricGoo instead of changing the caller's reference.
  ''' </summary>
  Public Interface IGH_GeometricGoo
    Inherits IGH_Goo

    ''' <summary>
    ''' Produce a geometric duplicate of this instance.
    ''' </summary>
    ''' <returns></returns>
    Function DuplicateGeometry() As IGH_GeometricGoo

    ''' <summary>
    ''' Get the bounding box of this instance based on its geometry.
    ''' </summary>
    ''' <param name="xform">Transform (if any) to be applied to the geometry. Pass Transform.Unset to produce a non-transformed bounding box.</param>
    ''' <returns>World axis-aligned bounding box.</returns>
    Function GetBoundingBox(xform As Transform) As BoundingBox

    ''' <summary>
    ''' Create a transformed version of this object.
    ''' </summary>
    ''' <param name="xform">Transform to apply.</param>
    ''' <returns>Transformed version of this object.</returns>
    Function Transform(xform As Transform) As IGH_GeometricGoo

    ''' <summary>
    ''' Create a morphed version of this object.
    ''' </summary>
    ''' <param name="xmorph">SpaceMorph to apply.</param>
    ''' <returns>Morphed version of this object.</returns>
    Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo

    ''' <summary>
    ''' If necessary, promote any referenced geometry to local geometry data.
    ''' This function will search for geometry in RhinoDoc.ActiveDoc.
    ''' </summary>
    ''' <returns>True on success, False on error.</returns>
    Overloads Function LoadGeometry() As Boolean

    ''' <summary>
    ''' If necessary, promote any referenced geometry to local geometry data.
    ''' This function will search for geometry in the given RhinoDoc.
    ''' </summary>
    ''' <param name="doc">The RhinoDoc where the geometry can be found.</param>
    ''' <returns>True on success, False on error.</returns>
    Overloads Function LoadGeometry(doc As RhinoDoc) As Boolean

    ''' <summary>
    ''' Discards any cached data held by the instance.
    ''' </summary>
    Sub ClearCaches()

    Property ReferenceID As Guid
    ReadOnly Property IsReferencedGeometry As Boolean
    ReadOnly Property IsGeometryLoaded As Boolean
    ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox
  End Interface

  ''' <summary>
  ''' Visible only inside this assembly, so outside implementers of IGH_GeometricGoo never need to
  ''' supply an ObjRef.
  ''' </summary>
  Friend Interface IGH_GeometricGooWithObjRef
    Inherits IGH_GeometricGoo
    ''' <summary>
    ''' Get the Rhino object reference for this geometry.
    ''' </summary>
    ''' <returns>Rhino object reference if possible, otherwise Nothing.</returns>
    Function GetObjRef() As ObjRef
  End Interface

End Namespace
