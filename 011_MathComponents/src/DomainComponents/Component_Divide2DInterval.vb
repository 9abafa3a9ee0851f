' Cuts a two-dimensional domain into a grid of equal sub-domains. SolveInstance reads the domain
' and the two counts and rejects bad input. It then walks U in the outer loop and V in the inner
' loop, so the flat output list varies V fastest. Each cell's bounds come from fractions between 0
' and 1, which are mapped back into the domain with ParameterAt.
Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_Divide2DInterval
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Divide Domain²", "Divide", "Divides a two-dimensional domain into equal segments.", "Math", "Domain")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_2DIntervalParam("Domain", "I", "Base domain")
      pManager.Register_IntegerParam("U Count", "U", "Number of segments in {u} direction", 10)
      pManager.Register_IntegerParam("V Count", "V", "Number of segments in {v} direction", 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_2DIntervalParam("Segments", "S", "Individual segments")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
      Dim domain As UVInterval = Nothing
      Dim iCountU As Integer = -1
      Dim iCountV As Integer = -1

      If (Not DA.GetData(0, domain)) Then Return
      If (Not DA.GetData(1, iCountU)) Then Return
      If (Not DA.GetData(2, iCountV)) Then Return
      If (Not domain.IsValid) Then Return
      ' A count below one returns with no output. This also keeps the divisions below from ever
      ' dividing by zero.
      If (iCountU < 1 Or iCountV < 1) Then Return

      Dim lsDomains As New List(Of UVInterval)

      ' For column i, the fractions (i-1)/n and i/n give its start and end. With U from 0 to 10
      ' and n = 4, column 2 spans fractions 0.25 to 0.5, which is 2.5 to 5.
      For i As Integer = 1 To iCountU
        Dim u_start As Double = CType(i - 1, Double) / iCountU
        Dim u_end As Double = CType(i, Double) / iCountU

        Dim s0 As Double = domain.U.ParameterAt(u_start)
        Dim s1 As Double = domain.U.ParameterAt(u_end)

        ' The inner loop reuses s0 and s1 for every V row. U count 2 and V count 3 therefore give
        ' six cells in the order (u1,v1), (u1,v2), (u1,v3), (u2,v1), (u2,v2), (u2,v3).
        For j As Integer = 1 To iCountV
          Dim v_start As Double = CType(j - 1, Double) / iCountV
          Dim v_end As Double = CType(j, Double) / iCountV

          Dim t0 As Double = domain.V.ParameterAt(v_start)
          Dim t1 As Double = domain.V.ParameterAt(v_end)

          ' Neighbouring cells share exact boundary values, because the end fraction of one step
          ' equals the start fraction of the next.
          lsDomains.Add(New UVInterval(New Interval(s0, s1), New Interval(t0, t1)))
        Next
      Next

      DA.SetDataList(0, lsDomains)
    End Sub

    Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Divide2DInterval
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{75AC008B-1BC2-4edd-B967-667D628B9D24}")
      End Get
    End Property

  End Class
End Namespace
