' Declares a contract for serializable transformations that can be reversed, duplicated, converted
' into a Rhino.Geometry.Transform matrix, and described by name and text.
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types.Transforms
  Public Interface ITransform
    Inherits GH_ISerializable

    Function Reverse() As ITransform
    Function ToMatrix() As Rhino.Geometry.Transform
    Overloads Function ToString() As String
    Function Duplicate() As ITransform
    ReadOnly Property Name() As String
  End Interface
End Namespace
