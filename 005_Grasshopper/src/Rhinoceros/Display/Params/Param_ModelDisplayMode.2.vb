' Grasshopper parameter that carries display mode values, converting incoming data through
' ModelDisplayMode.Cast and turning off the interactive ways of picking or managing values.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Display mode parameter</summary>
  Public NotInheritable Class Param_ModelDisplayMode
    Inherits ModelContentParam(Of ModelDisplayMode)

    ''' <summary>Gets a unique ID for this component. Do not change this ID after release.</summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Saved definitions recognise this parameter by this id, so it must stay fixed.
        Return New Guid("{014B2827-96A0-490F-B09C-7223AF1A9E27}")
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quinary
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Doc_DisplayMode
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelDisplayMode
      ' ModelDisplayMode.Cast returns Nothing when CastFrom fails, so unconvertible data gives
      ' Nothing rather than an exception.
      Return ModelDisplayMode.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelDisplayMode) As GH_GetterResult
      ' Cancel means no prompt in Rhino for one value; Prompt_Plural does the same for lists.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelDisplayMode)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Nothing adds no custom multi-value menu item; the empty subs below likewise keep the base
      ' menu entries out.
      Return Nothing
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class

End Namespace
