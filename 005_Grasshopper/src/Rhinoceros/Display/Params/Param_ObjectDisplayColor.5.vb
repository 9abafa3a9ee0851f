' Declares a persistent parameter for GH_ObjectDisplayColor values with every interactive entry
' point disabled. Data enters through PreferredCast, from wires or stored state. The singular and
' plural prompts cancel with Nothing, Prompt_ManageCollection returns False, and the three menu
' hooks contribute no items.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ObjectDisplayColor
    Inherits GH_PersistentParam(Of GH_ObjectDisplayColor)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{fa3c99a8-c32f-45fd-8499-f566cd0dcf93}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Or-ing keeps the base exposure and adds the obscure flag.
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_ObjectColor
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDisplayColor
      Return New GH_ObjectDisplayColor(data)
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As System.Windows.Forms.ToolStripDropDown)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ObjectDisplayColor) As GH_GetterResult
      ' Clearing the ByRef value before cancelling leaves the caller with no colour to store.
      value = Nothing
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ObjectDisplayColor)) As GH_GetterResult
      values = Nothing
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_ManageCollection(values As GH_Structure(Of GH_ObjectDisplayColor)) As Boolean
      ' Returns False without touching values, so the structure passed in is left exactly as it
      ' came.
      Return False
    End Function
  End Class
End Namespace
