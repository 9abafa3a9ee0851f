' Tells listeners that a preview has expired, with a ForceRedraw flag fixed at construction.
Namespace Grasshopper.Kernel

#Region "Event Arguments"

  Public Class GH_PreviewExpiredEventArgs

    Inherits EventArgs

#Region "members"

    Protected m_redraw As Boolean = False

    Public Sub New(ByVal eForceRedraw As Boolean)

      m_redraw = eForceRedraw
    End Sub

#End Region

#Region "properties"

    Public ReadOnly Property ForceRedraw As Boolean
      Get
        Return m_redraw
      End Get
    End Property

#End Region
  End Class

#End Region

End Namespace
