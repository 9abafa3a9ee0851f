' Defines a persistent parameter that stores meshing settings and lets a user edit a single value
' through a modal dialog. Selecting the menu item in Menu_SetSingleClicked seeds Prompt_Singular
' with the lone stored item, or with a fresh default. Prompt_Singular edits a duplicate, shows and
' then disposes the dialog, and returns the copy only on OK. On success the handler replaces the
' persistent data and expires the solution, while list prompting stays disabled.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Meshing settings parameter class
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{1B0EE096-CC76-4847-8941-04A9E256DE76}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{255CA3E9-2C1E-443a-A404-E76B5C63F4CB}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{852629fd-531d-43a5-87c3-7fa5a3c4dd6b}")>
  Public Class Param_MeshParameters
    Inherits GH_PersistentParam(Of GH_MeshingParameters)

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the Param_MeshParameters class
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesher Settings", "Mesh", "Represents a list of Meshing settings.", "Params", "Geometry"))
    End Sub

#End Region

    ''' <summary>
    ''' Enabled the hidden exposure flag to remove from toolbars.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure removes the parameter from the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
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

      Dim meshparams As GH_MeshingParameters = value

      ' Fast render mesh settings are the fallback only for a null argument, not for a
      ' default-constructed object.
      If meshparams Is Nothing Then

        meshparams = New GH_MeshingParameters(Rhino.Geometry.MeshingParameters.FastRenderMesh)

      End If

      ' Working on a duplicate means a cancelled dialog cannot alter the settings the caller
      ' passed in.
      meshparams = meshparams.DuplicateMesherSettings
      Dim current_dialog As New GUI.GH_MeshingParameterDialog
      current_dialog.MeshingParameters.Parameters = meshparams.Value
      GUI.GH_WindowsFormUtil.CenterFormOnCursor(current_dialog, True)

      ' The result is captured before Dispose, so the dialog is released whichever button closed
      ' it.
      Dim result As DialogResult = EtoExtensions.ShowDialog(current_dialog, Instances.DocumentEditor)
      current_dialog.Dispose()

      If result = DialogResult.OK Then
        value = meshparams
        Return GH_GetterResult.success
      Else : Return GH_GetterResult.cancel
      End If

    End Function

    ''' <summary>
    ''' Always cancels, so settings cannot be entered as a list through a prompt.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_MeshingParameters)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)

      Menu_AppendItem(menu, "Set Mesh Options", AddressOf Menu_SetSingleClicked)
    End Sub
    ''' <summary>
    ''' Left empty so that the menu gains no multi-value prompt entry.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)

    End Sub
    Private Sub Menu_SetSingleClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim meshparam As GH_MeshingParameters
      ' Reuse happens only when exactly one item is stored. For example, with two items the dialog
      ' starts from a new default rather than from either item.
      If PersistentDataCount = 1 Then

        meshparam = PersistentData.DataItem(0)
      Else

        meshparam = New GH_MeshingParameters
      End If


      If Me.Prompt_Singular(meshparam) = GH_GetterResult.success Then
        ' Clear then Append leaves exactly one persistent value. Expiring with True triggers a
        ' recomputation that uses it.
        Me.PersistentData.Clear()
        Me.PersistentData.Append(meshparam)
        ExpireSolution(True)
      End If
    End Sub
  End Class
End Namespace
