Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports My.Resources

Imports Rhino
Imports System.Drawing

Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' Represents a Param_ModelHatchLine in a Grasshopper document. 
  ''' Model hatch lines cannot be entered or created by the user.
  ''' </summary>
  Public Class Param_ModelHatchLine

    Inherits GH_PersistentParam(Of Types.GH_ModelHatchLine)

    ''' <summary>
    ''' Identity of this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{778E8A8D-3AE6-4253-BD63-F0E725CB852E}")
      End Get
    End Property

    ''' <summary>
    ''' Hidden exposure keeps it off the component toolbar.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_HatchPattern_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Hatch Line", "Hatch Line", "Contains a collection of model hatch lines", "Params", "Hatches"))
    End Sub

    ''' <summary>
    ''' Casting rules live on GH_ModelHatchLine so that they are shared with other users of that
    ''' type.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As Types.GH_ModelHatchLine
      Return Types.GH_ModelHatchLine.PreferredCast(data)
    End Function

    ''' <summary>
    ''' The empty overrides below remove these menu entries for this parameter.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'NOP, no default constant
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'NOP, no default constant
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'NOP, ModelHatchLines cannot be created by the user.
    End Sub

    ''' <summary>
    ''' Both prompts report cancel without showing anything.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_ModelHatchLine) As GH_GetterResult
      'no interactive getters
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_ModelHatchLine)) As GH_GetterResult
      'no interactive getters
      Return GH_GetterResult.cancel
    End Function

  End Class
End Namespace
