' Grasshopper parameter carrying render material content. It is listed in the secondary, obscure
' exposure with its own icon, carries three input-side and one output-side ParameterAutocomplete
' attributes, and converts data through ModelRenderMaterial.Cast. Picking from Rhino is not
' offered: both prompts return cancel, the prompt menu entries stay empty, no custom multi-value
' item is added, and "Manage Materials" appears disabled.
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Render.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{722DD73F-2B6A-494E-B361-1118BF63B9E2}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{A3688F05-3107-473D-99CB-E77C75A54F73}")>
  Public NotInheritable Class Param_ModelRenderMaterial
    Inherits ModelContentParam(Of ModelRenderMaterial)

    ''' <summary>
    ''' Persistent component id that saved documents use to find this parameter, so it must stay
    ''' fixed.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{267FAEDF-EB71-4A03-AC31-701E2E36EA69}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Icon_ModelRenderMaterial
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelRenderMaterial
      ' All incoming data goes through ModelRenderMaterial.Cast.
      Return ModelRenderMaterial.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderMaterial) As GH_GetterResult
      ' Both prompts cancel immediately, so values can only come from connected sources.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Nothing
    End Function
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' Shows the management entry but leaves it disabled, so it cannot be chosen.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      Dim subMenu = Menu_AppendItem(menu, "Manage Materials") : subMenu.Enabled = False
    End Sub
  End Class
End Namespace
