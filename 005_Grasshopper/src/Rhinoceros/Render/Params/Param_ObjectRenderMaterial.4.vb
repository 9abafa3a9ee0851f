' Declares a hidden, icon-less persistent parameter for GH_ObjectRenderMaterial values. Every
' interactive route is shut: both prompts cancel and collection management returns False, while
' the set-one and set-multiple menu items are still added through the shared GH_DocumentObject
' helpers and the manage-collection item is dropped. PreferredCast accepts only values already of
' type GH_ObjectRenderMaterial.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data

Imports Grasshopper.Rhinoceros

Namespace Grasshopper.Rhinoceros.Render.Params
  Public Class Param_ObjectRenderMaterial
    Inherits GH_PersistentParam(Of GH_ObjectRenderMaterial)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{07D11D4F-6B9B-49ef-88E4-4C97C4A80250}")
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


    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectRenderMaterial
      Return TryCast(data, GH_ObjectRenderMaterial)
    End Function


    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectRenderMaterial) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function


    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function


    ''' <summary>
    ''' False tells the caller that the collection was not changed.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As GH_Structure(Of GH_ObjectRenderMaterial)) As Boolean
      Return False
    End Function


    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendPromptOne(menu, Me)
    End Sub


    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendPromptMore(menu, Me)
    End Sub


    ''' <summary>
    ''' Overridden empty so the menu gets no manage-collection entry, matching
    ''' Prompt_ManageCollection doing nothing.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
