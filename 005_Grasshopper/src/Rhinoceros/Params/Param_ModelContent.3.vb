' Declares a hidden model-content parameter typed as IGH_ReferencedData. Its casting is done by
' the shared ModelCast, so only GH_ModelContent items get in. The single-value prompt works
' through a GH_ModelContent, and the remaining prompt and collection menu overrides add nothing.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelContent
    Inherits GH_ModelContentParam(Of Kernel.Types.IGH_ReferencedData)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, rebuilt from one literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{135ab1e5-07d8-4777-8a18-b9c8627e47c8}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.modelcon_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Goes through ModelCast, so any code in the assembly that calls it applies the same
    ''' acceptance rule.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As Kernel.Types.IGH_ReferencedData
      Return ModelCast(data)
    End Function
    ''' <summary>
    ''' GH_ModelContent input comes back typed as IGH_ReferencedData. Any other object, even a
    ''' different IGH_ReferencedData implementation, yields Nothing.
    ''' </summary>
    Friend Shared Function ModelCast(data As Object) As Kernel.Types.IGH_ReferencedData
      Select Case True
        Case TypeOf data Is Special.GH_ModelContent : Return DirectCast(data, GH_ModelContent)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

#Region "Menu append"
    ''' <summary>
    ''' Creates a GH_ModelContent when value is Nothing. The CType that follows needs value to be a
    ''' GH_ModelContent, so any other IGH_ReferencedData implementation here throws
    ''' InvalidCastException.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Kernel.Types.IGH_ReferencedData) As Kernel.GH_GetterResult
      If value Is Nothing Then value = CType(New GH_ModelContent, Kernel.Types.IGH_ReferencedData)
      Return CType(value, Special.GH_ModelContent).NickNamePrompt()
    End Function
    ''' <summary>
    ''' Always reports cancel, so multiple values are never prompted for.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Kernel.Types.IGH_ReferencedData)) As Kernel.GH_GetterResult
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
