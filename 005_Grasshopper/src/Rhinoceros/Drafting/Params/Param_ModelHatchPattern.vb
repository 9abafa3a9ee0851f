' Holds model hatch patterns that refer to hatch patterns in the active Rhino document. Values
' come in three ways: incoming data goes through ModelHatchPattern.Cast, a command-line prompt
' takes a pattern name or the Hollow/Solid options, and a multi-select list box in the context
' menu replaces the persistent data and expires the solution. The list box and the document menu
' items are offered only while the parameter has no sources. Shared handlers add the default
' patterns, import a .pat file, or open the document's hatch page, and both adding handlers skip
' names the document already has.
Imports System.Drawing
Imports Eto.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Registers this parameter for autocomplete against the listed component ids, one of them on
  ''' both the input and output side.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{E8220404-E41F-4845-B733-DB281B49E73B}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{C20ABB6A-C8DA-48AE-9ED8-285BC09E00FF}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}")>
  Public NotInheritable Class Param_ModelHatchPattern
    Inherits ModelContentParam(Of ModelHatchPattern)

#Region "Instance"
    ''' <summary>
    ''' Fixed identity of this parameter type, so it must not change once documents refer to it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{347F62F4-3C6E-4156-A92E-49CB5ADE89DC}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelHatchPattern_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Hatch Pattern", "Hatch Pattern", "Contains a collection of model hatch patterns", "Params", "Rhino"))
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Function PreferredCast(data As Object) As ModelHatchPattern
      Return ModelHatchPattern.Cast(data)
    End Function

    ''' <summary>
    ''' Loops on the Rhino command line until a pattern is chosen or input ends. An option returns
    ''' the built-in Hollow or Solid value, a name found in the hatch table returns a reference by
    ''' that pattern's Id, and an unknown name prints a message and prompts again. It returns cancel
    ''' straight away when there is no active document.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelHatchPattern) As GH_GetterResult
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Do
        Dim gs = New Rhino.Input.Custom.GetString()

        ' The current pattern's name is offered as the default; if the table returns Nothing for
        ' that index, no default is set.
        Dim index As Integer = document.HatchPatterns.CurrentHatchPatternIndex
        Dim pattern As HatchPattern = document.HatchPatterns.Item(index)

        If pattern IsNot Nothing Then
          gs.SetDefaultString(pattern.Name)
        End If

        gs.SetCommandPrompt($"{TypeName} Name")
        ' Empty input yields GetResult.Nothing, which falls to Case Else and cancels.
        gs.AcceptNothing(True)

        Dim hollowOption = gs.AddOption(ModelHatchPattern.Hollow.Name)
        Dim solidOption = gs.AddOption(ModelHatchPattern.Solid.Name)

        Select Case gs.Get()

          Case GetResult.Option
            Dim option_index = gs.OptionIndex()
            ' An option index that matches neither option leaves the Select and starts a fresh
            ' prompt.
            If option_index = hollowOption Then
              value = ModelHatchPattern.Hollow
              Return GH_GetterResult.success
            ElseIf option_index = solidOption Then
              value = ModelHatchPattern.Solid
              Return GH_GetterResult.success
            End If

          Case GetResult.String
            ' The match is by name, but the stored value keeps the pattern's Id.
            Dim hatchPattern = document.HatchPatterns.FindName(gs.StringResult)
            If hatchPattern IsNot Nothing Then
              value = New ModelHatchPattern(hatchPattern.Id)
              Return GH_GetterResult.success
            End If

            RhinoApp.WriteLine($"{TypeName} '{gs.StringResult}' is not present on active Rhino document.")

          ' Cancel, Nothing and any other result end the loop and return cancel.
          Case Else
            Exit Do
        End Select
      Loop

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' No multi-value prompt exists here; several patterns are chosen through the list box from
    ''' Menu_CustomMultiValueItem.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelHatchPattern)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Returns Nothing when the parameter has sources or there is no active document. The list box
    ''' size scales with UiScale, so at a scale of 1.5 it is 225 by 225. The handler is attached
    ''' here, and RefreshList detaches it only while it fills the list.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim item = New ToolStripMenuItem($"Set Hatch Patterns")

        Dim control = New System.Windows.Forms.ListBox()
        control.DisplayMember = "DisplayName"
        control.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        control.Width = 150 * GH_GraphicsUtil.UiScale
        control.Height = 150 * GH_GraphicsUtil.UiScale
        control.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        control.Sorted = False
        AddHandler control.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

        GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, control, Nothing, True, 150 * GH_GraphicsUtil.UiScale, True)

        RefreshList(control)

        Return item
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Detaches the selection handler so that clearing, filling and reselecting do not run
    ''' ListBox_SelectedIndexChanged and overwrite the persistent data. Deleted and reference
    ''' patterns are skipped and table order is kept. Each item pulls its reference so DisplayName
    ''' can be shown. The method relies on its caller having confirmed an active document.
    ''' </summary>
    Private Sub RefreshList(listBox As System.Windows.Forms.ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim document As RhinoDoc = Instances.ActiveRhinoDoc

      For Each hatchPattern In document.HatchPatterns
        If hatchPattern.IsDeleted Then Continue For
        If hatchPattern.IsReference Then Continue For

        Dim item = New ModelHatchPattern(hatchPattern.Id)
        item.PullReference(document)

        listBox.Items.Add(item)
      Next

      ' Reselects the entries SelectedContent returns, so the list opens showing the current
      ' content.
      For Each item In SelectedContent(listBox.Items.OfType(Of ModelHatchPattern))
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Records an undo event, then replaces all persistent data with the current selection; an
    ''' empty selection leaves it empty. It then clears the document's reference table and expires
    ''' the solution so downstream components recompute.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, System.Windows.Forms.ListBox)
      If listBox IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelHatchPattern))
        OnObjectChanged(GH_ObjectEventType.PersistentData)

        OnPingDocument()?.ClearReferenceTable()
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Document management items appear only when nothing feeds this parameter.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      If SourceCount = 0 Then
        AppendDocumentMenuItems(menu)
      End If
    End Sub

    ''' <summary>
    ''' Shared, so these three items can be appended to any drop-down without an instance.
    ''' </summary>
    Friend Shared Sub AppendDocumentMenuItems(menu As ToolStripDropDown)
      Menu_AppendItem(menu, $"Add Default Patterns", AddressOf Menu_AddDefaultItems, True, False)
      Menu_AppendItem(menu, $"Import Patterns…", AddressOf Menu_ImportItems, True, False)
      Menu_AppendItem(menu, $"Manage Document Patterns…", AddressOf Menu_ManageDocumentItems, True, False)
    End Sub

    ''' <summary>
    ''' Adds any of the ten built-in patterns whose Path the hatch table cannot find by name, all
    ''' under one undo record. Patterns already present are left as they are.
    ''' </summary>
    Private Shared Sub Menu_AddDefaultItems(sender As Object, e As EventArgs)
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document IsNot Nothing Then
        Dim reference_items = {ModelHatchPattern.Hollow, ModelHatchPattern.Solid, ModelHatchPattern.Hatch1, ModelHatchPattern.Hatch2, ModelHatchPattern.Hatch3, ModelHatchPattern.Dash, ModelHatchPattern.Grid, ModelHatchPattern.Grid60, ModelHatchPattern.Plus, ModelHatchPattern.Squares}

        Using New RhinoDocUndoRecord(document, $"Add Default Patterns")
          For Each reference In reference_items
            Dim entry = document.HatchPatterns.FindName(reference.Path)
            If entry Is Nothing Then
              document.HatchPatterns.Add(reference.ToHatchPattern(Nothing, Nothing))
            End If
          Next
        End Using

      End If
    End Sub

    ''' <summary>
    ''' Opens a single-file .pat dialog; if ReadFromFile returns Nothing, nothing is added. Patterns
    ''' whose names already exist are skipped, and the additions share one undo record.
    ''' </summary>
    Private Shared Sub Menu_ImportItems(sender As Object, e As EventArgs)
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document IsNot Nothing Then
        Dim dialog = New OpenFileDialog() With {.Title = "Select a file", .MultiSelect = False, .CheckFileExists = True}
        dialog.Filters.Add(New FileFilter("Hatch pattern Files (*.pat)", ".pat"))

        Dim result As DialogResult = dialog.ShowDialog(Instances.EtoDocumentEditor)
        If result = DialogResult.Ok Then
          Dim entries As HatchPattern() = HatchPattern.ReadFromFile(dialog.FileName, True)

          If entries IsNot Nothing Then
            Using New RhinoDocUndoRecord(document, $"Import Patterns")
              For Each entry In entries
                Dim existing = document.HatchPatterns.FindName(entry.Name)
                If existing Is Nothing Then
                  document.HatchPatterns.Add(entry)
                End If
              Next
            End Using
          End If
        End If

      End If
    End Sub

    ''' <summary>
    ''' Runs Rhino's scripted document properties command on the Hatch page for the active document.
    ''' </summary>
    Private Shared Sub Menu_ManageDocumentItems(sender As Object, e As EventArgs)
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document IsNot Nothing Then
        RhinoApp.RunScript(document.RuntimeSerialNumber, "!_-DocumentPropertiesPage _Hatch", False)
      End If
    End Sub
#End Region

  End Class

End Namespace
