' Declares Grasshopper parameters for object drafting data: the drafting bundle itself plus its
' colour, linetype and line weight. Each one sets a component id, a toolbar exposure and no icon.
' Each also overrides its cast hook, and for all but the first its prompt and menu hooks, so that
' these return Nothing or do nothing. As a result none offers a preferred conversion, a prompt
' result or a menu entry of its own.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Drafting.Params

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports Grasshopper.Rhinoceros.Drafting

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Model data parameter for GH_ObjectDrafting; only the preferred cast is overridden, and
  ''' everything else is inherited.
  ''' </summary>
  Public Class Param_ObjectDrafting
    Inherits GH_ModelDataParam(Of GH_ObjectDrafting)


#Region "GH_Param Methods"

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("064047C9-100F-433F-AE97-083EB305D82A")

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.primary

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDrafting
      ' No preferred conversion is offered, whatever the input.
      Return Nothing
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Persistent parameter for GH_ObjectDraftingColor with inert cast, prompt and menu hooks.
  ''' </summary>
  Public Class Param_ObjectDraftingColor
    Inherits GH_PersistentParam(Of GH_ObjectDraftingColor)

#Region "GH_Param Methods"

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("EDDF4702-7D7D-4BA2-9CD9-C601D271E412")

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.quarternary

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingColor
      ' No preferred conversion is offered for any data.
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingColor) As GH_GetterResult
      ' Returns the enum default and leaves value untouched.
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingColor)) As GH_GetterResult
      Return Nothing
    End Function

    Protected Overrides Function Prompt_ManageCollection(values As Kernel.Data.GH_Structure(Of GH_ObjectDraftingColor)) As Boolean
      ' Return Nothing in a Boolean function yields False.
      Return Nothing
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' The three empty menu overrides replace the base ones, so no set-one, set-many or manage
    ''' items are added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Persistent parameter for GH_ObjectDraftingLinetype, built to the same pattern as the colour
  ''' parameter.
  ''' </summary>
  Public Class Param_ObjectDraftingLinetype
    Inherits GH_PersistentParam(Of GH_ObjectDraftingLinetype)
#Region "GH_Param Methods"

    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("5D6DCA90-5434-4D91-B8A4-C9132DC37042")

    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.quarternary

    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingLinetype
      ' Declines any preferred conversion.
      Return Nothing
    End Function


    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingLinetype) As GH_GetterResult
      Return Nothing
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingLinetype)) As GH_GetterResult
      Return Nothing
    End Function
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Persistent parameter for GH_ObjectDraftingLineWeight, following the same inert-hook pattern.
  ''' </summary>
  Public Class Param_ObjectDraftingLineWeight
    Inherits GH_PersistentParam(Of GH_ObjectDraftingLineWeight)

#Region "GH_Param Methods"

    ''' <summary>
    ''' The id ties saved documents to this parameter type; the other classes here are kept apart by
    ''' their own distinct ids.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid = New Guid("5246deb4-c453-4f41-89a6-4e7a9461df1f")

    Public Overrides ReadOnly Property Exposure As GH_Exposure = GH_Exposure.quarternary

    Protected Overrides ReadOnly Property Icon As Bitmap = Nothing

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDraftingLineWeight
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDraftingLineWeight) As GH_GetterResult
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDraftingLineWeight)) As GH_GetterResult
      Return Nothing
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' With no body, the function returns False by default.
    ''' </summary>
    Protected Overrides Function Prompt_ManageCollection(values As Kernel.Data.GH_Structure(Of GH_ObjectDraftingLineWeight)) As Boolean
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class

End Namespace
