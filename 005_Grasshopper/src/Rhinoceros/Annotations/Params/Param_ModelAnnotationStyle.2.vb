Imports System
Imports System.Collections.Generic


Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Runtime

Namespace Grasshopper.Rhinoceros.Annotations.Params
  ''' <summary>
  ''' Represents an AnnotationStyle Goo wrapper class.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{62f8596e-ad64-4012-91d4-9fde13b96442}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{62f8596e-ad64-4012-91d4-9fde13b96442}")>
  Public NotInheritable Class Param_ModelAnnotationStyle
    Inherits Rhinoceros.Params.ModelContentParam(Of ModelAnnotationStyle)

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the Param_ModelAnnotationStyle class.
    ''' </summary>
    Public Sub New()

      ' Registered under Params > Revit with secondary exposure. Built on ModelContentParam rather
      ' than GH_PersistentParam.
      MyBase.New("Annotation style", "DS", "Represents an annotation style.", "Params", "Revit")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The ParameterAutocomplete attributes on this class name a different GUID from this one.
        Return New Guid("804CCEBF-4A81-40CC-A564-73CFF552419F")
      End Get
    End Property

    ''' <summary>
    ''' Gets the exposure of this parameter in the UI.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Gets the fallback icon used when no annotation style is available.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.DimensionStyle
      End Get
    End Property

    ''' <summary>
    ''' Casts the volatile data of a particular index to this instance's data type.(used internally)
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ModelAnnotationStyle
      ' Defers to the base casting so incoming data is preserved.
      Return MyBase.PreferredCast(data)
    End Function

#End Region

#Region "UI methods"

    ''' <summary>
    ''' Query the user for a new AnnotationStyle(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelAnnotationStyle) As GH_GetterResult
      ' Prompts always cancel, so styles cannot be typed in.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Query the user for a collection of annotation styles(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelAnnotationStyle)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Custom UI for this menu item displays a reduced annotation style object.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim menu_item As ToolStripMenuItem = MyBase.Menu_CustomMultiValueItem()

      ' The base must return an item here; Nothing would throw on Text.
      menu_item.Text = "Manage Annotation styles..."
      Return menu_item
    End Function

    ''' <summary>
    ''' Appends the 'Set one AnnotationStyle' prompt to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' Informational item named after the runtime type, pointing to the set component.
      Menu_AppendGenericCallback(menu, $"Defaulted {Me.GetType().Name}, add the set Annotation Textstyle parameter component")
    End Sub

    ''' <summary>
    ''' Provides special menu items to distinguish between persistent data state and network state
    ''' </summary>
    ''' <param name="menu">Menu to place the actions in.</param>
    Friend Shared Sub AppendDocumentMenuItems(menu As ToolStripDropDown)

    End Sub

    ''' <summary>
    ''' Appends the remaining menu items to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' The separator goes before the base collection items.
      Menu_AppendSeparator(menu)

      MyBase.Menu_AppendManageCollection(menu)
    End Sub

#End Region

  End Class
End Namespace
