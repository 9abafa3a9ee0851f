' Grasshopper parameter carrying render texture content. It is listed in the quarternary, obscure
' exposure with its own icon and converts data through ModelRenderTexture.Cast. Picking from Rhino
' is not offered: both prompts return cancel, the prompt menu entries stay empty, no custom
' multi-value item is added, and "Manage Textures" is shown disabled.
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Render.Params
  Public NotInheritable Class Param_ModelRenderTexture
    Inherits ModelContentParam(Of ModelRenderTexture)

    ''' <summary>
    ''' Persistent component id that saved documents use to find this parameter, so it must stay
    ''' fixed.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{F7E1E9A1-84E7-4DBB-A0DC-4EF49628057A}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Icon_ModelRenderTexture
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelRenderTexture
      ' All incoming data goes through ModelRenderTexture.Cast.
      Return ModelRenderTexture.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderTexture) As GH_GetterResult
      ' Both prompts cancel immediately, so textures can only come from connected sources.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderTexture)) As GH_GetterResult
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
    ''' Adds the management entry disabled, so it is visible but inactive.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      Dim subMenu = Menu_AppendItem(menu, "Manage Textures") : subMenu.Enabled = False
    End Sub
  End Class
End Namespace
