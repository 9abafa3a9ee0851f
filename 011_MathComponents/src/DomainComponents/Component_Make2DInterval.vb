' Combines two one-dimensional numeric domains into a single two-dimensional domain, taking U from
' input 0 and V from input 1. SolveInstance stops without output when either domain is missing or
' invalid, and otherwise wraps both intervals in a UVInterval.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_Make2DInterval
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Domain²", "Dom²", "Create a two-dimensional numeric domain from two 1D domains.", "Math", "Domain")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_IntervalParam("Domain U", "U", "Domain in {u} direction")
      pManager.Register_IntervalParam("Domain V", "V", "Domain in {v} direction")

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_2DIntervalParam("2D Domain", "I²", "Two dimensional numeric domain of {u} and {v}")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim u As GH_Interval = Nothing
      Dim v As GH_Interval = Nothing

      If Not DA.GetData(0, u) Then Return
      If Not DA.GetData(1, v) Then Return

      ' Both domains must be valid before the result is built, so one bad input leaves the output
      ' empty.
      If Not u.IsValid Then Return
      If Not v.IsValid Then Return

      ' Intervals are passed on in stored order, so a reversed U such as 1 to 0 stays reversed in
      ' the result.
      DA.SetData(0, New Types.UVInterval(u.Value, v.Value))

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Make2DInterval1
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{8555A743-36C1-42b8-ABCC-06D9CB94519F}")
      End Get
    End Property
  End Class
End Namespace
