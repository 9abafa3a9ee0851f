' Accepts a picked Rhino object only when its geometry is of the dimension type T1; the other
' arguments do not affect the result.
Imports Rhino.Geometry
Imports Grasshopper.Rhinoceros.Annotations

Namespace Grasshopper.Getters
    Friend Class GH_DimensionGetter

        Private Function FilterDimension(Of T0 As GH_Dimension, T1 As Dimension)(o As Rhino.DocObjects.RhinoObject, g As GeometryBase, ci As ComponentIndex) As Boolean
            Return TypeOf g Is T1
        End Function

    End Class
End Namespace
