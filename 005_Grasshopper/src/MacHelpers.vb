Imports System.Runtime.InteropServices

Namespace Grasshopper
  Friend Module MacHelpers
    ''' <summary>
    ''' Selectors are created once here and shared by the helpers and their callers.
    ''' </summary>
    Public selCopy As New ObjCRuntime.Selector("copy:")
    Public selCut As New ObjCRuntime.Selector("cut:")
    Public selPaste As New ObjCRuntime.Selector("paste:")
    Public selSelectAll As New ObjCRuntime.Selector("selectAll:")
    Public selDelete As New ObjCRuntime.Selector("delete:")
    Public selIsOperatingSystemAtLeastVersion As New ObjCRuntime.Selector("isOperatingSystemAtLeastVersion:")

    ''' <summary>
    ''' On Mac OS we need to propagate clipboard operations (Copy, Cut, Paste, Select All) to the first responder in the current window.
    ''' </summary>
    ''' <param name="selector"></param>
    ''' <returns></returns>
    Public Function PromptFirstResponder(ByVal selector As ObjCRuntime.Selector) As Boolean
      ' Only the key window is consulted; with no key window nothing is sent and False is
      ' returned.
      Dim win = AppKit.NSApplication.SharedApplication.KeyWindow()
      If win IsNot Nothing Then
        Dim responder = win.FirstResponder
        If responder IsNot Nothing AndAlso responder.RespondsToSelector(selector) Then
          ' The current event is passed as the sender. A zero delay still queues the call on the
          ' run loop, so True means it was dispatched, not that it finished.
          responder.PerformSelector(selector, AppKit.NSApplication.SharedApplication.CurrentEvent, 0)
          Return True
        End If
      End If
      Return False
    End Function

    ' Windows.VisualBasic has a native implementation of this method.
    ' However System.Environment.OSVersion, which is implemented with this call, returns the wrong version on Big Sur.
    ' We need to be using NSProcessInfo.IsOperatingSystemAtLeastVersion to work around that.

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NSOperatingSystemVersion
      ''' <summary>
      ''' Must stay three 64-bit fields in this order to match the native struct passed by value.
      ''' </summary>
      Public Major As ULong
      Public Minor As ULong
      Public PatchVersion As ULong
    End Structure

    ''' <summary>
    ''' Declared with this exact signature so the version struct is marshaled by value as the
    ''' selector expects.
    ''' </summary>
    <DllImport("/usr/lib/libobjc.dylib", EntryPoint:="objc_msgSend")>
    Private Function bool_objc_msgSend_NSOperatingSystemVersion(ByVal receiver As IntPtr, ByVal selector As IntPtr, ByVal arg1 As NSOperatingSystemVersion) As Boolean
    End Function

    Public Function IsOperatingSystemAtLeastVersion(processInfo As Foundation.NSProcessInfo, version As NSOperatingSystemVersion) As Boolean
      ' When the process info does not respond to the selector, the result is False.
      If processInfo.RespondsToSelector(selIsOperatingSystemAtLeastVersion) AndAlso bool_objc_msgSend_NSOperatingSystemVersion(processInfo.Handle, selIsOperatingSystemAtLeastVersion.Handle, version) Then
        Return True
      End If
      Return False
    End Function
  End Module

End Namespace
