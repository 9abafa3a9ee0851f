' Declares a hidden persistent parameter for GH_AnnotationArrow values. It accepts only instances
' of that type and offers a single-value nickname prompt, with no multi-value or collection menu
' entries.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_AnnotationArrow
    Inherits GH_PersistentParam(Of GH_AnnotationArrow)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed identifier for this type, rebuilt from the same literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{8E883796-9EB6-45FB-9620-35E75CCFE7AF}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_arrow_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Returns the input only when it already is a GH_AnnotationArrow; everything else becomes
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationArrow
      Select Case True
        Case TypeOf data Is GH_AnnotationArrow : Return DirectCast(data, GH_AnnotationArrow)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

#Region "Menu append"
    ''' <summary>
    ''' Creates a blank arrow when none is given. Because value is ByRef, that new item stays with
    ''' the caller even on cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_AnnotationArrow) As GH_GetterResult
      If value Is Nothing Then value = New GH_AnnotationArrow
      Return value.NickNamePrompt()
    End Function
    ''' <summary>
    ''' Always reports cancel, so there is no multi-value prompting.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_AnnotationArrow)) As GH_GetterResult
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
