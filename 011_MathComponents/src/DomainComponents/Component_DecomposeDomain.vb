' Splits a one-dimensional numeric domain into its start and end numbers. SolveInstance reads the
' interval and writes T0 and T1 as they are stored, so a decreasing domain from 5 to 2 yields
' Start 5 and End 2.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_DecomposeDomain
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Domain Components", "DomComp", "Decompose a numeric domain into its component parts.", "Math", "Domain")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_IntervalParam("Domain", "I", "Base domain")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Start", "S", "Start of domain")
      pManager.Register_DoubleParam("End", "E", "End of domain")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim I As GH_Interval = Nothing
      If Not DA.GetData(0, I) Then Return

      ' T0 and T1 are taken in stored order, not sorted into a minimum and a maximum.
      DA.SetData(0, I.Value.T0)
      DA.SetData(1, I.Value.T1)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_DecomposeInterval
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{825EA536-AEBB-41e9-AF32-8BAEB2ECB590}")
      End Get
    End Property

  End Class
End Namespace
