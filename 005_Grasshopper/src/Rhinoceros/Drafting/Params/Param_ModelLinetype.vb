' Holds model linetypes that refer to linetypes in the active Rhino document, plus a built-in
' Continuous value. Values come from ModelLinetype.Cast, from a command-line prompt that takes a
' name or the Continuous option, or from a multi-select list box that replaces the persistent data
' and expires the solution. The list box and the document menu items are offered only while the
' parameter has no sources. Shared handlers add the default linetypes, import a .lin file, or open
' the document's linetype page, and both adding handlers skip names the document already has.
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
  ''' The same component id is registered for autocomplete on both the input and the output side.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{40abbc84-7bc1-4b05-bb32-10976d2e7157}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{40abbc84-7bc1-4b05-bb32-10976d2e7157}")>
  Public NotInheritable Class Param_ModelLinetype
    Inherits ModelContentParam(Of ModelLinetype)

#Region "Instance"
    ''' <summary>
    ''' Fixed identity of this parameter type, so it must not change once documents refer to it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C2C85A16-98F4-4F29-B1E4-9EA45744F80E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelLinetype_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Linetype", "Linetype", "Contains a collection of model linetypes", "Params", "Rhino"))
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Function PreferredCast(data As Object) As ModelLinetype
      Return ModelLinetype.Cast(data)
    End Function

    ''' <summary>
    ''' Prompts until a linetype is chosen or input ends. The Continuous option or typed name
    ''' returns the built-in value without a table lookup; any other name is looked up with Find,
    ''' where a negative index means not found and leads to a message and a new prompt. It returns
    ''' cancel when there is no active document.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelLinetype) As GH_GetterResult
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document Is Nothing Then
        Return GH_GetterResult.cancel
      End If

      Do
        Dim gs = New Rhino.Input.Custom.GetString()
        ' The current linetype's name is the default string.
        gs.SetDefaultString(document.Linetypes.CurrentLinetype.Name)
        gs.SetCommandPrompt($"{TypeName} Name")
        ' Empty input gives GetResult.Nothing, which falls to Case Else and cancels.
        gs.AcceptNothing(True)
        Dim continuousOption = gs.AddOption(document.Linetypes.ContinuousLinetypeName)

        Select Case gs.Get()

          Case GetResult.Option
            If gs.OptionIndex() = continuousOption Then
              value = ModelLinetype.Continuous
              Return GH_GetterResult.success
            End If

          Case GetResult.String
            ' The Continuous name is checked before Find, so it maps to ModelLinetype.Continuous
            ' rather than to a table entry.
            If document.Linetypes.ContinuousLinetypeName = gs.StringResult() Then
              value = ModelLinetype.Continuous
              Return GH_GetterResult.success
            Else
              Dim linetype_index = document.Linetypes.Find(gs.StringResult)
              If (linetype_index >= 0) Then
                ' The found index is turned into a reference by the linetype's Id.
                value = New ModelLinetype(document.Linetypes(linetype_index).Id)
                Return GH_GetterResult.success
              End If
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
    ''' No multi-value prompt exists here; the list box handles multiple selection.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelLinetype)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Shown only with no sources and an active document; at a UiScale of 2 the list box is 300 by
    ''' 300.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim item = New ToolStripMenuItem($"Set Linetypes")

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
    ''' Detaches the handler while refilling so reselection does not overwrite the persistent data.
    ''' Continuous is always first, followed by the table's linetypes sorted by name, with deleted
    ''' and reference ones skipped. The method relies on the caller's check for an active document.
    ''' </summary>
    Private Sub RefreshList(listBox As System.Windows.Forms.ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      listBox.Items.Add(ModelLinetype.Continuous)

      Dim document As RhinoDoc = Instances.ActiveRhinoDoc

      For Each linetype In document.Linetypes.OrderBy(Function(x) x.Name)
        If linetype.IsDeleted Then Continue For
        If linetype.IsReference Then Continue For

        Dim item = New ModelLinetype(linetype.Id)
        item.PullReference(document)

        listBox.Items.Add(item)
      Next

      ' Reselects the entries SelectedContent returns, so the current content shows as selected.
      For Each item In SelectedContent(listBox.Items.OfType(Of ModelLinetype))
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Records an undo event and replaces all persistent data with the selection; an empty
    ''' selection empties it. It then clears the document's reference table and expires the
    ''' solution.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, System.Windows.Forms.ListBox)
      If listBox IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelLinetype))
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
    ''' Document items appear only when nothing feeds this parameter.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      If SourceCount = 0 Then
        AppendDocumentMenuItems(menu)
      End If
    End Sub

    Friend Shared Sub AppendDocumentMenuItems(menu As ToolStripDropDown)
      Menu_AppendItem(menu, $"Add Default Linetypes", AddressOf Menu_AddDefaultItems, True, False)
      Menu_AppendItem(menu, $"Import Linetypes…", AddressOf Menu_ImportItems, True, False)
      Menu_AppendItem(menu, $"Manage Document Linetypes…", AddressOf Menu_ManageDocumentItems, True, False)
    End Sub

    ''' <summary>
    ''' Adds any of the six built-in linetypes that Find cannot locate by Path, all in one undo
    ''' record. Linetypes already present are left unchanged.
    ''' </summary>
    Private Shared Sub Menu_AddDefaultItems(sender As Object, e As EventArgs)
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document IsNot Nothing Then
        Dim reference_items = {ModelLinetype.Hidden, ModelLinetype.Dashed, ModelLinetype.DashDot, ModelLinetype.Center, ModelLinetype.Border, ModelLinetype.Dots}

        Using New RhinoDocUndoRecord(document, $"Add Default Linetypes")
          For Each reference In reference_items
            Dim index = document.Linetypes.Find(reference.Path)
            If index < 0 Then
              document.Linetypes.Add(reference.ToLinetype(Nothing))
            End If
          Next
        End Using

      End If
    End Sub

    ''' <summary>
    ''' Reads a single .lin file; a Nothing result adds nothing. Linetypes whose names already exist
    ''' are skipped, and the additions share one undo record.
    ''' </summary>
    Private Shared Sub Menu_ImportItems(sender As Object, e As EventArgs)
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document IsNot Nothing Then
        Dim dialog = New OpenFileDialog() With {.Title = "Select a file", .MultiSelect = False, .CheckFileExists = True}
        dialog.Filters.Add(New FileFilter("Linetype Files (*.lin)", ".lin"))

        Dim result As DialogResult = dialog.ShowDialog(Instances.EtoDocumentEditor)
        If result = DialogResult.Ok Then
          Dim entries As Linetype() = Linetype.ReadFromFile(dialog.FileName)

          If entries IsNot Nothing Then
            Using New RhinoDocUndoRecord(document, $"Import Linetypes")
              For Each entry In entries
                Dim existingLinetypeIndex = document.Linetypes.Find(entry.Name)
                If existingLinetypeIndex < 0 Then
                  document.Linetypes.Add(entry)
                End If
              Next
            End Using
          End If
        End If

      End If
    End Sub

    ''' <summary>
    ''' Runs Rhino's scripted document properties command on the Linetypes page for the active
    ''' document.
    ''' </summary>
    Private Shared Sub Menu_ManageDocumentItems(sender As Object, e As EventArgs)
      Dim document As RhinoDoc = Instances.ActiveRhinoDoc
      If document IsNot Nothing Then
        RhinoApp.RunScript(document.RuntimeSerialNumber, "!_-DocumentPropertiesPage _Linetypes", False)
      End If
    End Sub
#End Region

  End Class

End Namespace
