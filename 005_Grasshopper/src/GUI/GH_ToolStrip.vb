' A ToolStrip that paints through the shared theme renderer and, while ClickThrough is on (its
' default), lets a click on an inactive window both activate the window and reach the clicked item
' instead of being swallowed.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports Grasshopper.GUI.Theme
Namespace Grasshopper.GUI

  <EditorBrowsable(EditorBrowsableState.Never), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1812")>
  Public Class GH_Toolstrip
    Inherits ToolStrip

#Region " Native constants "
    Private Shared WM_MOUSEACTIVATE As UInteger = &H21UI
    Private Shared MA_ACTIVATE As IntPtr = New IntPtr(1)
    Private Shared MA_ACTIVATEANDEAT As IntPtr = New IntPtr(2)
    Private Shared MA_NOACTIVATE As IntPtr = New IntPtr(3)
    Private Shared MA_NOACTIVATEANDEAT As IntPtr = New IntPtr(4)
#End Region

    Private m_clickthrough As Boolean = True

    Public Sub New()
      MyBase.New()
      Renderer = GH_ThemeRenderer.Instance
    End Sub
    Public Sub New(ParamArray items() As System.Windows.Forms.ToolStripItem)
      MyBase.New(items)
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

    <Diagnostics.DebuggerStepThrough()>
    Protected Overrides Sub WndProc(ByRef m As Message)
      MyBase.WndProc(m)

      ' The base handler has already filled m.Result, so only an answer of MA_ACTIVATEANDEAT,
      ' which activates but discards the click, is replaced by MA_ACTIVATE so the click is
      ' processed as well; other messages and results pass through unchanged.
      If m_clickthrough AndAlso m.Msg = WM_MOUSEACTIVATE AndAlso m.Result = MA_ACTIVATEANDEAT Then
        m.Result = MA_ACTIVATE
      End If
    End Sub

  End Class
End Namespace
