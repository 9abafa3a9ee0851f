' Defines a hidden Grasshopper parameter holding ModelDisplayMode values, filed under Rhino,
' Params, and converts incoming data with ModelDisplayMode.Cast. A single value can be chosen on
' the Rhino command line; several can be chosen at once in a list box menu showing ByView and
' every display mode that allows object assignment. Selecting in the list replaces persistent data
' and recomputes the solution, while the default prompt-one and manage-collection menu entries are
' suppressed.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports My.Resources
Imports Rhino
Imports Rhino.Display
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Linq

Namespace Grasshopper.Rhinoceros.Display.Params

  Public NotInheritable Class Param_ObjectDisplayMode
    Inherits ModelContentParam(Of ModelDisplayMode)

    Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display Mode", "Display Mode", "Contains a collection of object display modes", "Rhino", "Params"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' This GUID is the saved identity of this parameter type.
        Return New Guid("{8AA197E1-20FC-4662-8C05-1474668D3636}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_ObjectDisplayMode_24x24
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As ModelDisplayMode
      Return ModelDisplayMode.Cast(data)
    End Function

    ''' <summary>
    ''' Loops until a result is produced. The ByView option, labelled with its DisplayName,
    ''' succeeds, as does a display-mode name that is found; an unknown name or any other get result
    ''' cancels. An option result with a different index falls through the Select and prompts again.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelDisplayMode) As GH_GetterResult

      While True
        Dim gs = New GetString

        ' The Wireframe mode's local name is offered as the default entry.
        gs.SetDefaultString(DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId).LocalName)
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))

        gs.AcceptNothing(True)

        gs.AcceptNothing(True)

        Dim optByView = gs.AddOption(ModelDisplayMode.ByView.DisplayName)

        Select Case gs.Get()

          Case GetResult.Option
            If gs.OptionIndex() = optByView Then
              value = ModelDisplayMode.ByView
              Return GH_GetterResult.success
            End If


          Case GetResult.String
            Dim descr = DisplayModeDescription.FindByName(gs.StringResult())

            If descr Is Nothing Then
              Return GH_GetterResult.cancel
            End If
            value = New ModelDisplayMode(descr.Id)
            Return GH_GetterResult.success

          Case Else
            Return GH_GetterResult.cancel

        End Select

      End While

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Plural prompting always cancels; multiple values are set through the list box menu.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelDisplayMode)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The item is built only when no sources are connected and a Rhino document is active;
    ''' otherwise Nothing is returned and no item is shown.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then

        Dim item As New ToolStripMenuItem($"Set {"Display Modes"}")
        Dim listBox = New ListBox With {
                    .DisplayMember = "DisplayName",
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(150 * GH_GraphicsUtil.UiScale),
                    .Height = CInt(150 * GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
            }
        AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        Menu_AppendCustomItem(item.DropDown, listBox, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        RefreshList(listBox)

        Return item

      End If

      Return Nothing

    End Function

    ''' <summary>
    ''' Detaches the selection handler while repopulating, so programmatic changes do not overwrite
    ''' persistent data. ByView is listed first, then each object-assignable mode after
    ''' PullReference(Nothing), and finally the current content is reselected.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)

      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      listBox.Items.Add(ModelDisplayMode.ByView)

      Dim doc = Instances.ActiveRhinoDoc
      Dim modes As DisplayModeDescription() = DisplayModeDescription.GetDisplayModes()
      For Each mode As DisplayModeDescription In modes
        If mode.AllowObjectAssignment Then
          Dim displayMode = New ModelDisplayMode(mode.Id)
          displayMode.PullReference(Nothing)
          listBox.Items.Add(displayMode)
        End If
      Next

      For Each displayMode In SelectedContent(listBox.Items.OfType(Of ModelDisplayMode)())
        listBox.SelectedItems.Add(displayMode)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Records an undo event, replaces persistent data with the selected modes in list order, then
    ''' notifies, clears the reference table and expires the solution.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then

        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelDisplayMode))
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        OnPingDocument()?.ClearReferenceTable()
        ExpireSolution(True)

      End If

    End Sub

    ''' <summary>
    ''' Empty overrides drop the default prompt and manage-collection menu entries.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' Do nothing
    End Sub

  End Class

End Namespace
