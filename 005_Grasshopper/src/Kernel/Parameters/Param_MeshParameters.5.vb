' A persistent Grasshopper parameter that stores meshing settings and is hidden from the toolbar.
' Its only manual input is a context menu item that edits one value in a modal dialog. The menu
' handler takes the single stored item, or a new default when there are zero or several, and
' passes it to Prompt_Singular. On success it replaces all persistent data with the result and
' expires the solution. Prompting for several values always cancels, and the plural menu adds
' nothing.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
Public Class Param_MeshParameters
  Inherits GH_PersistentParam(Of GH_MeshingParameters)

  Public Sub New()
    MyBase.New(New GH_InstanceDescription("网格设置", "Mesh", "表示一组网格划分设置列表", "参数", "几何"))
  End Sub

  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.hidden
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_MeshSettings_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid() As Guid
    Get
      Return New Guid("{C3407FDA-B505-4686-9165-38FE7A9274CF}")
    End Get
  End Property

#Region "User Input"
  Protected Overrides Function Prompt_Singular(ByRef value As GH_MeshingParameters) As GH_GetterResult
    Dim settings As GH_MeshingParameters = value
    ' A Nothing input falls back to fast render mesh settings before it is duplicated.
    If settings Is Nothing Then settings = New GH_MeshingParameters(MeshingParameters.FastRenderMesh)
    settings = settings.DuplicateMesherSettings()

    Dim dialog As New GH_MeshingParameterDialog()
    dialog.MeshingParameters.Parameters = settings.Value

    Call GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)

    Dim rc As DialogResult = dialog.ShowDialog(Grasshopper.Instances.DocumentEditor)
    ' The dialog is disposed before its result is checked, on both the OK and cancel paths.
    dialog.Dispose()

    ' Only on OK is value reassigned to the duplicate. On cancel the caller's value is left as it
    ' was passed in.
    If rc = DialogResult.OK Then
      value = settings
      Return GH_GetterResult.success
    Else
      Return GH_GetterResult.cancel
    End If
  End Function
  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshingParameters)) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function


  Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    GH_DocumentObject.Menu_AppendItem(menu, "设置一个 Mesh Options", AddressOf Menu_SetSingleClicked)
  End Sub

  Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
  End Sub

  Private Sub Menu_SetSingleClicked(ByVal sender As Object, ByVal e As EventArgs)

    Dim owner As GH_MeshingParameters
    ' With zero or two-plus items a new default object is used, so Prompt_Singular sees a
    ' non-Nothing value and skips the fast render fallback.
    If PersistentDataCount = 1 Then
      owner = PersistentData.DataItem(0)
    Else
      owner = New GH_MeshingParameters()
    End If

    If Prompt_Singular(owner) = Kernel.GH_GetterResult.success Then
      ' Clearing before appending leaves exactly one item, whatever the count was before.
      PersistentData.Clear()
      PersistentData.Append(owner)
      ExpireSolution(True)
    End If

  End Sub
#End Region

End Class
End Namespace
