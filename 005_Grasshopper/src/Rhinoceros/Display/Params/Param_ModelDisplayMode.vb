' Provides a Rhino display-mode parameter that can be set by typing a mode name at the command
' line or by picking several modes in a list in its context menu. Menu_CustomMultiValueItem builds
' the list box, and RefreshList fills it and reselects the current content.
' ListBox_SelectedIndexChanged then replaces the persistent data with every selected mode and
' re-solves.
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>
  ''' ModelDisplayMode Goo Parameter
  ''' </summary>
  Public NotInheritable Class Param_ModelDisplayMode
    Inherits ModelContentParam(Of ModelDisplayMode)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{64539BD9-E33E-4CFF-91DC-4987E8040D48}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelDisplayMode_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Display Mode", "Display Mode", "Contains a collection of display modes", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelDisplayMode
      Return ModelDisplayMode.Cast(data)
    End Function

    ''' <summary>
    ''' Looks the typed name up with DisplayModeDescription.FindByName. An unknown name cancels the
    ''' prompt rather than asking again.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelDisplayMode) As GH_GetterResult
      Dim gs = New Input.Custom.GetString
      ' Offers the Wireframe mode's local name as the default answer.
      gs.SetDefaultString(DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId).LocalName)
      gs.SetCommandPrompt($"{TypeName} Name")
      gs.AcceptNothing(True)
      Select Case gs.Get()
        Case Input.GetResult.[String]
          Dim m = DisplayModeDescription.FindByName(gs.StringResult)
          If m Is Nothing Then Return GH_GetterResult.cancel
          value = New ModelDisplayMode(m.Id)
          Return GH_GetterResult.success
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelDisplayMode)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Returns no menu item when the parameter has sources or no Rhino document is active, so the
    ''' picker appears only where persistent data is in effect.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If SourceCount > 0 Then Return Nothing
      If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim menu_item = New ToolStripMenuItem($"Set {"Display Modes"}")
      Dim lb = New ListBox With {.DisplayMember = "DisplayName", .BorderStyle = BorderStyle.FixedSingle}
      lb.Width = CInt(150 * GH_GraphicsUtil.UiScale)
      lb.Height = CInt(150 * GH_GraphicsUtil.UiScale)
      ' MultiExtended lets the user select several modes at once, and each selected mode becomes
      ' one persistent value.
      lb.SelectionMode = SelectionMode.MultiExtended
      lb.Sorted = False
      AddHandler lb.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu_item.DropDown, lb, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(lb)
      Return menu_item
    End Function

    ''' <summary>
    ''' Detaches the selection handler while rebuilding the list, so clearing the items and
    ''' reselecting them programmatically does not overwrite persistent data.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.Items.Clear()
      Dim modes = DisplayModeDescription.GetDisplayModes()
      For Each mdm In modes
        ' Only display modes that can be assigned to objects are listed.
        If Not mdm.AllowObjectAssignment Then Continue For
        Dim displayMode = New ModelDisplayMode(mdm.Id)
        displayMode.PullReference(Nothing)
        listBox.Items.Add(displayMode)
      Next

      ' Items that the inherited SelectedContent returns for the listed modes are reselected to
      ' reflect what is currently stored.
      For Each i In Me.SelectedContent(listBox.Items.OfType(Of ModelDisplayMode))
        listBox.SelectedItems.Add(i)
      Next
      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Replaces all persistent data with the current selection, recording undo first. It clears the
    ''' owning document's reference table before expiring the solution.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      RecordPersistentDataEvent($"Set: {NickName}")
      Me.PersistentData.Clear()
      Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelDisplayMode))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      Dim doc = OnPingDocument()
      If doc IsNot Nothing Then doc.ClearReferenceTable()
      ExpireSolution(True)
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      ' nada
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      ' nada
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      ' nada
    End Sub

  End Class

End Namespace
