' Computes the tangent of the input through the shared base class. This class replaces infinite
' results with the largest finite doubles and turns any exception into NaN, which the base class
' then drops.
Imports Grasshopper.Kernel

Namespace FunctionComponents
  Public Class Component_Tan_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("Tangent", "Tan", "Compute the tangent of an angle.", "Scalar", "Trig")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      Dim std_Result As Double = 0.0

      Try
        std_Result = Math.Tan(x)
        ' Infinity becomes Double.MaxValue. Double.MinValue is the most negative finite double, so
        ' negative infinity maps to minus MaxValue, and the result stays finite either way.
        If (Double.IsPositiveInfinity(std_Result)) Then Return Double.MaxValue
        If (Double.IsNegativeInfinity(std_Result)) Then Return Double.MinValue
        ' A NaN from Math.Tan, for example for an infinite input, is returned unchanged, so the
        ' output stays empty.
        Return std_Result
      Catch ex As Exception
        ' NaN is the base class's signal for an undefined result, so a caught exception leaves the
        ' output empty instead of stopping the component.
        Return Double.NaN
      End Try
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_Tan
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{002B2FEB-5D1B-41ea-913F-9F203C615792}")
      End Get
    End Property
  End Class
End Namespace
