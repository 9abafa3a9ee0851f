Namespace Grasshopper.GUI.Script
  ''' <summary>
  ''' A button in the title area of a script editor window.
  ''' </summary>
  Public MustInherit Class GH_ScriptEditorButton
    Public Overridable Sub FormHandleCreated(ByVal window As GH_ScriptEditor)
    End Sub
    Public Overridable Sub FormHandleDestroyed(ByVal window As GH_ScriptEditor)
    End Sub
    Public Overridable Sub RespondToMouseDown(ByVal window As GH_ScriptEditor, ByVal e As Windows.Forms.MouseEventArgs)
    End Sub
  End Class
End Namespace
