Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Param_LatLonLocation class. Represents geographical locations.
  ''' </summary>
  Public Class Param_LatLonLocation
    Inherits GH_PersistentParam(Of GH_LonLatCoordinate)


#Region "Name And Category"

    ''' <summary>
    ''' Passes the name, nickname, description and the Params/Primitive category to the base through
    ''' a single description object, so the parameter needs no other setup here.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Location", "Loc", "Contains a collection of geographic locations", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    ''' <summary>
    ''' Gives the persistent base a new default coordinate whenever it needs a blank value to fill.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_LonLatCoordinate
      Return New GH_LonLatCoordinate()
    End Function

#End Region

#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Reports the quarternary exposure level, the same one the shader parameter uses.
        Return GH_Exposure.quarternary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Builds the same fixed Guid on every call, so every instance reports one identity for
        ' this parameter type.
        Return New Guid("{81239CA2-F59C-4475-9CAB-1002a999cef6}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_location
      End Get
    End Property


    Public Overrides ReadOnly Property TypeName As String
      Get
        ' Keeps the base type name unchanged.
        Return MyBase.TypeName
      End Get
    End Property

#End Region

#Region "Menu"

#End Region

    ''' <summary>
    ''' The values argument is not filled; PromptFeatureLocation receives only this parameter.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_LonLatCoordinate)) As GH_GetterResult
      ' Returns the location prompt's result as it is; values is never written, so a Nothing
      ' passed in from Prompt_Singular stays Nothing.
      Return GH_ParamUtil.PromptFeatureLocation(Me)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_LonLatCoordinate) As GH_GetterResult
      ' Passes Nothing as the list, so the single and multiple prompts run the same location
      ' prompt.
      Return Prompt_Plural(Nothing)
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' Keeps the base multi-value menu item unchanged.
      Return MyBase.Menu_CustomMultiValueItem()
    End Function
  End Class
End Namespace
