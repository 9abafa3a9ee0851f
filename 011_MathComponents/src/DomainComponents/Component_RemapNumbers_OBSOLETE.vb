' Remaps a whole list of numbers from a source domain into a target domain in one call, and is
' hidden from the toolbar. When the source is missing or invalid, the range of the input values
' becomes the source. SolveInstance then either fills every output with the target midpoint for
' degenerate domains, or applies the same linear rescaling to each item in place before writing
' the list.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
  Public Class Component_RemapNumbers_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Remap Numbers", "ReMap", "Remap numbers into a new numeric domain", "Math", "Domain")
    End Sub
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden

      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{9624AEEB-F2A1-49da-B1C7-8789DB217177}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Default_24x24_RemapNumbers
      End Get
    End Property


    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.Register_DoubleParam("Values", "V", "Values to remap", GH_ParamAccess.list)
      pManager.Register_IntervalParam("Source", "S", "Optional source domain. If left blank, the value range will be used.")
      pManager.Register_IntervalParam("Target", "T", "Target domain", New Interval(0, 1))
      ' Making the source optional lets SolveInstance fall back to the range of the values
      ' themselves.
      pManager.Param(1).Optional = True

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_DoubleParam("Result", "R", "Remapped numbers.")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim values As New List(Of Double)
      Dim src As Interval = Rhino.Geometry.Interval.Unset
      Dim trg As Interval = Rhino.Geometry.Interval.Unset

      If Not DA.GetDataList(0, values) Then Return

      ' The return value is not checked here: without a source, src stays Unset and fails the
      ' validity test below.
      DA.GetData(1, src)

      If Not DA.GetData(2, trg) Then Return

      If values.Count = 0 Then Return

      If Not trg.IsValid Then Return

      ' The fallback source spans the lowest to the highest input, so values 2, 4, 6 give a source
      ' of 2 to 6.
      If Not src.IsValid Then

        Dim lowdomain As Double = Double.MaxValue
        Dim highdomain As Double = Double.MinValue
        For index_inputs As Integer = 0 To values.Count - 1
          lowdomain = System.Math.Min(lowdomain, values(index_inputs))
          highdomain = System.Math.Max(highdomain, values(index_inputs))
        Next
        src = New Interval(lowdomain, highdomain)
      End If

      ' When all the values are equal, the fallback source is a singleton, so every output becomes
      ' the target midpoint.
      If src.IsSingleton OrElse trg.IsSingleton Then
        For index_inputs As Integer = 0 To values.Count - 1
          values(index_inputs) = trg.Mid
        Next

        DA.SetDataList(0, values)
        Return

      End If

      ' The reciprocal is computed once and then multiplied per item. With source 2 to 6 and
      ' target 0 to 1, value 4 gives (4 - 2) * 0.25 = 0.5.
      Dim srcMapLength As Double = 1.0 / src.Length
      Dim trgMapLength As Double = trg.Length
      Dim pv As Double

      For index_inputs As Integer = 0 To values.Count - 1

        pv = (values(index_inputs) - src.T0) * srcMapLength

        values(index_inputs) = trg.T0 + (pv * trgMapLength)

      Next

      DA.SetDataList(0, values)

    End Sub

  End Class
End Namespace
