Imports System.Runtime.InteropServices
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  Friend Module BoxExtension

    ''' <summary>
    ''' Determines whether a box is degenerate (possibly to a plane, line or point).
    ''' </summary>
    ''' <param name="box">The Box to test.</param>
    ''' <param name="tolerance">
    ''' Tolerance to use when checking dimensions for degeneracy, which occurs when a dimension is less than or equal to the tolerance.
    ''' If tolerance is negative, a suitable tolerance for the input will be automatically computed.
    ''' </param>
    ''' <returns>Zero if the Box is not degenerate.
    ''' One if the Box has one degenerate dimension (it is planar).
    ''' Two if the box has two degenerate dimensions (it is a Line).
    ''' Three if the box has three degenerate dimensions (it is a point).
    ''' four if the box is invalid.</returns>
    Public Function IsDegenerated(box As Box, Optional tolerance As Double = RhinoMath.ZeroTolerance) As Integer

      ' Only invalid boxes are fully degenerated
      If Not box.IsValid Then Return 4

      ' Interval lengths are negative for decreasing intervals, hence Abs.
      Dim extent As New Vector3d(Math.Abs(box.X.Length), Math.Abs(box.Y.Length), Math.Abs(box.Z.Length))

      ' Example: extents 10, 5 and 0 with a negative tolerance give a tolerance of 10 ×
      ' SqrtEpsilon and a result of 1.
      If tolerance < 0 Then tolerance = extent.MaximumCoordinate * RhinoMath.SqrtEpsilon


      Dim degeneratedCount As Integer = 0

      If extent.X <= tolerance Then degeneratedCount += 1
      If extent.Y <= tolerance Then degeneratedCount += 1
      If extent.Z <= tolerance Then degeneratedCount += 1

      Return degeneratedCount
    End Function

    ''' <summary>
    ''' Try to convert a box to a geometric Extrusion.
    ''' </summary>
    ''' <param name="box">Box to convert.</param>
    ''' <param name="extrusion">When the method returns, receives an Extrusion or <see langword="Nothing"/>.</param>
    ''' <returns>True on success, False on failure.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function TryGetExtrusion(box As Box, <Out> ByRef extrusion As Extrusion) As Boolean
      ' Only boxes with at most one degenerate dimension can give an Extrusion. For other boxes
      ' ToGeometryBase returns a Point or LineCurve, which TryCast also rejects.
      extrusion = If(Not IsDegenerated(box) > 1, TryCast(ToGeometryBase(box), Extrusion), Nothing)
      Return extrusion IsNot Nothing
    End Function


#Region "not for public use"

    <System.Runtime.CompilerServices.Extension()>
    Friend Function ToGeometryBase(box As Box) As GeometryBase

      If Not box.IsValid Then

        Return Nothing

      End If

      Const tol As Double = RhinoMath.ZeroTolerance

      Dim degenerateX As Boolean = Math.Abs(box.X.Length) < tol
      Dim degenerateY As Boolean = Math.Abs(box.Y.Length) < tol
      Dim degenerateZ As Boolean = Math.Abs(box.Z.Length) < tol

      If degenerateX AndAlso degenerateY AndAlso degenerateZ Then

        ' When all three sizes are below ZeroTolerance, the box collapses to its centre point.
        Return New Rhino.Geometry.Point(box.PointAt(box.X.Mid, box.Y.Mid, box.Z.Mid))

      End If

      If (degenerateX AndAlso degenerateY) OrElse (degenerateY AndAlso degenerateZ) OrElse (degenerateZ AndAlso degenerateX) Then

        'line-segment
        If Not degenerateX Then

          ' The line runs through the middle of the collapsed directions. It takes the box
          ' interval as its domain, so parameters match box coordinates.
          Return New LineCurve(New Line(box.PointAt(0, 0.5, 0.5), box.PointAt(1, 0.5, 0.5))) With {.Domain = box.X}

        ElseIf Not degenerateY Then

          Return New LineCurve(New Line(box.PointAt(0.5, 0, 0.5), box.PointAt(0.5, 1, 0.5))) With {.Domain = box.Y}

        ElseIf Not degenerateZ Then

          Return New LineCurve(New Line(box.PointAt(0.5, 0.5, 0), box.PointAt(0.5, 0.5, 1))) With {.Domain = box.Z}

        Else

          Return Nothing

        End If
      End If

      If degenerateX OrElse degenerateY OrElse degenerateZ Then

        'rectangle
        box.RepositionBasePlane(box.Center)

        ' After repositioning, the origin sits at the centre and the intervals are measured from
        ' it. box is a local value copy, so the caller's box is untouched.
        Dim plane As Plane = box.Plane

        If degenerateZ Then

          ' Each plane is built so that its first two axes follow the two intervals passed with
          ' it.
          Return ExtrusionExtension.CreateExtrusion(New Plane(plane.Origin, plane.XAxis, plane.YAxis), box.X, box.Y)

        ElseIf degenerateY Then

          Return ExtrusionExtension.CreateExtrusion(New Plane(plane.Origin, plane.ZAxis, plane.XAxis), box.Z, box.X)

        ElseIf degenerateX Then

          Return ExtrusionExtension.CreateExtrusion(New Plane(plane.Origin, plane.YAxis, plane.ZAxis), box.Y, box.Z)

        Else

          Return Nothing

        End If
      End If

      box.RepositionBasePlane(box.Center)

      Dim _plane As Plane = box.Plane

      Dim polyline As New Polyline(5)

      ' This is a closed rectangle in plane coordinates. It starts and ends at the (T1, T1) corner
      ' and runs counterclockwise.
      polyline.Add(New Point3d(box.X.T1, box.Y.T1, 0))
      polyline.Add(New Point3d(box.X.T0, box.Y.T1, 0))
      polyline.Add(New Point3d(box.X.T0, box.Y.T0, 0))
      polyline.Add(New Point3d(box.X.T1, box.Y.T0, 0))
      polyline.Add(New Point3d(box.X.T1, box.Y.T1, 0))


      Using rect As PolylineCurve = polyline.ToPolylineCurve()


        ' Each segment's parameter span equals its side length, with the (T0, T0) corner at 0. For
        ' an X length of 4 and a Y length of 2 the parameters are -6, -2, 0, 4, 6.
        rect.SetParameter(0, -box.Y.Length - box.X.Length)
        rect.SetParameter(1, -box.Y.Length)
        rect.SetParameter(2, 0)
        rect.SetParameter(3, box.X.Length)
        rect.SetParameter(4, box.X.Length + box.Y.Length)

        Dim ext As New Extrusion()

        ' The path runs along the plane Z axis over box.Z, with the plane Y axis as up. The
        ' profile is capped, and the path direction takes box.Z as its domain. Any failed step
        ' returns Nothing.
        If ext.SetPathAndUp(_plane.Origin + _plane.ZAxis * box.Z.T0, _plane.Origin + _plane.ZAxis * box.Z.T1, _plane.YAxis) Then


          If ext.SetOuterProfile(rect, True) Then

            If ext.SetDomain(1, box.Z) Then

              Return ext

            End If
          End If
        End If

      End Using

      Return Nothing
    End Function

#End Region

  End Module

End Namespace
