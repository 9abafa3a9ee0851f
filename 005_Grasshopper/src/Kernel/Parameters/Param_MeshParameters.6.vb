' Provides a persistent parameter for meshing settings that users edit one value at a time through
' a modal dialog. The context menu item runs Menu_SetSingleClicked. It passes the single stored
' item, or a new default, to Prompt_Singular. On OK it replaces all persistent data with the
' edited copy and expires the solution. Prompting for a list is disabled.
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters

  <ParameterAutocomplete(GH_ParameterSide.Input, "{1B0EE096-CC76-4847-8941-04A9E256DE76}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{255CA3E9-2C1E-443a-A404-E76B5C63F4CB}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  Public Class Param_MeshParameters
    Inherits GH_PersistentParam(Of GH_MeshingParameters)

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesher Settings", "Mesh", "Represents a list of Meshing settings.", "Params", "Geometry"))
    End Sub

#End Region

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter out of the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_MeshSettings_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C3407FDA-B505-4686-9165-38FE7A9274CF}")
      End Get
    End Property

    Protected Overrides Function Prompt_Singular(ByRef value As GH_MeshingParameters) As GH_GetterResult

      Dim meshParameters As GH_MeshingParameters = value

      ' Only a null input falls back to fast render mesh settings. A non-null but
      ' default-constructed value skips this branch.
      If meshParameters Is Nothing Then
        meshParameters = New GH_MeshingParameters(MeshingParameters.FastRenderMesh)
      End If

      ' Duplicate underlying meshing parameters.
      meshParameters = meshParameters.DuplicateMesherSettings

      ' The dialog edits the duplicate's settings, so Cancel leaves the caller's object unchanged.
      ' Only OK writes the copy back through the ByRef argument.
      Dim dlg As New Grasshopper.GUI.GH_MeshingParameterDialog
      dlg.MeshingParameters.Parameters = meshParameters.Value
      GUI.GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)

      If (dlg.ShowDialog(Instances.DocumentEditor) = Windows.Forms.DialogResult.OK) Then
        value = meshParameters
        Return GH_GetterResult.success
      Else
        Return GH_GetterResult.cancel
      End If
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshingParameters)) As GH_GetterResult
      ' Always cancels, so a list of settings can never be entered by prompt.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As Windows.Forms.ToolStripDropDown)
      Menu_AppendItem(menu, "Set Mesh Options", AddressOf Menu_SetSingleClicked)
    End Sub

    ''' <summary>
    ''' Left empty so that no multi-value prompt item is added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As Windows.Forms.ToolStripDropDown)
      ' Override base class.
    End Sub

    Private Sub Menu_SetSingleClicked(ByVal sender As Object, ByVal e As EventArgs)

      Dim mp As GH_MeshingParameters

      ' A stored item is reused only when exactly one exists. With zero or several items, editing
      ' starts from a new default.
      If (PersistentDataCount = 1) Then
        mp = PersistentData.DataItem(0)
      Else
        mp = New GH_MeshingParameters()
      End If

      If (Prompt_Singular(mp) = GH_GetterResult.success) Then
        ' Clearing before appending makes the edited value replace every earlier item.
        ' ExpireSolution(True) then asks the document to recompute with the new settings.
        PersistentData.Clear()
        PersistentData.Append(mp)
        ExpireSolution(True)
      End If
    End Sub

  End Class

End Namespace
