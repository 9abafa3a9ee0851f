' Grasshopper parameter for page viewport values that converts input through
' ModelPageViewport.Cast, disables prompting and menu management, and expires a stored id once the
' document has no view with it.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Page viewport parameter</summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{4BB4665D-DD15-4FE0-AA16-749A6D1C7B55}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{4BB4665D-DD15-4FE0-AA16-749A6D1C7B55}")>
  Public NotInheritable Class Param_ModelPageViewport
    Inherits ModelContentParam(Of ModelPageViewport)

    ''' <summary>Gets a unique ID for this component. Do not change this ID after release.</summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Matches the ids in both ParameterAutocomplete attributes, so autocomplete offers this
        ' same parameter on either side.
        Return New Guid("{4BB4665D-DD15-4FE0-AA16-749A6D1C7B55}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Combines the senary tab section with the obscure flag.
        Return GH_Exposure.senary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Params_View
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelPageViewport
      Return ModelPageViewport.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelPageViewport) As GH_GetterResult
      ' No prompting; the plural prompt and menu hooks below are disabled too.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelPageViewport)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Nothing
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Function RemoteIdExpired(document As Rhino.RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
      ' An id counts as expired when the base check says so or document.Views.Find finds no view
      ' with that id; OrElse skips the lookup when the base already reports expiry.
      Return MyBase.RemoteIdExpired(document, id, change) OrElse Object.Equals(Nothing, document.Views.Find(id))
    End Function

  End Class

End Namespace
