' A parameter that holds model hatch line values and is kept off the toolbar. It offers no
' interactive input: the prompt and collection menu entries are suppressed, and both prompt
' functions return cancel. Its values therefore come only from incoming data, which is converted
' through ModelHatchLine.Cast.
#If RHINO_SDK Then

Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Drafting

#End If

Namespace Grasshopper.Rhinoceros.Drafting.Params

#If RHINO_SDK Then

  Public NotInheritable Class Param_ModelHatchLine : Inherits GH_PersistentParam(Of ModelHatchLine)


    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Grasshopper identifies this parameter in saved files by this fixed GUID, so changing it
        ' would stop existing files from finding the parameter.
        Return New Guid("{778E8A8D-3AE6-4253-BD63-F0E725CB852E}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the component toolbar.
        Return GH_Exposure.hidden
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelHatchLine_24x24
      End Get
    End Property


    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Hatch Line",
                                            "Hatch Line",
                                            "Contains a collection of model hatch lines",
                                            "Params", "Hatches"))
    End Sub


    ''' <summary>
    ''' Incoming data is converted with ModelHatchLine.Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ModelHatchLine
      Return ModelHatchLine.Cast(data)
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'there is no prompting capability for this class, so cancel out entirely
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'there is no prompting capability for this class, so cancel out entirely
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'there is no collections management capability for this class, so cancel out entirely
    End Sub

    ''' <summary>
    ''' Both prompts cancel, so no value is changed, in line with the empty menu overrides above.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelHatchLine) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelHatchLine)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

  End Class

#End If

End Namespace
