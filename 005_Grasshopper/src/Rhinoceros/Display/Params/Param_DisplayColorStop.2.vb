' Provides a hidden Grasshopper parameter that holds color stop data. It converts raw ColorStop
' values into stop goo. It offers no menu prompt entries, and both of its prompts cancel, so stops
' arrive only through wires or casts.
#Region "Using statements"

Imports System
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Display

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Parameters

Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Display

#End Region

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_DisplayColorStop
    Inherits GH_PersistentParam(Of GH_DisplayColorStop)

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ColorStop_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' This fixed Guid identifies the parameter type in saved definitions, and changing it
        ' breaks matching with existing files.
        Return New System.Guid("{ad13f223-bb9e-48d8-a5ab-51b2557bd69e}")
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Color Stop", "Color Stop", "Contains a collection of color stops", "Params", "Primitive"))
    End Sub

#Region "Shared Setup & Reconstruction"

#End Region

#Region "Casting"
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_DisplayColorStop
      ' Only ColorStop instances are wrapped; any other input gives Nothing from this method.
      If TypeOf data Is ColorStop Then Return New GH_DisplayColorStop(DirectCast(data, ColorStop))
      Return Nothing
    End Function
#End Region

#Region "Attribute Construction"
    ''' <summary>
    ''' Both menu hooks are empty, so no prompt entries appear.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub
#End Region

#Region "Prompt Construction"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_DisplayColorStop) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DisplayColorStop)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

  End Class
End Namespace
