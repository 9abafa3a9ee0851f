' Point reference kinds in bands: 1 and 2 for a coordinate or an object, 10 to 12 curve-based, 20
' a surface parameter.
Imports GH_IO.Serialization

Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms


Namespace Grasshopper.Kernel.Types

  Public Enum EH_PointRefType
    unset = 0

    coordinate = 1
    point_object = 2

    curve_ratio = 10
    curve_dist_start = 11
    curve_dist_end = 12

    srf_param = 20
  End Enum

End Namespace
