' A hidden persistent Grasshopper parameter that holds meshing settings. A value comes either from
' GH_MeshingParameterDialog, opened by a "Set Custom" menu item, or from a multi-select list of
' presets in the context menu. Both paths record an undo step, replace the persistent data and
' expire the solution. The dialog path stores one value, while the list stores every selected
' preset. Both menu items are hidden while the parameter has wired sources or no Rhino document is
' active.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Params

  ''' <summary>
  ''' Provides a Grasshopper Parameter type for model meshing parameters.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{1B0EE096-CC76-4847-8941-04A9E256DE76}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{255CA3E9-2C1E-443a-A404-E76B5C63F4CB}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  Public NotInheritable Class Param_ModelMeshingParameters
    Inherits GH_PersistentParam(Of ModelMeshingParameters)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{C5B9E91E-E0A9-4789-89CA-AA5D3E410580}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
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
    ''' Initializes a new instance of the Param_ModelMeshingParameters class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Mesher Settings", "Mesher Settings", "Contains a collection of mesher settings", "Params", "Primitive"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelMeshingParameters
      Return ModelMeshingParameters.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelMeshingParameters) As GH_GetterResult
      Using dlg As New GH_MeshingParameterDialog()
        ' Seeds the dialog with the current value, converted against the active document. It falls
        ' back to MeshingParameters.Default when value is Nothing or the conversion yields
        ' Nothing.
        dlg.MeshingParameters.Parameters = If(value?.ToMeshingParameters(Instances.ActiveRhinoDoc), MeshingParameters.Default)
        GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
        ' The dialog is modal and owned by the document editor window. The Using block disposes it
        ' on both return paths.
        Dim rc = dlg.ShowDialog(Instances.DocumentEditor)

        If rc = DialogResult.OK Then
          ' The edited settings are turned back into a ModelMeshingParameters through that type's
          ' conversion operator.
          value = CType(dlg.MeshingParameters.Parameters, ModelMeshingParameters)
          Return GH_GetterResult.success
        End If
        Return GH_GetterResult.cancel
      End Using
    End Function

    ''' <summary>
    ''' Entering several values through the prompt is not supported, so this always reports cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelMeshingParameters)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "UI Methods"
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      If Not SourceCount = 0 OrElse (Instances.ActiveRhinoDoc Is Nothing) Then Return Nothing
      Dim item As New ToolStripMenuItem(String.Format("Set Custom {0}", "Mesher Settings"))
      AddHandler item.Click, AddressOf PromptSingleValueClicked
      Return item
    End Function
    ''' <summary>
    ''' values starts as Nothing, so the dialog always opens on the default settings, not on the
    ''' stored ones. On success, the persistent data is replaced by the single new value. Any
    ''' exception is swallowed. The Finally block expires the solution even when the dialog was
    ''' cancelled.
    ''' </summary>
    Private Sub PromptSingleValueClicked(sender As Object, e As EventArgs)
      Try
        Dim values As ModelMeshingParameters = Nothing
        If Prompt_Singular(values) = GH_GetterResult.success Then
          RecordPersistentDataEvent("Change data")
          PersistentData.Clear()
          ' If the dialog returned Nothing, the persistent data is left cleared rather than
          ' holding a null entry.
          If values IsNot Nothing Then
            SetPersistentData(values)
          End If
        End If
      Catch ex As Exception
      Finally
        ExpireSolution(True)
      End Try
    End Sub
#End Region

#Region "UI Methods"
    ''' <summary>
    ''' Sorted is False, so the rows keep the order in which ModelMeshingParameters.Presets yields
    ''' them.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If Not SourceCount = 0 OrElse (Instances.ActiveRhinoDoc Is Nothing) Then Return Nothing
      Dim menuItem As New ToolStripMenuItem(String.Format("Set {0}", "Mesher Settings"))
      Dim customControl = New ListBox With {
          .DisplayMember = "DisplayName",
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(150 * GH_GraphicsUtil.UiScale),
          .Height = CInt(150 * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
      }

      AddHandler customControl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menuItem.DropDown, customControl, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(customControl)
      Return menuItem
    End Function
    ''' <summary>
    ''' The selection handler is detached while stored values are pre-selected. Otherwise each
    ''' SelectedItems.Add would rewrite PersistentData during this loop. A stored custom setting
    ''' shows as selected only if it equals one of the listed presets.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()

      For Each preset In ModelMeshingParameters.Presets
        listBox.Items.Add(preset)
      Next
      For Each item In PersistentData.OfType(Of ModelMeshingParameters)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Picking in the list discards any custom value set through the dialog, because the whole
    ''' persistent data set is rebuilt from the selected presets.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelMeshingParameters)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
#End Region

    ''' <summary>
    ''' Only the collection-management entries are suppressed here, so the base class still offers
    ''' its single-value and multi-value prompt entries.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'By design. Generally these are set on the component.
    End Sub

  End Class
End Namespace
