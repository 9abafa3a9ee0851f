Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports System.Collections.Generic

Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a special parameter for manipulating tree index paths.
  ''' </summary>
  Public Class Param_StructurePath
    Inherits GH_PersistentParam(Of GH_StructurePath)

    ''' <summary>
    ''' Represents this Parameter's Unique ID
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("117d0d0d-83d9-4f2e-8d6a-a3825260fa22")
      End Get
    End Property

    Protected Overrides Function InstantiateT() As GH_StructurePath
      Return New GH_StructurePath()
    End Function

    ''' <summary>
    ''' Change the prompt to include paths.
    ''' </summary>
    ''' <param name="value">Value to fill.</param>
    ''' <returns>Success or failure.</returns>
    Protected Overloads Overrides Function Prompt_Singular(ByRef value As GH_StructurePath) As GH_GetterResult
      ' Both prompts always cancel, so paths cannot be picked from the document.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Change the prompt to include paths.
    ''' </summary>
    ''' <param name="values">Values to fill.</param>
    ''' <returns>Success or failure.</returns>
    Protected Overloads Overrides Function Prompt_Plural(ByRef values As List(Of GH_StructurePath)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function


#Region "UI Methods"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The flags are combined with Or, so both levels apply.
        Return GH_Exposure.senary Or GH_Exposure.obscure
      End Get
    End Property

#End Region

#Region "Icon Display"
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_PATH
      End Get
    End Property
#End Region

#Region "Menu Append Handlers"
    ''' <summary>
    ''' Suppresses the prompt for multiple values.
    ''' </summary>
    ''' <param name="menu">The menu to append to</param>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Appends the editor to the stack.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' With no persistent path the box starts empty, so FirstItem may be Nothing here.
      Dim text As String = String.Empty
      Dim first As GH_StructurePath = Persistent_Data.FirstItem
      If first IsNot Nothing Then text = first.ToString
      ' The editor is focused before the text item is appended to the menu.
      Grasshopper.Instances.DocumentEditor.Focus()
      ' Append a textbox element to the menu.
      Dim item As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      GH_DocumentObject.Menu_AppendTextItem(item.DropDown, text, AddressOf Menu_SinglePathValueKeyDown, AddressOf Menu_SinglePathValueTextChanged, True, 50, True)
      Return item
    End Function

    ''' <summary>
    ''' Both handlers are empty, so editing the text does not change the persistent data.
    ''' </summary>
    Protected Sub Menu_SinglePathValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal iText As String)

    End Sub

    Protected Sub Menu_SinglePathValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)

    End Sub

#End Region


    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        ' Without a help server, or with another help browser configured, the fixed address is
        ' returned instead of the page.
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_structurepath
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function
  End Class
End Namespace
