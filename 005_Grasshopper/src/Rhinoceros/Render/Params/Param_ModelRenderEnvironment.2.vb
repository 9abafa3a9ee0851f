' Grasshopper parameter carrying render environment content. It is hidden and obscure in the
' toolbar, has no icon, and converts incoming data through ModelRenderEnvironment.Cast. It offers
' no way to pick values from Rhino: both prompts return cancel, the prompt menu entries stay
' empty, and the collection menu shows only a disabled "Manage Environments" item.
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Render.Params
  Public NotInheritable Class Param_ModelRenderEnvironment
    Inherits ModelContentParam(Of ModelRenderEnvironment)

    ''' <summary>
    ''' Persistent component id that saved documents use to find this parameter, so it must stay
    ''' fixed.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{2BDFC7DA-E668-4812-940F-C1B44CDF7F5F}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelRenderEnvironment
      ' All incoming data goes through the content type's own Cast.
      Return ModelRenderEnvironment.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelRenderEnvironment) As GH_GetterResult
      ' Both prompts cancel at once, so values can only arrive through wires.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelRenderEnvironment)) As GH_GetterResult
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
    ''' Adds the item disabled, so it appears in the menu but cannot be clicked.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      Dim subMenu = Menu_AppendItem(menu, "Manage Environments") : subMenu.Enabled = False
    End Sub
  End Class
End Namespace
