Namespace Grasshopper.Kernel.Geometry
	Public Enum LineX
		None
		Parallel
		Coincident
		Point
	End Enum

	''' <summary>
	''' The values follow the alignment: 1 parallel, 0 divergent, -1 antiparallel.
	''' </summary>
	Public Enum Parallax
		Parallel = 1
		Divergent = 0
		AntiParallel = -1
	End Enum

	Public Enum Containment
		none = 0
		inside = 1
		coincident = 2
		outside = 3
	End Enum

	''' <summary>
	''' Left is negative and Right positive, so the values order as left, coincident, right.
	''' </summary>
	Public Enum Side2
		Left = -1
		Coincident = 0
		Right = 1
	End Enum

	Public Enum LineCircleX
		None
		Tangent
		Secant
	End Enum

	Friend Enum GH_SegmentType
		None = 0
		Line = 1
		Arc = 2
		Spline = 3
	End Enum

	''' <summary>
	''' Curve offset corner handling mode.
	''' </summary>
	Public Enum GH_CurveOffsetCorner
		''' <summary>
		''' Use chamfers to connect offset curve segments.
		''' </summary>
		Chamfer = 0
		''' <summary>
		''' Connect offset curves utilising only the intersection point.
		''' </summary>
		Sharp = 1
		''' <summary>
		''' Use filleted corners to connect offset curves.
		''' </summary>
		Fillet = 2
	End Enum
End Namespace
