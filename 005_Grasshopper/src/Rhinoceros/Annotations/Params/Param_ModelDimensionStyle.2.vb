' Declares a hidden model-content parameter for GH_ModelDimensionStyle values. It accepts only
' that type as input and allows just a nickname prompt for one value; the other prompt and
' collection menu overrides add nothing.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_ModelDimensionStyle
    Inherits GH_ModelContentParam(Of GH_ModelDimensionStyle)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, rebuilt from the same literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{09B85D3C-F745-4BF7-87CB-945C472FEF92}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_style_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' A GH_ModelDimensionStyle passes through unchanged; every other input becomes Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelDimensionStyle
      Select Case True
        Case TypeOf data Is GH_ModelDimensionStyle : Return DirectCast(data, GH_ModelDimensionStyle)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

#Region "Menu append"
    ''' <summary>
    ''' Creates a blank style when value is Nothing. Being ByRef, it stays with the caller even
    ''' after a cancelled prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelDimensionStyle) As GH_GetterResult
      If value Is Nothing Then value = New GH_ModelDimensionStyle
      Return value.NickNamePrompt()
    End Function
    ''' <summary>
    ''' Always reports cancel, so several styles cannot be prompted for.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelDimensionStyle)) As GH_GetterResult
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
