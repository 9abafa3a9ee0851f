' Splits one two-dimensional numeric domain into its two one-dimensional domains, sending U to
' output 0 and V to output 1. SolveInstance exits without output when no domain arrives or when
' the domain reports itself invalid.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_Decompose2DInterval
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the Decompose 2D Interval class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Domain² Components", "Dom", "Decompose a two-dimensional numeric domain into separate domains", "Math", "Domain")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_2DIntervalParam("Domain", "I", "Base domain")
    End Sub
    ''' <summary>
    ''' Registers all the output parameters.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_IntervalParam("U component", "U", "{u} component of domain")
      pManager.Register_IntervalParam("V component", "V", "{v} component of domain")

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim I As GH_Interval2D = Nothing
      If Not DA.GetData(0, I) Then Return
      ' An invalid domain leaves both outputs empty rather than passing unusable intervals on.
      If Not I.IsValid Then Return

      ' Output order follows registration: index 0 receives U and index 1 receives V.
      DA.SetData(0, I.Value.U)
      DA.SetData(1, I.Value.V)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_Decompose2DInterval
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{F0ADFC96-B175-46a6-80C7-2B0EE17395C4}")
      End Get
    End Property

  End Class
End Namespace
