' Carries a normal and a selected preview colour as event data, set once by the constructor and
' afterwards only readable through two properties.
Namespace Grasshopper.GUI
  Public Class GH_PreviewSettingsChangedEventArgs
    Inherits EventArgs

#Region "Members"
    Private m_normal As Color
    Private m_selected As Color
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Both colours are stored exactly as passed, with no checks or defaults applied.
    ''' </summary>
    Public Sub New(ByVal colNormal As Color, ByVal colSelected As Color)
      Me.m_normal = colNormal
      Me.m_selected = colSelected
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property NormalColour() As Color
      Get
        Return m_normal
      End Get
    End Property
    Public ReadOnly Property SelectedColour() As Color
      Get
        Return Me.m_selected
      End Get
    End Property
#End Region

  End Class

End Namespace
