Namespace Grasshopper.Kernel.Special
  Partial Public Class GH_ValueTracker
    ''' <summary>
    ''' One sample of the recording: the time it was taken (in ticks) and the values of the
    ''' tracked numbers at that time, one per graph.
    ''' </summary>
    Public Class VT_DataPoint
      Friend m_time As Long
      Friend m_data As Double()
    End Class
  End Class
End Namespace
