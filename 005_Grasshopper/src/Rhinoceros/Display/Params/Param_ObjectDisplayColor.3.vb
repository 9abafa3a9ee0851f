Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Object display colour parameter</summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{7fe5b7ab-f156-48e2-bc80-b97a046e109f}")>
  Public NotInheritable Class Param_ObjectDisplayColor
    Inherits GH_PersistentParam(Of ObjectDisplayColor)

    ''' <summary>Gets a unique ID for this component. Do not change this ID after release.</summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The output autocomplete attribute above repeats this GUID, so keep the two in step.
        Return New Guid("7fe5b7ab-f156-48e2-bc80-b97a046e109f")
      End Get
    End Property

    ''' <inheritdoc />
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.obscure
      End Get
    End Property

    ''' <inheritdoc />
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        ' Use this colour tag icon as parameter icon.
        Return My.Resources.Tag_Color
      End Get
    End Property

    ''' <inheritdoc />
    Protected Overrides Function PreferredCast(data As Object) As ObjectDisplayColor
      ' ObjectDisplayColor.Cast decides which inputs are accepted.
      Return ObjectDisplayColor.Cast(data)
    End Function

    ''' <summary>
    ''' Returning cancel means the "set one" prompt never yields a value, so values only arrive
    ''' through wires or stored data.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDisplayColor) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' As with the single prompt, the "set multiple" prompt always yields nothing.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDisplayColor)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The override does not call the base, which suppresses the inherited menu entry.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' No custom drop-down controls.
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' No custom drop-down controls.
    End Sub

    ''' <summary>
    ''' Without a base call, no collection-management entries are added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' No custom drop-down controls.
    End Sub

  End Class

End Namespace
