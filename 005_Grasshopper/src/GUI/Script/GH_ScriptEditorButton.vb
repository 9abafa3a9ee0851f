Namespace Grasshopper.GUI.Script
  ''' <summary>
  ''' A button in the title area of a script editor window.
  ''' </summary>
  Public MustInherit Class GH_ScriptEditorButton
    ''' <summary>
    ''' These three notifications do nothing here, so a derived button overrides only the ones it
    ''' needs. Each one is passed the editor window the button sits in.
    ''' </summary>
    Public Overridable Sub FormHandleCreated(ByVal window As GH_ScriptEditor)
    End Sub
    Public Overridable Sub FormHandleDestroyed(ByVal window As GH_ScriptEditor)
    End Sub
    Public Overridable Sub RespondToMouseDown(ByVal window As GH_ScriptEditor, ByVal e As Windows.Forms.MouseEventArgs)
    End Sub

    ''' <summary>
    ''' Icon and PopulateTooltip have no default body, so every derived button must supply both.
    ''' </summary>
    Public MustOverride ReadOnly Property Icon As Drawing.Bitmap
    Public MustOverride Sub PopulateTooltip(ByVal sender As Object, ByVal e As GH_TooltipDisplayEventArgs)
    ''' <summary>
    ''' By default a button lights up while the mouse is over it but is not drawn highlighted
    ''' otherwise. A derived button overrides Highlight to be drawn highlighted without hovering.
    ''' </summary>
    Public Overridable ReadOnly Property HighlightOnHover As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overridable ReadOnly Property Highlight As Boolean
      Get
        Return False
      End Get
    End Property
  End Class
End Namespace
