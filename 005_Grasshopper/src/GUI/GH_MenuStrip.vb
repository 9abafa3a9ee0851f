Imports System.ComponentModel
Imports Grasshopper.GUI.Theme

Namespace Grasshopper.GUI
  ''' <summary>
  ''' The main menu of the editor. With ClickThrough set, a click on the menu of an inactive window
  ''' both activates the window and opens the menu.
  ''' </summary>
  Public Class GH_MenuStrip
    Inherits MenuStrip

    Private Shared ReadOnly WM_MOUSEACTIVATE As Integer = &H21
    Private Shared ReadOnly MA_ACTIVATE As IntPtr = New IntPtr(1)
    Private Shared ReadOnly MA_ACTIVATEANDEAT As IntPtr = New IntPtr(2)

    Private m_clickthrough As Boolean = True

    Public Sub New()
      Renderer = GH_ThemeRenderer.Instance
    End Sub

    <Category("Behavior")>
    Public Property ClickThrough As Boolean
      Get
        Return m_clickthrough
      End Get
      Set(ByVal value As Boolean)
        m_clickthrough = value
      End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
      MyBase.WndProc(m)
      If m_clickthrough AndAlso m.Msg = WM_MOUSEACTIVATE AndAlso m.Result = MA_ACTIVATEANDEAT Then
        m.Result = MA_ACTIVATE
      End If
    End Sub
  End Class
End Namespace
