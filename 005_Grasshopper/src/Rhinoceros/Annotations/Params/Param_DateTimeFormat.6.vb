' Declares a hidden persistent parameter for GH_DateTimeFormat values. It accepts only instances
' of that type, can create blank ones, and prompts for a single value by nickname while every
' other prompt and collection menu entry is suppressed.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_DateTimeFormat
    Inherits GH_PersistentParam(Of GH_DateTimeFormat)

#Region "Object Identity"
    ''' <summary>
    ''' Type identifier; this literal has no braces, which Guid parsing accepts just as well.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("91473efa-c9f3-44f4-8b90-206490ec86fd")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_datetime_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Only existing GH_DateTimeFormat instances pass; everything else gives Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_DateTimeFormat
      Select Case True
        Case TypeOf data Is GH_DateTimeFormat : Return DirectCast(data, GH_DateTimeFormat)
        Case Else : Return Nothing
      End Select
    End Function
    ''' <summary>
    ''' Blank instance used when the generic base needs a new item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_DateTimeFormat
      Return New GH_DateTimeFormat()
    End Function
#End Region

#Region "Attributes"
#End Region

#Region "Menu append"
    ''' <summary>
    ''' Makes a blank format when value is Nothing. The ByRef assignment survives a cancelled
    ''' prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_DateTimeFormat) As GH_GetterResult
      If value Is Nothing Then value = New GH_DateTimeFormat()
      Return value.NickNamePrompt()
    End Function
    ''' <summary>
    ''' Returns cancel unconditionally, so no multi-value entry is possible.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DateTimeFormat)) As GH_GetterResult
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
