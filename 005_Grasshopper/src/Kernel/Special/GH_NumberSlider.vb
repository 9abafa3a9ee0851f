Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  Partial Public Class GH_NumberSlider
    Inherits GH_Param(Of GH_Number)
    Implements IGH_StateAwareObject, IRcpAwareObject, IGH_InitCodeAware
#Region " Publishing "

    ''' <summary>
    ''' Represents the slider on the remote control panel. All behaviour comes from
    ''' RcpDocumentObjectItem.
    ''' </summary>
    Public Class GH_NumberSliderPublishProxy
      Inherits Grasshopper.GUI.RemotePanel.RcpDocumentObjectItem(Of GH_NumberSlider)

      Public Sub New(ByVal owner As GH_NumberSlider)
        MyBase.New(owner)
      End Sub

    End Class

#End Region
  End Class

End Namespace
