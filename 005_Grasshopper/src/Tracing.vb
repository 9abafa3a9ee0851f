Option Compare Binary
Option Infer Off
Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Windows.Forms
Imports Rhino
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Namespace Grasshopper
''' <summary>
''' Provides tracing and debug capabilities to either the Rhino host
''' or Visual Studio's debug output console.
''' </summary>
Public NotInheritable Class Tracing
  Private Shared m_assertIgnoreTable As New SortedDictionary(Of Guid, Boolean)
  Private Shared m_debugLog As StreamWriter
  Private Shared m_debugLogBlockDepth As Integer = 0

  Private Sub New()
    'No objects are created from this static class
  End Sub

#Region "Assert"
  ''' <summary>
  ''' Throws an assertion pop-up unless the <paramref name="assert_id"/> was previously marked as 'ignored'.
  ''' </summary>
  ''' <param name="assert_id">Unique identifier, used for the 'ignore' marker and also for looking up the meaning of the assertion in the documentation.</param>
  ''' <exclude/>
  Public Shared Sub Assert(ByVal assert_id As Guid)
    Assert(assert_id, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Throws an assertion pop-up unless the <paramref name="assert_id"/> was previously marked as 'ignored'.
  ''' </summary>
  ''' <param name="assert_id">Unique identifier, used for the 'ignore' marker and also for looking up the meaning of the assertion in the documentation.</param>
  ''' <param name="message">Additional message to throw with the pop-up. This can be used to indicate 'why' the assertion happened and cannot be found easily in the documentation.</param>
  ''' <exclude/>
  Public Shared Sub Assert(ByVal assert_id As Guid, ByVal message As String)
    Assert(assert_id, message, Nothing)
  End Sub

  ''' <summary>
  ''' Throws an assertion pop-up unless the <paramref name="assert_id"/> was previously marked as 'ignored'.
  ''' </summary>
  ''' <param name="assert_id">Unique identifier, used for the 'ignore' marker and also for looking up the meaning of the assertion in the documentation.</param>
  ''' <param name="exception">An exception that caused this assertion. This will add an 'inner exception summary' to the pop-up message.</param>
  ''' <exclude/>
  Public Shared Sub Assert(ByVal assert_id As Guid, ByVal exception As Exception)
    Assert(assert_id, Nothing, exception)
  End Sub

  ''' <summary>
  ''' Throws an assertion pop-up unless the <paramref name="assert_id"/> was previously marked as 'ignored'.
  ''' </summary>
  ''' <param name="assert_id">Unique identifier, used for the 'ignore' marker and also for looking up the meaning of the assertion in the documentation.</param>
  ''' <param name="message">Additional message to throw with the pop-up. This can be used to indicate 'why' the assertion happened and cannot be found easily in the documentation.</param>
  ''' <param name="exception">An exception that caused this assertion. This will add an 'inner exception summary' to the pop-up message.</param>
  ''' <exclude/>
  Public Shared Sub Assert(ByVal assert_id As Guid, ByVal message As String, ByVal exception As Exception)
    AssertInternal(assert_id, message, exception)
  End Sub

  Private Shared Sub AssertInternal(ByVal assert_id As Guid, ByVal message As String, ByVal exception As Exception)
    ' Ignored ids are checked before the stack is captured, so a muted assert costs almost
    ' nothing.
    Dim ignored As Boolean
    SyncLock m_assertIgnoreTable
      ignored = m_assertIgnoreTable.ContainsKey(assert_id)
    End SyncLock
    If Not ignored Then
      'IMPORTANT:
      'In order to maintain correct line numbers we need this 
      'entire stackframe capture call to be inlined in the initial
      'calling routine. Therefore please ensure that StackTrace is
      'NOT called from a subroutine.

      Dim trace As StackTrace = New StackTrace(True)
      Dim frames As StackFrame() = trace.GetFrames()
      ' Frames are captured on the calling thread and passed along. The dialog may later be shown
      ' on a different thread.
      AssertThreadsafe(assert_id, message, exception, frames)
    End If
  End Sub

  Private Shared Sub AssertThreadsafe(ByVal assert_id As Guid, ByVal message As String, ByVal exception As Exception, ByVal callstack As StackFrame())
    ' With no UI available, the message goes only to the command line and no dialog is shown.
    If RhinoApp.IsRunningHeadless Then
      RhinoApp.WriteLine("GH Assert:" + message)
      Return
    End If

    If RhinoApp.InvokeRequired Then
      ' Re-enters this method on the UI thread with the same captured frames.
      RhinoApp.InvokeOnUiThread(New Action(Of Guid, String, Exception, StackFrame())(AddressOf AssertThreadsafe), assert_id, message, exception, callstack)
      Return
    End If

    Static rng As New Random()

    ' Each draw is below 1000 out of 1000000, about 0.1%. The second draw happens only when the
    ' first misses.
    If rng.Next(1000000) < 1000 Then
      message = "One of the cross beams has gone out askew on the treadle." + Environment.NewLine + message
    ElseIf rng.Next(1000000) < 1000 Then
      message = "Zulus! Thousands of them!" + Environment.NewLine + message
    End If

    ' Normalised after the prefixes, because concatenating with Nothing already yields a string
    ' there.
    If message Is Nothing Then
      message = String.Empty
    End If

    If exception IsNot Nothing Then
      Rhino.Runtime.HostUtils.DebugString(exception.ToString())

      If message.Length > 0 Then
        message += Environment.NewLine
        message += Environment.NewLine
      End If

      ' One line per exception, walking from the outer exception through every inner one.
      While exception IsNot Nothing
        message += String.Format(" {0}: {1}", exception.[GetType](), exception.Message) + Environment.NewLine
        exception = exception.InnerException
      End While
    End If

    Dim d As New GH_ASSERT_DIALOG() With {
      .Message = message,
      .GUID = assert_id
    }

    Dim clear_trace As Boolean = False

    For index As Integer = 0 To callstack.Length - 1
      Dim method_name As String
      Dim class_name As String
      Dim source_file As String
      Dim source_line As String

      Dim frm As StackFrame = callstack(index)

      Try
        method_name = frm.GetMethod().Name
        If String.IsNullOrEmpty(method_name) Then Throw New Exception("Unknown type")
      Catch ee As Exception
        method_name = "<Unknown>"
      End Try

      Try
        class_name = frm.GetMethod().DeclaringType.Name
        If String.IsNullOrEmpty(class_name) Then Throw New Exception("Unknown type")
      Catch ee As Exception
        class_name = "..."
      End Try

      Try
        source_file = frm.GetFileName()
        If String.IsNullOrEmpty(source_file) Then Throw New Exception("Unknown file")
      Catch ee As Exception
        source_file = "Remote file"
      End Try

      Try
        If frm.GetFileLineNumber() = 0 Then Throw New Exception("Unknown line number")
        source_line = String.Format(" (line: {0})", frm.GetFileLineNumber())
      Catch ee As Exception
        source_line = " (line: ?)"
      End Try

      ' Frames come innermost first. Everything up to the first frame named Assert (any case) is
      ' dropped, along with any further Assert frames, so the list starts at the caller.
      If method_name.Equals("ASSERT", StringComparison.OrdinalIgnoreCase) Then
        clear_trace = True
        Continue For
      End If

      If clear_trace Then
        d.AddFrame(method_name, class_name, source_file, source_line)
      End If
    Next

    GH_WindowsFormUtil.CenterFormOnScreen(d, True)

    Dim editor_handle As IWin32Window = Instances.DocumentEditor
    ' Falls back to the main Rhino window when no document editor exists. That fallback can itself
    ' be Nothing.
    If editor_handle Is Nothing Then editor_handle = Win32.MainRhinoWindow()
    d.ShowDialog(editor_handle)

    ' Only a dialog with a non-empty id and the ignore box checked mutes future asserts.
    ' ContainsKey guards Add, which throws on a duplicate key.
    SyncLock m_assertIgnoreTable
      If d.GUID <> Guid.Empty AndAlso d.chkIgnore.Checked AndAlso Not m_assertIgnoreTable.ContainsKey(d.GUID) Then
        m_assertIgnoreTable.Add(d.GUID, True)
      End If
    End SyncLock
  End Sub
#End Region

#Region "Log"
  Public Shared Sub DebugLogBeginBlock(ByVal name As String)
    If Instances.IsDocumentEditor Then
      Instances.DocumentEditor.Invoke(New Action(Of String)(AddressOf DebugLogBeginBlockThreadSafe), name)
    End If
  End Sub

  Private Shared Sub DebugLogBeginBlockThreadSafe(ByVal name As String)
    DebugLogAddLine(name)
    ' Millisecond is the millisecond part of the current time, not an elapsed duration.
    DebugLogAddLine(String.Format("{{ //{0} ({1}ms)", Date.Now.ToLongTimeString(), Date.Now.Millisecond))
    m_debugLogBlockDepth += 1
  End Sub

  Public Shared Sub DebugLogEndBlock()
    If Instances.IsDocumentEditor Then
      Eto.Forms.Application.Instance.Invoke(New Action(AddressOf DebugLogEndBlockThreadSafe))
    End If
  End Sub

  Private Shared Sub DebugLogEndBlockThreadSafe()
    ' An end with no matching begin is ignored, and the depth never goes below zero.
    If m_debugLogBlockDepth <= 0 Then
      m_debugLogBlockDepth = 0
      Return
    End If

    m_debugLogBlockDepth -= 1
    DebugLogAddLine(String.Format("}} //{0} ({1}ms)", Date.Now.ToLongTimeString(), Date.Now.Millisecond))
    DebugLogAddLine(String.Empty)
  End Sub

  Public Shared Sub DebugLogAddEntry(ByVal message As String)
    If Instances.IsDocumentEditor Then
      Instances.DocumentEditor.Invoke(New Action(Of String)(AddressOf DebugLogAddEntryThreadSafe), message)
    End If
  End Sub

  Private Shared Sub DebugLogAddEntryThreadSafe(ByVal message As String)
    If message Is Nothing Then message = String.Empty
    DebugLogAddLine(message)
  End Sub

  Friend Shared Sub CloseDebugLog()
    If m_debugLog IsNot Nothing Then
      Dim path As String = Nothing
      ' The file name must be read before Dispose, because the stream is unusable afterwards.
      If TypeOf m_debugLog.BaseStream Is FileStream Then
        path = (DirectCast(m_debugLog.BaseStream, FileStream)).Name
      End If

      m_debugLog.Flush()
      m_debugLog.Dispose()
      m_debugLog = Nothing

      If path IsNot Nothing Then
        Try
          ' Opens the finished log in the shell's associated program. Failures are ignored.
          System.Diagnostics.Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
        Catch e As Exception
        End Try
      End If
    End If
  End Sub

  Private Shared Function DebugLogPadding() As String
    Dim padding As String = String.Empty
    If m_debugLogBlockDepth > 0 Then
      ' Two spaces per open block, so depth 3 gives 6 spaces.
      padding = New [String](" "c, m_debugLogBlockDepth * 2)
    End If
    Return padding
  End Function

  Private Shared Sub DebugLogAddLine(ByVal text As String)
    Try
      If m_debugLog Is Nothing Then
        ' Picks the first name on the Desktop that does not exist yet: grasshopper_debug_log.txt,
        ' then "(1)", "(2)", and so on. An existing log is never overwritten.
        For i As Integer = 0 To Integer.MaxValue
          Dim path As String
          If i = 0 Then
            path = String.Format("{0}\grasshopper_debug_log.txt", Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
          Else
            path = String.Format("{0}\grasshopper_debug_log ({1}).txt", Environment.GetFolderPath(Environment.SpecialFolder.Desktop), i)
          End If

          If Not File.Exists(path) Then
            m_debugLog = New StreamWriter(path, False)
            Exit For
          End If
        Next
      End If

      ' Any I/O error is swallowed, so logging can never break the caller.
      m_debugLog.WriteLine(DebugLogPadding() + text)
    Catch ex As Exception
    End Try
  End Sub
#End Region

End Class
End Namespace
