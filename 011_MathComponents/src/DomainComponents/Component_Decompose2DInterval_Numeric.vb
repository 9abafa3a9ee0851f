' Splits a two-dimensional numeric domain into its four limits. Grasshopper calls the register
' methods to build one domain input and four number outputs, then calls SolveInstance for each
' data item. The output indices 0 to 3 used there must match the registration order: U min, U max,
' V min, V max.
Imports System

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_Decompose2DInterval_Numeric
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Domain² Components", "Dom", "Decompose a two-dimensional numeric domain into four numbers", "Math", "Domain")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_2DIntervalParam("Domain", "I", "Base domain")
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_DoubleParam("U min", "U0", "Lower limit of domain in {u} direction")
      pManager.Register_DoubleParam("U max", "U1", "Upper limit of domain in {u} direction")
      pManager.Register_DoubleParam("V min", "V0", "Lower limit of domain in {v} direction")
      pManager.Register_DoubleParam("V max", "V1", "Upper limit of domain in {v} direction")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
      Dim domain As GH_Interval2D = Nothing

      ' A missing or invalid domain returns before any SetData, so all four outputs stay empty for
      ' that item rather than holding zeros.
      If (Not DA.GetData(0, domain)) Then Return
      If (Not domain.IsValid) Then Return

      ' The limits are copied as stored, with no sorting, so a reversed U domain from 5 to 2
      ' yields U min 5 and U max 2.
      DA.SetData(0, New GH_Number(domain.Value.U0))
      DA.SetData(1, New GH_Number(domain.Value.U1))
      DA.SetData(2, New GH_Number(domain.Value.V0))
      DA.SetData(3, New GH_Number(domain.Value.V1))
    End Sub

    Public Overrides ReadOnly Property Exposure() As Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Decompose2DInterval_Numeric
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Saved definitions find this component by this GUID, so the value must stay fixed.
        Return New System.Guid("{47C30F9D-B685-4d4d-9B20-5B60E48D5AF8}")
      End Get
    End Property

  End Class
End Namespace
