Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' This is the highest level Grasshopper interface for Field Elements.
  ''' A Field is a collection of sources of a continuous phenomena everywhere.
  ''' A good example of a continuous phenomena is gravity.
  ''' </summary>
  Public Interface IGH_FieldElement
    Inherits IGH_PreviewData, GH_ISerializable

    ''' <summary>
    ''' Provide a cloned copy.
    ''' </summary>
    ''' <returns></returns>
    Function Duplicate() As IGH_FieldElement

    ''' <summary>
    ''' Calculates the force/value of the field at a certain point.
    ''' For multiplicative fields (depending on the size of the object)
    ''' the result should be returned as the general force (e.g. N).
    ''' </summary>
    ''' <returns></returns>
    Function Force(location As Point3d) As Vector3d

    ''' <summary>
    ''' Allows Grasshopper to check if a Field's center is coincident with
    ''' a possible host for the Field.
    ''' </summary>
    ''' <param name="point"></param>
    ''' <param name="tolerance"></param>
    ''' <returns></returns>
    Function IsCoincident(point As Point3d, tolerance As Double) As Boolean

    Property IsLimited As Boolean
    Property Limits As Box
    ''' <summary>
    ''' The id of the element type, written with each element so it can be read back.
    ''' </summary>
    ReadOnly Property ElementGuid As Guid
  End Interface
End Namespace
