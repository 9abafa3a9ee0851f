' Supplies a script-editor toolbar button that inserts empty BeforeRunScript and AfterRunScript
' override stubs into the open script. The icon bitmap exists only between FormHandleCreated and
' FormHandleDestroyed, so Icon and the tooltip show Nothing outside that span. A mouse press picks
' the VB or C# lines by the editor's language and passes them to AppendSourceCode.
Imports System.Collections.Generic
Imports Grasshopper.GUI

Namespace Grasshopper.GUI.Script

  ''' <summary>
  ''' Represents the GH_CodeEditorButton which, when clicked,
  ''' inserts a BeforeRunScript/AfterRunScript override snippet
  ''' so the user does not have to type.
  ''' </summary>
  Public Class GH_BeforeAfterSolveInstanceSnippetButton
    Inherits GH_ScriptEditorButton

#Region " Private Members "

    ''' <summary>
    ''' Owned by this button: loaded from resources when the editor handle is created and disposed
    ''' when it is destroyed.
    ''' </summary>
    Private m_icon As Bitmap

#End Region

#Region " ScriptEditorButton Overrides "

    Public Overrides Sub FormHandleCreated(window As GH_ScriptEditor)
      m_icon = My.Resources.Res_CanvasToolbar.BeforeAfterSolveInstance_24x24
    End Sub

    Public Overrides Sub FormHandleDestroyed(window As GH_ScriptEditor)
      ' The check turns a second destroy call, or one without a prior create, into a no-op.
      If m_icon IsNot Nothing Then
        m_icon.Dispose()
        m_icon = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return m_icon
      End Get
    End Property

    Public Overrides Sub PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs)
      e.Icon = Me.Icon
      e.Title = "SolveInstance Overrides"
      e.Text = "Click to insert before/after solve override methods"
    End Sub

    Public Overrides Sub RespondToMouseDown(window As GH_ScriptEditor, e As System.Windows.Forms.MouseEventArgs)
      Dim code As List(Of String) = Nothing
      ' Only VB and C# have snippets, and any other language returns before anything is appended,
      ' so code is never passed on as Nothing.
      Select Case window.Language
        Case GH_ScriptLanguage.VB
          code = Me.VBcode
        Case GH_ScriptLanguage.CS
          code = Me.CScode
        Case Else
          Return
      End Select
      window.AppendSourceCode(code)
    End Sub

    ''' <summary>
    ''' A fresh list is built on every call, and the empty first and last entries surround the two
    ''' stubs with blank lines.
    ''' </summary>
    Private Function VBcode() As List(Of String)

      Dim code As New List(Of String)(
        {
          String.Empty,
          "  ''' <summary>",
          "  ''' This method will be called once every solution, before any calls to RunScript.",
          "  ''' </summary>",
          "  Public Overrides Sub BeforeRunScript()",
          "  End Sub",
          "  ''' <summary>",
          "  ''' This method will be called once every solution, after any calls to RunScript.",
          "  ''' </summary>",
          "  Public Overrides Sub AfterRunScript()",
          "  End Sub",
          String.Empty
          }
        )

      Return code
    End Function

    ''' <summary>
    ''' C# counterpart of VBcode with the same line layout, so both languages get the same shape of
    ''' insertion.
    ''' </summary>
    Private Function CScode() As List(Of String)

      Dim code As New List(Of String)(
        {
          String.Empty,
          "  /// <summary>",
          "  /// This method will be called once every solution, before any calls to RunScript.",
          "  /// </summary>",
          "  public override void BeforeRunScript()",
          "  { }",
          "  /// <summary>",
          "  /// This method will be called once every solution, after any calls to RunScript.",
          "  /// </summary>",
          "  public override void AfterRunScript()",
          "  { }",
          String.Empty
          }
        )

      Return code
    End Function

#End Region

  End Class

End Namespace
