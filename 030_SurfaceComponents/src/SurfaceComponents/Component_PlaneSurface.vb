' A Grasshopper component that builds a rectangular PlaneSurface from a base plane and two
' intervals along the plane's X and Y axes. With the defaults (WorldXY, -10 to 10 on both axes) it
' yields a 20 by 20 square centred on the world origin. The inputs are checked in order: presence,
' then validity, then non-zero size. Only the size check reports a warning.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Namespace SurfaceComponents.SurfaceComponents
  Public Class Component_PlaneSurface
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Plane Srf", "Plane", "Create a plane surface", "Surface", "Primitive")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      ' WorldXY is the default when nothing is connected.
      pManager.AddPlaneParameter("Plane", "P", "Surface base plane", GH_ParamAccess.item, Plane.WorldXY)
      pManager.AddIntervalParameter("X Size", "X", "Dimensions in X direction", GH_ParamAccess.item, New Interval(-10.0, 10.0))
      pManager.AddIntervalParameter("Y Size", "Y", "Dimensions in Y direction", GH_ParamAccess.item, New Interval(-10.0, 10.0))
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddSurfaceParameter("Plane", "P", "Resulting plane surface", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      'Declare variables
      Dim basePlane As Plane = Plane.Unset
      Dim xSize As Interval = Interval.Unset
      Dim ySize As Interval = Interval.Unset

      Dim srf As PlaneSurface

      If (Not DA.GetData(0, basePlane)) Then
        Return
      End If

      If (Not DA.GetData(1, xSize)) Then
        Return
      End If

      If (Not DA.GetData(2, ySize)) Then
        Return
      End If

      ' An invalid plane or interval ends the solve quietly, with no runtime message.
      If (Not basePlane.IsValid) Then
        Return
      End If

      If (Not xSize.IsValid) Then
        Return
      End If

      If (Not ySize.IsValid) Then
        Return
      End If

      ' Abs is used because a decreasing interval such as (5, -5) has a negative Length. An
      ' interval like (3, 3) has Length 0 and triggers the warning.
      If ((System.Math.Abs(xSize.Length) < 1.0E-12) Or (System.Math.Abs(ySize.Length) < 1.0E-12)) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Plane surface cannot be constructed with zero dimensions")
        Return
      End If

      ' The intervals are measured from the plane origin along its axes; X (0, 4) and Y (-1, 1)
      ' give a 4 by 2 rectangle starting at the origin.
      srf = New PlaneSurface(basePlane, xSize, ySize)
      DA.SetData(0, srf)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{439A55A5-2F9E-4f66-9DE2-32F24FEC2EF5}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_PlaneSurface
      End Get
    End Property
  End Class
End Namespace
