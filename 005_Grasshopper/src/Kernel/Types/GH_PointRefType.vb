' Ways a point can be referenced: by coordinates, by an object, by a position along a curve, or by
' a surface parameter.
Namespace Grasshopper.Kernel.Types
Public Enum GH_PointRefType
    coordinate = 1
    point_object = 2
    curve_ratio = 10
    curve_dist_start = 11
    curve_dist_end = 12
    srf_param = 20
  End Enum
End Namespace
