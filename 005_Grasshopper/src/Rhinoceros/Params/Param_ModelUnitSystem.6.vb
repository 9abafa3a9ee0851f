' Declares a hidden persistent parameter for GH_ModelUnitSystem values that accepts only instances
' of that type. It keeps a single-value nickname prompt, while the set-one, set-many and
' collection menu overrides add no entries.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelUnitSystem
    Inherits GH_PersistentParam(Of GH_ModelUnitSystem)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, rebuilt from the same literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{76d7b879-af75-47e7-a8a3-6b6fc130bb4a}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.modelunits_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' A GH_ModelUnitSystem passes through unchanged; any other input, Nothing included, becomes
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelUnitSystem
      Select Case True
        Case TypeOf data Is GH_ModelUnitSystem : Return DirectCast(data, GH_ModelUnitSystem)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

#Region "Menu append"
    ''' <summary>
    ''' Creates a blank unit system when value is Nothing. The ByRef assignment reaches the caller
    ''' even on cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelUnitSystem) As GH_GetterResult
      If value Is Nothing Then value = New GH_ModelUnitSystem
      Return value.NickNamePrompt()
    End Function
    ''' <summary>
    ''' Returns cancel unconditionally, so no multi-value prompt is offered.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelUnitSystem)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'Does not apply, will not ever be called.
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'Does not apply, will not ever be called.
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'Does not apply, will not ever be called.
    End Sub
#End Region

  End Class
End Namespace
