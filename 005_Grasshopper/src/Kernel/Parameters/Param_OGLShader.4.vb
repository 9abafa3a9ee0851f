Imports System.Windows.Forms
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports System.Drawing

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Param_OGLShader, works as an input and output class.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  Public Class Param_OGLShader
    Inherits GH_PersistentParam(Of GH_Material)

#Region "Name and Category"

    Public Sub New()
      ' Registers the name, nickname, description and the Params/Primitive category through one
      ' description object; the base builds the parameter's identity from it.
      MyBase.New(New GH_InstanceDescription("Shader", "Shader", "Contains a collection of display materials", "Params", "Primitive"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_Material
      ' Gives the persistent base a new default material whenever it needs a blank value to fill.
      Return New GH_Material()
    End Function
#End Region

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' Keeps the base single-value menu item unchanged.
      Return MyBase.Menu_CustomSingleValueItem()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Material) As GH_GetterResult
      ' Always cancels, so the prompt leaves value untouched.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Material)) As GH_GetterResult
      ' Always cancels, so the prompt leaves the list untouched.
      Return GH_GetterResult.cancel
    End Function

#Region "Menu"

#End Region

#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Reports the quarternary exposure level, the same one the location parameter uses.
        Return GH_Exposure.quarternary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        ' Takes the icon from the embedded resources, so it is not drawn in code.
        Return My.Resources.param_oglshader
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' Keeps the base type name unchanged.
        Return MyBase.TypeName
      End Get
    End Property

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' Hands the single-value prompt menu to the base unchanged; this class's own prompt methods
      ' both return cancel.
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' Hands the multi-value prompt menu to the base unchanged.
      MyBase.Menu_AppendPromptMore(menu)
    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String
      ' Returns the help page from an embedded resource string, so the help text is not built in
      ' code.
      Return My.Resources.GH_HtmlHelp_Param_OGLShader
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Builds the same fixed Guid on every call, so every instance reports one identity for
        ' this parameter type.
        Return New Guid("{91ccde16-47b6-4b38-9c8f-d734642f71ff}")
      End Get
    End Property
  End Class
End Namespace
