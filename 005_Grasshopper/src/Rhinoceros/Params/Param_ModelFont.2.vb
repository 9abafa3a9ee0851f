Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Params

  ''' <summary>
  ''' Represents a font parameter.
  ''' </summary>
  Public Class Param_ModelFont

    Inherits GH_PersistentParam(Of ModelFont)

    #Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the Param_ModelFont class.
    ''' </summary>
    Public Sub New()
      ' Registered under Params > Revit with secondary exposure.
      MyBase.New("Font", "F", "Contains a collection of font", "Params", "Revit")
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("94F5E836-A78B-40D4-AD10-B31F3720D595")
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
    ''' Gets the icon of this parameter.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Font
      End Get
    End Property

    ''' <summary>
    ''' Casts the volatile data of a particular index to this instance's data type.
    ''' </summary>
    ''' <param name="data">Data to cast to this instance's type.</param>
    Protected Overrides Function PreferredCast(data As Object) As ModelFont

      ' A ModelFont passes through; anything else becomes a default ModelFont rather than Nothing,
      ' so a failed cast still yields a value.
      Dim ghmg As ModelFont = TryCast(data, ModelFont)

      If ghmg IsNot Nothing Then
        Return ghmg
      End If

      Return New ModelFont()
    End Function

    #End Region


    #Region "Menu Items"


    ''' <summary>
    ''' Appends the 'Set one Font' prompt to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' An informational item named after the runtime type; no click handler is given.
      Menu_AppendItem(menu, $"Defaulted {Me.GetType().Name}, add the set font component ")
    End Sub

    ''' <summary>
    ''' Appends the 'Set multiple Fonts' prompt to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' Same message as the single prompt, pointing to the set font component.
      Menu_AppendItem(menu, $"Defaulted {Me.GetType().Name}, add the set font component  ")
    End Sub

    ''' <summary>
    ''' Appends the remaining menu items to the existing menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      Menu_AppendSeparator(menu)

      MyBase.Menu_AppendManageCollection(menu)
    End Sub
    ''' <summary>
    ''' Query the user for a new Font(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelFont) As GH_GetterResult

      ' Prompts always cancel, so fonts cannot be typed in.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Query the user for a collection of Fonts(override of values is not allowed).
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of ModelFont)) As GH_GetterResult

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Custom UI for this menu item displays a reduced Font object.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As System.Windows.Forms.ToolStripMenuItem

      Dim menu_item As System.Windows.Forms.ToolStripMenuItem = MyBase.Menu_CustomMultiValueItem()
      ' The base must return an item here; Nothing would throw on Text.
      menu_item.Text = "Manage Fonts..."
      Return menu_item
    End Function

    #End Region

  End Class

End Namespace
