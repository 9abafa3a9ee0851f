' Declares a hidden persistent parameter for GH_ModelFont values. Input must already be a
' GH_ModelFont, and one value can be set through a nickname prompt; the multi-value and collection
' menu overrides add nothing.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelFont
    Inherits GH_PersistentParam(Of GH_ModelFont)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, parsed from a literal without braces on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("973FA834-8C39-48C6-B884-6745FB548CEA")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.modelfont_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Returns the input only when it is a GH_ModelFont; everything else becomes Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelFont
      Select Case True
        Case TypeOf data Is GH_ModelFont : Return DirectCast(data, GH_ModelFont)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

#Region "Menu append"
    ''' <summary>
    ''' Creates a blank font when value is Nothing. Being ByRef, that instance stays with the caller
    ''' even if the prompt is cancelled.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelFont) As GH_GetterResult
      If value Is Nothing Then value = New GH_ModelFont
      Return value.NickNamePrompt()
    End Function
    ''' <summary>
    ''' Always cancel, so several fonts cannot be prompted for.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelFont)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'Does not apply, will not ever be called.
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'Does not apply, will not ever be called.
    End Sub
#End Region

  End Class
End Namespace
