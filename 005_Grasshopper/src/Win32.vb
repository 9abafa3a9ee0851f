' Wraps Rhino's main window handle as an IWin32Window so it can own dialogs, creating the wrapper
' once and caching it.
Imports System
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows.Forms

Namespace Grasshopper
Friend Class Win32
    Implements IWin32Window
  Private ReadOnly m_handle As IntPtr

  Private Sub New(ByVal handle As IntPtr)
    m_handle = handle
  End Sub

  Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
    Get
      Return m_handle
    End Get
  End Property

  Private Shared g_the_window As Win32

  Public Shared Function MainRhinoWindow() As IWin32Window
    ' A zero handle leaves the cache empty, so this call returns Nothing and the next call tries
    ' again.
    If g_the_window Is Nothing Then
      Dim handle As IntPtr = Rhino.RhinoApp.MainWindowHandle()
      If handle <> IntPtr.Zero Then
        g_the_window = New Win32(handle)
      End If
    End If

    Return g_the_window
  End Function
End Class
End Namespace
