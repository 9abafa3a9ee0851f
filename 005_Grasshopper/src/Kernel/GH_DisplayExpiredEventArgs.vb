Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Event information for when the Display indicates any change to the document's expire list.
  ''' </summary>
  Public Class GH_DisplayExpiredEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Protected, so subclasses may still change it after construction; ForceRedraw being ReadOnly
    ''' only stops outside callers.
    ''' </summary>
    Protected m_redraw As Boolean = False
    ''' <summary>
    ''' Force the viewports to redraw even though geometry on the display may not have expired.
    ''' </summary>
    Public ReadOnly Property ForceRedraw As Boolean
      Get
        Return m_redraw
      End Get
    End Property

    ''' <summary>
    ''' Create a new event information structure.
    ''' </summary>
    ''' <param name="eForceRedraw">True if viewport should redraw, false if geometry must actually expire before redraw occurs.</param>
    Public Sub New(eForceRedraw As Boolean)
      ' No parameterless constructor exists, so every raiser must choose the flag explicitly.
      m_redraw = eForceRedraw
    End Sub
  End Class


End Namespace
