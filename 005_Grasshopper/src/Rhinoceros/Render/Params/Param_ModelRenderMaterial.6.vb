' Declares a hidden, icon-less parameter holding GH_ModelRenderMaterial values on top of the model
' content parameter base. Both prompts cancel, so values cannot be picked interactively, yet the
' set-one and set-multiple menu items are still added through the shared helpers. The
' manage-collection item is left out by an empty override. PreferredCast accepts only values that
' are already GH_ModelRenderMaterial.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render.Params
  Public Class Param_ModelRenderMaterial
    Inherits Rhinoceros.Params.GH_ModelContentParam(Of GH_ModelRenderMaterial)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{e6bbf58c-21ab-4fae-97d1-5ac4e8028a9b}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelRenderMaterial
      Return TryCast(data, GH_ModelRenderMaterial)
    End Function
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelRenderMaterial) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendPromptOne(menu, Me)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendPromptMore(menu, Me)
    End Sub
    ''' <summary>
    ''' Empty on purpose of the class: no manage-collection entry is added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class
End Namespace
