Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI.MRU
Public Class GH_TimeLine_old

  ''' <summary>
  ''' Appearance is set entirely in InitializeComponent.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call.
  End Sub

End Class
End Namespace
