' Linearly rescales a single number from a source domain into a target domain. SolveInstance reads
' the value and both domains, each of which defaults to 0 to 1, and stops if any of them is
' missing or invalid. A degenerate domain maps the value to the target midpoint. Otherwise the
' value's fraction along the source is applied along the target.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports Rhino.Geometry

Namespace DomainComponents
    Public Class Component_RemapNumbers
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Remap Numbers", "ReMap", "Remap numbers into a new numeric domain", "Math", "Domain")
        End Sub
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.primary

            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{FA314286-867B-41fa-A7F6-3F474197BB81}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_RemapNumbers
            End Get
        End Property


        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.Register_DoubleParam("Values", "V", "Values to remap")
            pManager.Register_IntervalParam("Source", "S", "Optional source domain.", New Interval(0, 1))
            pManager.Register_IntervalParam("Target", "T", "Target domain", New Interval(0, 1))

        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.Register_DoubleParam("Result", "R", "Remapped numbers.")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)


            'Inputs
            Dim value As Double = Double.NaN
            Dim src As Interval = Rhino.Geometry.Interval.Unset
            Dim trg As Interval = Rhino.Geometry.Interval.Unset

            If Not DA.GetData(0, value) Then Return

            If Not DA.GetData(1, src) Then Return
            If Not DA.GetData(2, trg) Then Return

            ' NaN, infinite or unset values are dropped before any arithmetic takes place.
            If Not Rhino.RhinoMath.IsValidDouble(value) Then Return

            If Not trg.IsValid Then Return
            If Not src.IsValid Then Return

            ' A singleton source would mean dividing by a zero length, so both singleton cases
            ' return the target midpoint. A target of 4 to 4 gives 4, and a source of 2 to 2 with
            ' a target of 0 to 10 gives 5.
            If src.IsSingleton OrElse trg.IsSingleton Then
                DA.SetData(0, trg.Mid)
                Return
            End If

            'Map the value to 0 .. 1.0, based on the segment
            Dim pv As Double = (value - src.T0) / src.Length
            'Map the ratio into the target domain
            value = trg.T0 + (pv * trg.Length)

            ' Values outside the source are extrapolated, not clamped. With source 0 to 10 and
            ' target 0 to 1, value 5 gives 0.5 and value 15 gives 1.5. Because length is T1 minus
            ' T0, a reversed domain flips the direction of the mapping.
            DA.SetData(0, value)

        End Sub

    End Class
End Namespace
