' Provides a Grasshopper parameter for meshing parameters, which the user can set in two ways from
' the context menu: a single custom value edited in a meshing dialog, or a multi-select list of
' five fixed presets. Both ways are offered only when nothing is wired in and a Rhino document is
' active. PromptSingleValueClicked wraps the dialog in the prompt preparation and recovery pair,
' while list selection changes replace the persistent data directly. Both paths end by expiring
' the solution.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Represents a MeshingParameter parameter that can display a user interface for MeshingParameter selection.
  ''' </summary>
  Public Class Param_ModelMeshingParameters
    Inherits GH_PersistentParam(Of GH_ModelMeshingParameters)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C5B9E91E-E0A9-4789-89CA-AA5D3E410580}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_MeshSettings_24x24
      End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of the MeshingParameter parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Meshing Parameters", "Meshing Parameters", "Contains a collection of meshing parameters", "Params", "Primitive"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelMeshingParameters
      Return GH_ModelMeshingParameters.PreferredCast(data)
    End Function
    ''' <summary>
    ''' The dialog starts from the current value converted against the active document, or from
    ''' MeshingParameters.Default when value is Nothing. Only OK writes the edited parameters back
    ''' into value.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelMeshingParameters) As GH_GetterResult
      Using dlg As New GH_MeshingParameterDialog()
        dlg.MeshingParameters.Parameters = If(value?.ToMeshingParameters(Instances.ActiveRhinoDoc), MeshingParameters.Default)
        GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
        Dim rc As DialogResult = dlg.ShowDialog(Instances.DocumentEditor)
        If rc = DialogResult.OK Then
          value = dlg.MeshingParameters.Parameters
          Return GH_GetterResult.success
        Else
          Return GH_GetterResult.cancel
        End If
      End Using
    End Function
    ''' <summary>
    ''' Plural prompting is not supported and always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelMeshingParameters)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      If Me.SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        Dim item = New ToolStripMenuItem($"Set Custom {"Meshing Parameter"}")
        AddHandler item.Click, AddressOf PromptSingleValueClicked
        Return item
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' RecoverFromPrompt, clearing the document's reference table and expiring the solution all run
    ''' in Finally, so they happen even when the dialog is cancelled or throws; exceptions are
    ''' swallowed.
    ''' </summary>
    Private Sub PromptSingleValueClicked(sender As Object, e As EventArgs)
      Try
        Me.PrepareForPrompt()

        Dim value As GH_ModelMeshingParameters = Nothing
        If Me.Prompt_Singular(value) = GH_GetterResult.success Then
          ' Undo is recorded before clearing so it restores the previous data; a successful prompt
          ' that yields Nothing leaves the parameter empty.
          Me.RecordPersistentDataEvent("Change data")
          Me.PersistentData.Clear()
          If value IsNot Nothing Then
            Me.SetPersistentData(value)
          End If
        End If
      Catch ex As Exception
      Finally
        Me.RecoverFromPrompt()
        Me.OnPingDocument()?.ClearReferenceTable()
        Me.ExpireSolution(True)
      End Try
    End Sub

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If Me.SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        'Create the menu
        Dim item As New ToolStripMenuItem($"Set {"Meshing Parameters"}")

        'Create the input data list;
        Dim list As New ListBox()
        list.BorderStyle = BorderStyle.FixedSingle
        list.Width = CInt(150 * GH_GraphicsUtil.UiScale)
        list.Height = CInt(150 * GH_GraphicsUtil.UiScale)
        list.SelectionMode = SelectionMode.MultiExtended
        ' Unsorted so the presets keep the order in which RefreshList adds them.
        list.Sorted = False
        AddHandler list.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged

        GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, list, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

        ' RefreshList also sets DisplayMember, and it removes and re-adds the handler, so the
        ' handler ends up attached once.
        RefreshList(list)

        Return item
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Reloads the five presets and reselects the current persistent values with the selection
    ''' handler detached, so these programmatic selections do not rewrite persistent data or expire
    ''' the solution.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "DisplayName"
      listBox.Items.Clear()

      For Each value In New GH_ModelMeshingParameters() {
        GH_ModelMeshingParameters.Unset,
        GH_ModelMeshingParameters.DefaultRender,
        GH_ModelMeshingParameters.FastRender,
        GH_ModelMeshingParameters.QualityRender,
        GH_ModelMeshingParameters.DefaultAnalysis
      }
        listBox.Items.Add(value)
      Next

      'Run through all persistent values and select them in the list, if they are contained in the list;
      For Each value As GH_ModelMeshingParameters In Me.PersistentData.OfType(Of GH_ModelMeshingParameters)()
        listBox.SelectedItems.Add(value)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Replaces the persistent data with every selected preset, not only the one just clicked, then
    ''' notifies and expires so the solution recomputes.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        Me.RecordPersistentDataEvent($"Set: {NickName}")
        Me.PersistentData.Clear()
        Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelMeshingParameters)())
        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        Me.ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' The empty override adds no collection-management entries to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class

End Namespace
