Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Represents a meshing parameters parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{1B0EE096-CC76-4847-8941-04A9E256DE76}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{255CA3E9-2C1E-443a-A404-E76B5C63F4CB}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  Public NotInheritable Class Param_ModelMeshingParameters
    Inherits GH_PersistentParam(Of ModelMeshingParameters)

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the Param_ModelMeshingParameters class.
    ''' </summary>
    Public Sub New()
      ' Registered under Params > Revit with septenary exposure.
      MyBase.New("Meshing Parameters", "MP", "Contains a collection of meshing parameters.", "Params", "Revit")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The ParameterAutocomplete attributes on this class use this same GUID for both input and
        ' output, so they must change together.
        Return New Guid("852629fd-531d-43a5-87c3-7fa5a3c4dd6b")
      End Get
    End Property

    ''' <summary>
    ''' Gets the exposure of this parameter in the UI.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.septenary
      End Get
    End Property

    ''' <summary>
    ''' Gets the icon of this parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Casts the volatile data of a particular index to this instance's data type.
    ''' </summary>
    ''' <param name="data">Data to cast to this instance's type.</param>
    Protected Overrides Function PreferredCast(data As Object) As ModelMeshingParameters
      ' Anything other than ModelMeshingParameters gives Nothing.
      Return TryCast(data, ModelMeshingParameters)
    End Function

#End Region

    ''' <summary>
    ''' Query the user for new meshing parameters(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelMeshingParameters) As GH_GetterResult
      ' Prompts always cancel, so values come only from inputs or stored data.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Query the user for a collection of meshing parameters(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelMeshingParameters)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim menu_item As New ToolStripMenuItem("Set Meshing Parameters")
      ' The item shows in the menu but is disabled, so a single value cannot be set from it.
      menu_item.Enabled = False
      Return menu_item
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim menu_item As ToolStripMenuItem = MyBase.Menu_CustomMultiValueItem()
      ' Renamed only when the base supplies an item.
      If menu_item IsNot Nothing Then
        menu_item.Text = "Manage Meshing Parameters..."
      End If
      Return menu_item
    End Function

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      Menu_AppendSeparator(menu)
      ' The separator goes before the base collection items.
      MyBase.Menu_AppendManageCollection(menu)
    End Sub

  End Class

End Namespace
