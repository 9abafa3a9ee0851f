' Divides a one-dimensional domain into a chosen number of equal consecutive segments.
' SolveInstance reads the domain and the count as goo, rejects invalid or non-positive input, then
' builds one interval per step. Each interval's bounds come from evenly spaced fractions mapped
' into the domain, and the list is written as a whole.
Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_DivideInterval
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Divide Domain", "Div", "Divide an domain into equal segments.", "Math", "Domain")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_IntervalParam("Domain", "I", "Base domain")
      pManager.Register_IntegerParam("Count", "C", "Number of segments", 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_IntervalParam("Segments", "S", "Division segments")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
      Dim domain As GH_Interval = Nothing
      Dim count As GH_Integer = Nothing

      If (Not DA.GetData(0, domain)) Then Return
      If (Not DA.GetData(1, count)) Then Return
      If (Not domain.IsValid) Then Return
      ' A count below one returns without output, which also protects the divisions in the loop
      ' from a zero divisor.
      If (count.Value < 1) Then Return

      Dim iDecompositions As Integer = count.Value
      Dim lsDomains As New List(Of GH_Interval)

      For i As Integer = 1 To iDecompositions
        ' k and l are the start and end fractions of segment i. With domain 10 to 20 and count 5,
        ' segment 3 uses k = 0.4 and l = 0.6, giving 14 to 16.
        Dim k As Double = CType(i - 1, Double) / iDecompositions
        Dim l As Double = CType(i, Double) / iDecompositions

        ' ParameterAt keeps the domain's direction, so a reversed domain from 20 to 10 produces
        ' reversed segments, starting with 20 to 18.
        Dim t0 As Double = domain.Value.ParameterAt(k)
        Dim t1 As Double = domain.Value.ParameterAt(l)

        lsDomains.Add(New GH_Interval(New Interval(t0, t1)))
      Next

      DA.SetDataList(0, lsDomains)
    End Sub

    Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_DivideInterval
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{75EF4190-91A2-42d9-A245-32A7162B0384}")
      End Get
    End Property

  End Class
End Namespace
