' Builds a two-dimensional numeric domain from four numbers, the lower and upper limits in U and
' in V. Every input has a default, so with nothing wired the result is the unit square, 0 to 1 in
' both directions. SolveInstance reads the four numbers, returns early if any is missing or
' invalid, and pairs them into two intervals.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_Make2DInterval_Numeric
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Domain²", "Dom²", "Create a two-dimensinal numeric domain from four numbers.", "Math", "Domain")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      ' Defaults apply per input, so supplying only U max = 5 gives U from 0 to 5 and V from 0 to
      ' 1.
      pManager.Register_DoubleParam("U min", "U0", "Lower limit of domain in {u} direction", 0.0)
      pManager.Register_DoubleParam("U max", "U1", "Upper limit of domain in {u} direction", 1.0)

      pManager.Register_DoubleParam("V min", "V0", "Lower limit of domain in {v} direction", 0.0)
      pManager.Register_DoubleParam("V max", "V1", "Upper limit of domain in {v} direction", 1.0)


    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_2DIntervalParam("2D Domain", "I²", "Two dimensional numeric domain of {u} and {v}")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim u0 As GH_Number = Nothing
      Dim u1 As GH_Number = Nothing
      Dim v0 As GH_Number = Nothing
      Dim v1 As GH_Number = Nothing


      If Not DA.GetData(0, u0) Then Return
      If Not DA.GetData(1, u1) Then Return
      If Not DA.GetData(2, v0) Then Return
      If Not DA.GetData(3, v1) Then Return

      ' Each of the four numbers must pass its validity check, and a single failure leaves the
      ' output empty.
      If Not u0.IsValid Then Return
      If Not u1.IsValid Then Return
      If Not v0.IsValid Then Return
      If Not v1.IsValid Then Return

      ' Limits are not sorted, so U min 3 with U max 1 produces a U interval running from 3 down
      ' to 1.
      DA.SetData(0, New Types.UVInterval(New Rhino.Geometry.Interval(u0.Value, u1.Value), New Rhino.Geometry.Interval(v0.Value, v1.Value)))

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Make2DInterval_Numeric
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{9083B87F-A98C-4e41-9591-077AE4220B19}")
      End Get
    End Property
  End Class
End Namespace
