' Creates a one-dimensional numeric domain from a start value A and an end value B. SolveInstance
' reads both numbers and returns without output if either is missing or invalid. Otherwise it
' writes the interval from A to B.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_MakeDomain
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Domain", "Dom", "Create a numeric domain from two numeric extremes.", "Math", "Domain")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_DoubleParam("Domain start", "A", "Start value of numeric domain")
      pManager.Register_DoubleParam("Domain end", "B", "End value of numeric domain")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_IntervalParam("Domain", "I", "Numeric domain between {A} and {B}")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim a As GH_Number = Nothing
      Dim b As GH_Number = Nothing

      If Not DA.GetData(0, a) Then Return
      If Not DA.GetData(1, b) Then Return

      ' A number that fails its validity check stops the method before any interval is built.
      If Not a.IsValid Then Return
      If Not b.IsValid Then Return

      ' A and B keep their order, so A = 10 with B = 2 gives a decreasing domain from 10 to 2
      ' rather than from 2 to 10.
      DA.SetData(0, New GH_Interval(New Rhino.Geometry.Interval(a.Value, b.Value)))

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_MakeInterval1
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{D1A28E95-CF96-4936-BF34-8BF142D731BF}")
      End Get
    End Property

  End Class
End Namespace
