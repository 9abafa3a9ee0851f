' Built-in expression-parser functions for lengths and distances, for building vectors, planes and
' complex numbers, and for n-ary aggregates (sum, product, and arithmetic, harmonic and geometric
' means) over GH_Variant arguments. Each class passes its name, signature text and description to
' GH_ParserFunction and overrides Run, which takes the argument list and returns one new
' GH_Variant. Run checks the argument count first, then branches on each argument's Type or
' IsNumeric to pick a computation, and throws GH_SignatureException or GH_SolverException when no
' branch fits. In the n-ary classes the first argument's type selects a helper, and that helper
' re-checks every argument, so mixed input fails inside its loop.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Expressions.Functions

  Friend Class FunctionLength
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionLength"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Length", "Length(x)", "Returns the magnitude of a vector or the number of characters in a string", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the Length(x) function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)

      ' A string gives its character count as an integer variant, so "abc" gives 3. A point is
      ' treated as a vector and gives its magnitude, so (3,4,0) gives 5.0.
      If args(0).Type = GH_VariantType.string Then
        Return New GH_Variant(args(0)._String.Length())
      ElseIf args(0).Type = GH_VariantType.point Then
        Return New GH_Variant(args(0)._Point.DistanceTo(Rhino.Geometry.Point3d.Origin))
      Else
        ' Any other type, plain numbers included, is reported with the full argument list and the
        ' friendly name.
        Throw New GH_SignatureException(args, MyBase.FriendlyName)
      End If
    End Function
#End Region

  End Class

  Friend Class FunctionDistance
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionDistance"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Distance", "Distance(x, y)", "Returns the distance (Pythagorean) between two numbers or vectors", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the Distance(x, y) function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2)

      ' Branch order matters: two doubles and two ints are matched first, so an all-integer call
      ' keeps an integer result. Distance(3, 7) returns the int 4, while a mix such as Distance(3,
      ' 7.5) falls through to the IsNumeric branch and returns the double 4.5.
      If args(0).Type = GH_VariantType.double AndAlso _
         args(1).Type = GH_VariantType.double Then
        Return New GH_Variant(Math.Abs(args(0)._Double - args(1)._Double))
      ElseIf args(0).Type = GH_VariantType.int AndAlso _
             args(1).Type = GH_VariantType.int Then
        Return New GH_Variant(Math.Abs(args(0)._Int - args(1)._Int))
      ElseIf args(0).IsNumeric AndAlso args(1).IsNumeric Then
        Return New GH_Variant(Math.Abs(args(0)._Double - args(1)._Double))
      ElseIf args(0).Type = GH_VariantType.point AndAlso _
             args(1).Type = GH_VariantType.point Then
        ' Two points give the Euclidean distance between them, so (0,0,0) and (3,4,0) give 5.
        Return New GH_Variant(args(0)._Point.DistanceTo(args(1)._Point))
      Else
        Throw New GH_SignatureException(args, MyBase.FriendlyName)
      End If
    End Function
#End Region

  End Class

  Friend Class FunctionDistanceMinkowski
    Inherits GH_ParserFunction

#Region " Initialization "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionDistanceMinkowski"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("MinkowskiDistance", "MinkowskiDistance(x, y, p)", "Returns the p-order Minkowski distance between two numbers or vectors", Nothing)
    End Sub

#End Region

#Region " Evaluation "

    ''' <summary>
    ''' Evaluates the MinkowskiDistance(x, y, p) function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2, 3)

      ' The order argument is optional; without it p stays 2, the Euclidean case.
      Dim p As Int32 = 2
      If args.Count = 3 Then
        If Not args(2).IsNumeric() Then _
             Throw New GH_SolverException(String.Format("Function {0} requires a numeric order parameter", Me.Name))
        ' The order is read through the integer accessor and anything below 1 is rejected next, so
        ' p is a positive integer by the time the powers are taken.
        p = args(2)._Int
        If p < 1 Then _
          Throw New GH_SolverException("Minkowski order must be larger than zero")
      End If

      ' For two numbers the sum has a single term, so (|x − y|^p)^(1/p) reduces to |x − y| for any
      ' p. For example, x = 2, y = 5, p = 3 gives 27^(1/3) = 3.
      If args(0).IsNumeric AndAlso args(1).IsNumeric Then
        Dim d2 As Double = Math.Pow(Math.Abs(args(0)._Double - args(1)._Double), p)
        Return New GH_Variant(Math.Pow(d2, (1.0# / p)))
      ElseIf args(0).Type = GH_VariantType.point AndAlso _
             args(1).Type = GH_VariantType.point Then
        Dim P1 As Rhino.Geometry.Point3d = args(0)._Point
        Dim P2 As Rhino.Geometry.Point3d = args(1)._Point

        ' Each coordinate difference is raised to p, the three are summed and the p-th root is
        ' taken. For (0,0,0) and (3,4,0), p = 2 gives (9 + 16 + 0)^0.5 = 5, and p = 1 gives the
        ' Manhattan sum 7.
        Dim dx As Double = Math.Pow(Math.Abs(P1.X - P2.X), p)
        Dim dy As Double = Math.Pow(Math.Abs(P1.Y - P2.Y), p)
        Dim dz As Double = Math.Pow(Math.Abs(P1.Z - P2.Z), p)

        Return New GH_Variant(Math.Pow(dx + dy + dz, 1.0# / p))
      Else
        Throw New GH_SignatureException(args, MyBase.FriendlyName)
      End If
    End Function

#End Region
  End Class

  Friend Class FunctionUnitize
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionUnitize"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Unitize", "[v]", "Returns a unit length vector", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the Unitize function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 1)
      Test_ParamType(args(0), GH_VariantType.point)

      ' Only a point variant reaches this line. Its coordinates are reused as a vector, scaled to
      ' unit length by Vector3d.Unitize, and the result is wrapped as a Vector3d rather than a
      ' point, so (3,4,0) becomes (0.6,0.8,0).
      Dim p = args(0)._Point
      Dim v As New Rhino.Geometry.Vector3d(p.X, p.Y, p.Z)
      v.Unitize()

      Return New GH_Variant(v)
    End Function

#End Region

  End Class

  Friend Class FunctionDefine
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionDefine"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Define", "{a,b[,c]}", "Create a new vector, plane or complex construct", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the Define function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      Test_ParamCount(args, 2, 3)

      ' Dispatch is on count first and then on argument types. Two points give a plane from an
      ' origin and a normal, a plane plus a point moves the plane, two numbers give a complex
      ' number, three points give a plane from an origin and two axis directions, and three
      ' numbers give a vector.
      Select Case args.Count
        Case 2
          ' The point and plane tests run before the numeric test, so a pair of points is matched
          ' as a plane definition first.
          If args(0).Type = GH_VariantType.point AndAlso args(1).Type = GH_VariantType.point Then
            Return Define_Plane_ON(args)
          ElseIf args(0).Type = GH_VariantType.plane AndAlso args(1).Type = GH_VariantType.point Then
            Return Define_Plane_PO(args)
          ElseIf args(0).IsNumeric AndAlso args(1).IsNumeric Then
            Return Define_Complex(args)
          Else
            ' An unmatched two-argument call raises the signature exception here, as an unmatched
            ' three-argument call does below.
            Throw New GH_SignatureException(args, Me.FriendlyName)
          End If

        Case 3
          If args(0).Type = GH_VariantType.point AndAlso args(1).Type = GH_VariantType.point AndAlso args(2).Type = GH_VariantType.point Then
            Return Define_Plane_OXY(args)
          ElseIf args(0).IsNumeric AndAlso args(1).IsNumeric AndAlso args(2).IsNumeric Then
            ' The vector is produced as a Point3d, the same form that Length, Distance and Unitize
            ' read through _Point.
            Return Define_Vector(args)
          End If

      End Select

      ' A three-argument call that matches neither form reaches this line after the Select.
      Throw New GH_SignatureException(args, Me.FriendlyName)
    End Function
#End Region

#Region " Helper functions "
    ''' <summary>
    ''' The first number becomes the real part and the second the imaginary part, so {3, 4} gives 3
    ''' + 4i.
    ''' </summary>
    Private Function Define_Complex(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim real As Double = args(0)._Double
      Dim imaginary As Double = args(1)._Double
      Return New GH_Variant(New Types.Complex(real, imaginary))
    End Function

    Private Function Define_Vector(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim x As Double = args(0)._Double
      Dim y As Double = args(1)._Double
      Dim z As Double = args(2)._Double
      Return New GH_Variant(New Rhino.Geometry.Point3d(x, y, z))
    End Function

    ''' <summary>
    ''' The plane's axes are kept and only its origin is replaced with the given point.
    ''' </summary>
    Private Function Define_Plane_PO(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim plane As Rhino.Geometry.Plane = args(0)._Plane
      Dim p3d As Rhino.Geometry.Point3d = args(1)._Point
      plane.Origin = p3d
      Return New GH_Variant(plane)
    End Function

    Private Function Define_Plane_ON(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim org As Rhino.Geometry.Point3d = args(0)._Point
      ' The second point is not a position on the plane but the normal direction; its coordinates
      ' become a vector. For example, {(0,0,0), (0,0,1)} gives a plane at the origin facing +Z.
      Dim normal3d As Rhino.Geometry.Point3d = args(1)._Point
      Dim normal As New Rhino.Geometry.Vector3d(normal3d.X, normal3d.Y, normal3d.Z)
      Dim plane As New Rhino.Geometry.Plane(org, normal)
      Return New GH_Variant(plane)
    End Function

    Private Function Define_Plane_OXY(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim org As Rhino.Geometry.Point3d = args(0)._Point
      Dim x As Rhino.Geometry.Point3d = args(1)._Point
      Dim y As Rhino.Geometry.Point3d = args(2)._Point
      ' Both the x and y points are used as direction vectors exactly as given, not as offsets
      ' from the origin. So {(5,5,0), (1,0,0), (0,1,0)} gives a plane at (5,5,0) with the world X
      ' and Y axes.
      Dim xt As New Rhino.Geometry.Vector3d(x.X, x.Y, x.Z)
      Dim yt As New Rhino.Geometry.Vector3d(y.X, y.Y, y.Z)
      Dim plane As New Rhino.Geometry.Plane(org, xt, yt)
      Return New GH_Variant(plane)
    End Function
#End Region

  End Class

  Friend Class FunctionNArySummation
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionNArySummation"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Sum", "∑(x[, y, z, …])", "Returns the sum of a set of numbers or vectors", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the Sum function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      If args.Count = 0 Then Throw New GH_SolverException(String.Format("Function {0} requires at least one parameter", FriendlyName))

      ' Because an empty list is rejected above, args(0) exists here. Only the first argument
      ' decides between the numeric and point paths; any other type fails below with that type
      ' named in the message.
      If args(0).IsNumeric Then
        Return Sum_Numbers(args)
      ElseIf args(0).Type = GH_VariantType.point Then
        Return Sum_Vectors(args)
      End If

      Throw New GH_SolverException(String.Format("Function {0} not defined for data of type {1}", FriendlyName, args(0).Type))
    End Function
#End Region


#Region " Helper functions "

    Protected Function Sum_Numbers(ByVal args As List(Of GH_Variant)) As GH_Variant
      ' Every argument, including the first, is tested again. All values accumulate as doubles, so
      ' Sum(1, 2, 3) returns the double 6 rather than an int.
      Dim dbl As Double = 0
      For Each gz As GH_Variant In args
        If gz.IsNumeric = False Then Throw New GH_SolverException(String.Format("Function {0} not defined for mixed data types", FriendlyName))
        dbl += gz._Double
      Next
      Return New GH_Variant(dbl)
    End Function

    Protected Function Sum_Vectors(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim x As Double = 0
      Dim y As Double = 0
      Dim z As Double = 0
      Dim pt As Rhino.Geometry.Point3d

      ' Vectors are summed per component, so (1,0,0) + (0,2,0) + (0,0,3) = (1,2,3). A non-point
      ' anywhere in the list aborts the whole sum.
      For Each gz As GH_Variant In args
        If gz.Type <> GH_VariantType.point Then Throw New GH_SolverException(String.Format("Function {0} not defined for mixed data types", FriendlyName))
        pt = gz._Point
        x += pt.X
        y += pt.Y
        z += pt.Z
      Next

      Return New GH_Variant(New Rhino.Geometry.Point3d(x, y, z))
    End Function

#End Region

  End Class

  Friend Class FunctionNAryProduct
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionNAryProduct"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Prod", "∏(x[, y, z, …])", "Returns the product of a set of numbers", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the Prod function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      If args.Count = 0 Then Throw New GH_SolverException(String.Format("Function {0} requires at least one parameter", FriendlyName))

      ' Unlike Sum, only numbers are accepted; a point as the first argument falls through to the
      ' type error below.
      If args(0).IsNumeric Then
        Return Prod_Numbers(args)
      End If

      Throw New GH_SolverException(String.Format("Function {0} not defined for data of type {1}", FriendlyName, args(0).Type))
    End Function
#End Region

#Region " Helper functions "
    Protected Function Prod_Numbers(ByVal args As List(Of GH_Variant)) As GH_Variant
      ' The running product starts at 1, so Prod(2, 3, 4) gives 24 as a double and a single
      ' argument returns its own value.
      Dim dbl As Double = 1
      For Each gz As GH_Variant In args
        If gz.IsNumeric = False Then Throw New GH_SolverException(String.Format("Function {0} not defined for mixed data types", FriendlyName))
        dbl *= gz._Double
      Next
      Return New GH_Variant(dbl)
    End Function
#End Region

  End Class

  Friend Class FunctionNAryMean
    Inherits GH_ParserFunction

#Region " Initialization "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionNAryMean"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Mean", "Ā(x[, y, z, …])", "Returns the mean (average) of a set of numbers, vectors or planes", Nothing)
    End Sub
#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the Mean function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      If args.Count = 0 Then Throw New GH_SolverException(String.Format("Function {0} requires at least one parameter", FriendlyName))

      ' The first argument selects one of three averaging paths: numbers, points or planes.
      If args(0).IsNumeric Then
        Return Mean_Numbers(args)
      ElseIf args(0).Type = GH_VariantType.point Then
        Return Mean_Vectors(args)
      ElseIf args(0).Type = GH_VariantType.plane Then
        Return Mean_Planes(args)
      End If

      Throw New GH_SolverException(String.Format("Function {0} not defined for data of type {1}", FriendlyName, args(0).Type))
    End Function
#End Region

#Region " Helper functions "

    Protected Function Mean_Numbers(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim dbl As Double = 0
      For Each gz As GH_Variant In args
        If gz.IsNumeric = False Then Throw New GH_SolverException(String.Format("Function {0} not defined for mixed data types", FriendlyName))
        dbl += gz._Double
      Next
      ' The result is the sum divided by the count, so Mean(1, 2, 6) = 9 / 3 = 3. When called from
      ' Run, args.Count is at least 1 because an empty list is rejected there.
      Return New GH_Variant(dbl / args.Count)
    End Function

    Protected Function Mean_Vectors(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim x As Double = 0
      Dim y As Double = 0
      Dim z As Double = 0
      Dim pt As Rhino.Geometry.Point3d

      For Each gz As GH_Variant In args
        If gz.Type <> GH_VariantType.point Then Throw New GH_SolverException(String.Format("Function {0} not defined for mixed data types", FriendlyName))
        pt = gz._Point
        x += pt.X
        y += pt.Y
        z += pt.Z
      Next

      ' Each component total is divided by the count, giving the centroid; (0,0,0) and (2,4,0)
      ' average to (1,2,0).
      Return New GH_Variant(New Rhino.Geometry.Point3d(x / args.Count, y / args.Count, z / args.Count))
    End Function

    Protected Function Mean_Planes(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim org = New Rhino.Geometry.Point3d(0, 0, 0)
      Dim xa As New Rhino.Geometry.Vector3d(0, 0, 0)
      Dim ya As New Rhino.Geometry.Vector3d(0, 0, 0)

      ' Origins, x-axes and y-axes are summed componentwise across all planes, and each total is
      ' divided by the count below.
      For Each gz As GH_Variant In args
        If gz.Type <> GH_VariantType.plane Then Throw New GH_SolverException(String.Format("Function {0} not defined for mixed data types", FriendlyName))
        Dim pl = gz._Plane
        org += pl.Origin
        xa += pl.XAxis
        ya += pl.YAxis
      Next

      org.X /= args.Count
      org.Y /= args.Count
      org.Z /= args.Count

      xa.X /= args.Count
      xa.Y /= args.Count
      xa.Z /= args.Count

      ya.X /= args.Count
      ya.Y /= args.Count
      ya.Z /= args.Count

      ' The plane is built from the averaged origin and the averaged axis vectors. Two planes at
      ' (0,0,0) and (2,0,0) with world axes give a plane at (1,0,0) with world axes.
      Dim pn As New Rhino.Geometry.Plane(org, xa, ya)
      Return New GH_Variant(pn)
    End Function

#End Region

  End Class

  Friend Class FunctionNAryHarmonicMean
    Inherits GH_ParserFunction

#Region " Initialization "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionNAryHarmonicMean"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("HMean", "Ū(x[, y, z, …])", "Returns the harmonic mean of a set of numbers", Nothing)
    End Sub

#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the HMean function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      If args.Count = 0 Then Throw New GH_SolverException(String.Format("Function {0} requires at least one parameter", FriendlyName))
      ' Only the first argument is checked here; the helper re-checks all of them.
      If Not args(0).IsNumeric Then Throw New GH_SolverException(String.Format("Function {0} only defined for numeric parameter", FriendlyName))

      Return HMean_Numbers(args)
    End Function

#End Region

#Region " Helper Functions "

    Protected Function HMean_Numbers(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim dbl As Double = 0
      For Each gz As GH_Variant In args
        If gz.IsNumeric = False Then Throw New GH_SolverException(String.Format("Function {0} only defined for numeric parameters", FriendlyName))
        ' Accumulates the reciprocal of each value; VB's / is floating-point division, so 1 / 4 is
        ' 0.25.
        dbl += (1 / gz._Double)
      Next
      ' Reciprocals that cancel exactly, such as those of 1 and -1, give a zero sum, which the
      ' next step would otherwise divide by.
      If dbl.Equals(0) Then Throw New GH_SolverException("Harmonic Mean equation is invalid because the sum of the reciprocals equals zero")
      ' The result is the count over the reciprocal sum, so HMean(1, 2, 4) = 3 / (1 + 0.5 + 0.25)
      ' = 3 / 1.75 ≈ 1.714.
      Return New GH_Variant(args.Count / dbl)
    End Function

#End Region

  End Class

  Friend Class FunctionNAryGeometricMean
    Inherits GH_ParserFunction

#Region " Initialization "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FunctionNAryGeometricMean"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New("GMean", "Ġ(x[, y, z, …])", "Returns the geometric mean of a set of numbers", Nothing)
    End Sub

#End Region

#Region " Evaluation "
    ''' <summary>
    ''' Evaluates the GMean function.
    ''' </summary>
    Public Overrides Function Run(ByVal args As List(Of GH_Variant)) As GH_Variant
      If args.Count = 0 Then Throw New GH_SolverException(String.Format("Function {0} requires at least one parameter", FriendlyName))
      If Not args(0).IsNumeric Then Throw New GH_SolverException(String.Format("Function {0} only defined for numeric parameter", FriendlyName))

      Return GMean_Numbers(args)
    End Function

#End Region

#Region " Helper Functions "

    Protected Function GMean_Numbers(ByVal args As List(Of GH_Variant)) As GH_Variant
      Dim dbl As Double = 1
      For Each gz As GH_Variant In args
        If gz.IsNumeric = False Then Throw New GH_SolverException(String.Format("Function {0} only defined for numeric parameters", FriendlyName))
        dbl *= gz._Double
      Next
      ' The result is the n-th root of the product, so GMean(2, 8) = 16^(1/2) = 4. Here 1 /
      ' args.Count is floating-point division, giving an exponent of 0.5 rather than 0. A negative
      ' product with a fractional exponent, as in GMean(-2, 8), gives NaN from Math.Pow.
      Return New GH_Variant(Math.Pow(dbl, (1 / args.Count)))
    End Function

#End Region

  End Class

End Namespace
