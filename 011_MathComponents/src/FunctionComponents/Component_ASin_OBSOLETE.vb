Imports Grasshopper.Kernel

Namespace FunctionComponents
  ''' <summary>
  ''' Supplies the arcsine calculation that Component_AbstractFunction runs through the
  ''' PerformOperation override below.
  ''' </summary>
  Public Class Component_ASin_OBSOLETE
    Inherits Component_AbstractFunction

    Public Sub New()
      MyBase.New("ArcSine", "ASin", "Compute the angle whose sine is the specified number.", "Scalar", "Trig")
    End Sub

    Protected Overrides Function PerformOperation(ByVal x As Double) As Double
      ' Inputs within 0.001 beyond ±1 are clamped, so 1.0005 returns pi/2 instead of NaN. Farther
      ' outside, NaN leaves the output empty. Results are radians.
      If (x < -1.0 AndAlso Math.Abs(-1.0 - x) < 0.001) Then Return Math.Asin(-1.0)
      ' Inputs at least 0.001 past 1, such as 1.002, skip the clamp, reach Math.Asin and yield
      ' NaN.
      If (x > 1.0 AndAlso Math.Abs(x - 1.0) < 0.001) Then Return Math.Asin(1.0)
      Return Math.Asin(x)
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps the component off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ASin
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Saved definitions find this component by this GUID, so changing it would stop them
        ' loading it.
        Return New System.Guid("{22BBA82D-32E8-448c-A59C-F054C8843EE3}")
      End Get
    End Property
  End Class
End Namespace
