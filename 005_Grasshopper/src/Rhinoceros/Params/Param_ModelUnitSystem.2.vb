Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Represents a Rhino Object unit system Goo wrapper class.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{C14E5CC8-AA4E-48EC-B95B-39F96DD36D79}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{C14E5CC8-AA4E-48EC-B95B-39F96DD36D79}")>
  Public NotInheritable Class Param_ModelUnitSystem
    Inherits GH_PersistentParam(Of ModelUnitSystem)

#Region "Constructors"


    ''' <summary>
    ''' Initializes a new instance of the RhinoUnitSystem class.
    ''' </summary>
    Public Sub New()
      ' Registered under Params > Revit with septenary exposure.
      MyBase.New("Unit System", "US" , "Contains a collection of unit systems." , "Params" , "Revit")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The ParameterAutocomplete attributes on this class use this same GUID for input and
        ' output, so they must change together.
        Return New Guid("C14E5CC8-AA4E-48EC-B95B-39F96DD36D79")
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
    ''' Gets the fallback icon used when no unit systems are available.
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
    Protected Overrides Function PreferredCast(data As Object) As ModelUnitSystem


      ' Ignores data and always returns a default ModelUnitSystem.
      Return New ModelUnitSystem()
    End Function

#End Region

    ''' <summary>
    ''' Query the user for a new unit system(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelUnitSystem) As GH_GetterResult


      ' Prompts always cancel, so unit systems cannot be typed in.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Query the user for a collection of unit systems(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelUnitSystem)) As GH_GetterResult


      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Custom UI for this menu item displays a reduced UnitSystem object.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

      Dim menu_item As ToolStripMenuItem = MyBase.Menu_CustomMultiValueItem()
      ' The base must return an item here; Nothing would throw on Text.
      menu_item.Text = "Manage Unit Systems..."
      Return menu_item
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)

      ' The single and multiple prompts add the same informational entry.
      Menu_AppendGenericCallback(menu, $"Defaulted {Me.GetType().Name}, add the new view parameter component")
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)

      Menu_AppendGenericCallback(menu, $"Defaulted {Me.GetType().Name}, add the new view parameter component")
    End Sub


    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)


      ' The separator goes before the base collection items.
      Menu_AppendSeparator(menu)
      MyBase.Menu_AppendManageCollection(menu)
    End Sub

  End Class

End Namespace
