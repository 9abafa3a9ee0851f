Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' The same autocomplete id is registered for both the input and the output side of this
  ''' parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{3ed4d673-02f6-48f7-aa81-69587f83e201}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{3ed4d673-02f6-48f7-aa81-69587f83e201}")>
  Public NotInheritable Class Param_ModelHatchLine
    Inherits GH_PersistentParam(Of ModelHatchLine)

#Region "Instance"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A fixed Guid identifies this parameter type, so changing it would stop saved instances
        ' from being recognised.
        Return New Guid("{778E8A8D-3AE6-4253-BD63-F0E725CB852E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelHatchLine_24x24
      End Get
    End Property

    Public Sub New()
      ' The arguments are name, nickname, description, category and subcategory, in that order.
      MyBase.New(New GH_InstanceDescription("Hatch Line", "Hatch Line", "Contains a collection of model hatch lines", "Params", "Hatches"))
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Function PreferredCast(data As Object) As ModelHatchLine
      ' Conversion is left entirely to ModelHatchLine.Cast, so that method decides which inputs
      ' are accepted.
      Return ModelHatchLine.Cast(data)
    End Function

    ''' <summary>
    ''' Left empty so no prompt items are appended to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' This override is empty for the same reason as the single-prompt one.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' This override is empty, so no collection-management items are added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Always cancels, so values of this type can never be picked interactively.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelHatchLine) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelHatchLine)) As GH_GetterResult
      ' This mirrors Prompt_Singular: lists also cannot be picked, and the values list is left
      ' untouched.
      Return GH_GetterResult.cancel
    End Function
#End Region

  End Class

End Namespace
