Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Diagnostics

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports System

Namespace Grasshopper
'ASSERT values are stored in the following dictionary.
'Dictionary is static so the ASSERT memory is persistent throughout the session.
Public Module ASSERT_Util
  ''' <summary>
  ''' Ids the user chose to ignore, kept for the session; only the key is checked.
  ''' </summary>
  Private m_assert_ignore As New SortedDictionary(Of Guid, Boolean)

  Public lf As String = Environment.NewLine
  Public trademark As String = "™"
  Public registered As String = "®"
  Public copyright As String = "©"
  Public ellipses As String = "…"

  ''' <summary>
  ''' Logs the message and shows a dialog with the call stack starting at the caller, unless this id
  ''' has been muted.
  ''' </summary>
  Sub ASSERT(ByVal assert_id As Guid, Optional ByVal message As String = "")
'
'   This is a method used by the programmer to guard against programming errors.
'
'   If this method is executed, it means something is terribly wrong and the code
'   will most certainly not work as expected.
'
    If (m_assert_ignore.ContainsKey(assert_id)) Then
      ' A muted id skips both the log entry and the dialog.
      Exit Sub
    End If

    'Log the message as an error
    GH_LogServer.AddMessage(message, GH_RuntimeMessageType.Error, Nothing)

    Dim st As New StackTrace(True)
    ' With no stack frames the error is still logged, but no dialog is shown.
    If (st.FrameCount = 0) Then Exit Sub

    ' Frames up to and including ASSERT itself are skipped, so the listing starts at the caller.
    Dim reached_this_code As Boolean = False
    Dim fDialog As New GH_ASSERT_DIALOG()
    fDialog.Message = message
    fDialog.GUID = assert_id
    For n As Integer = 0 To st.FrameCount - 1
      Dim frame As StackFrame = st.GetFrame(n)

      Dim FunctionName As String = String.Empty
      Dim ObjectName As String = String.Empty
      Dim Filename As String = String.Empty
      Dim LineNumber As String = String.Empty

      ' Each field falls back to a placeholder on its own; file names and line numbers exist only
      ' when debug symbols are available.
      Try
        FunctionName = frame.GetMethod.Name
        If String.IsNullOrEmpty(FunctionName) Then Throw New System.Exception("Unknown type")
      Catch ex As Exception
        FunctionName = "<Unknown>"
      End Try
      Try
        ObjectName = frame.GetMethod.DeclaringType.Name
        If String.IsNullOrEmpty(ObjectName) Then Throw New System.Exception("Unknown type")
      Catch ex As Exception
        ObjectName = ".."
      End Try
      Try
        Filename = frame.GetFileName()
        If String.IsNullOrEmpty(Filename) Then Throw New System.Exception("Unknown file")
      Catch ex As Exception
        Filename = "Remote file"
      End Try
      Try
        ' A line number of 0 means no line information.
        If frame.GetFileLineNumber = 0 Then Throw New System.Exception("Unknown line number")
        LineNumber = String.Format(" (line: {0})", frame.GetFileLineNumber())
      Catch ex As Exception
        LineNumber = " (line: <unknown>)"
      End Try

      If (FunctionName = "ASSERT") Then
        reached_this_code = True
        Continue For
      ElseIf (reached_this_code = False) Then
        Continue For
      End If

      fDialog.AddFrame(FunctionName, ObjectName, Filename, LineNumber)
    Next

    'Show the dialog
    GH_WindowsFormUtil.CenterFormOnScreen(fDialog, True)

    fDialog.ShowDialog()
    ' An empty id is never recorded, so it cannot be muted.
    If (fDialog.GUID <> Guid.Empty) Then
      If (fDialog.chkIgnore.Checked = True) Then
        If (Not m_assert_ignore.ContainsKey(fDialog.GUID)) Then
          m_assert_ignore.Add(fDialog.GUID, True)
        End If
      End If
    End If
    fDialog.Dispose()
  End Sub

  Sub Beep(ByVal Frequency As Integer, ByVal Duration As Integer)
  End Sub

  Sub Beep(ByVal Frequency As Integer, ByVal Duration As Integer, ByVal Repeats As UInteger)
  End Sub

  Sub Beep(ByVal Frequencies() As Int32, ByVal Duration As Int32)
  End Sub

End Module
End Namespace
