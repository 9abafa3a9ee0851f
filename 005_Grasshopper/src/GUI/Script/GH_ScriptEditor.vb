Namespace Grasshopper.GUI.Script
  ''' <summary>
  ''' Window that edits the source code of a script object.
  ''' </summary>
  Public Class GH_ScriptEditor
    Inherits Windows.Forms.Form
  End Class
End Namespace
