' Defines a hidden, persistent Grasshopper parameter for ItemDisplayColor values that cannot be
' set interactively: it supplies no preferred cast, both value prompts cancel, and the menu hooks
' that would add prompt and collection-management entries add nothing. The autocomplete attributes
' list three type identifiers for the input side and one for the output side.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Properties

Namespace Grasshopper.Rhinoceros.Display.Params
  ''' <summary>
  ''' Provides a Param_ItemDisplayColor
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  Public NotInheritable Class Param_ItemDisplayColor
    Inherits GH_PersistentParam(Of ItemDisplayColor)

#Region " Basic type information "
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{fc0c0658-fb24-46d0-a420-0c5a8e51c9dd}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the visible component panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return Resources.Icon_Color_Item
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns Nothing for every input, so this parameter adds no preferred conversion of its own
    ''' to the base casting.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As ItemDisplayColor
      Return Nothing
    End Function

    ''' <summary>
    ''' Cancel is returned without any user interaction, for both the single-value prompt and the
    ''' list prompt below.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ItemDisplayColor) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ItemDisplayColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region " UI methods "
    ''' <summary>
    ''' These three overrides return at once, so the context menu gets no set-one, set-multiple or
    ''' manage-collection items.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      Return
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      Return
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      Return
    End Sub
#End Region

  End Class
End Namespace
