' Holds references to hatch patterns of the active Rhino document as the persistent data of a
' Grasshopper parameter. Values are set in two ways: a command-line prompt that takes a pattern
' name or a Solid option, and a context-menu list box combining the built-in DefaultPatterns with
' the document's own patterns. The list box and its SelectedIndexChanged handler share
' PersistentData: RefreshList mirrors the current persistent values as selections while the
' handler is detached, and each later selection change replaces the persistent data as a whole and
' expires the solution. Plural prompting always cancels, and the prompt-one and manage-collection
' menu items are suppressed.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports My.Resources

Imports Grasshopper.GUI
Imports Grasshopper.Rhinoceros.Drafting.Types

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Drafting.Params
  Public Class Param_ModelHatchPattern

    Inherits GH_ModelContentParam(Of GH_ModelHatchPattern)

    ''' <summary>
    ''' Built-in patterns shown in the menu; RefreshList leaves out any whose name already exists in
    ''' the document, so such a name is listed once, through the document's entry.
    ''' </summary>
    Public Shared ReadOnly DefaultPatterns As GH_ModelHatchPattern() = New GH_ModelHatchPattern() {
            GH_ModelHatchPattern.Solid,
            GH_ModelHatchPattern.Hatch1,
            GH_ModelHatchPattern.Hatch2,
            GH_ModelHatchPattern.Hatch3,
            GH_ModelHatchPattern.Dash,
            GH_ModelHatchPattern.Grid,
            GH_ModelHatchPattern.Grid60,
            GH_ModelHatchPattern.Plus,
            GH_ModelHatchPattern.Squares
          }

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{347F62F4-3C6E-4156-A92E-49CB5ADE89DC}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_HatchPattern_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Hatch Pattern", "Hatch Pattern", "Contains a collection of model hatch patterns", "Params", "Hatches"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As Types.GH_ModelHatchPattern
      Return Types.GH_ModelHatchPattern.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_ModelHatchPattern) As GH_GetterResult
      ' Prompting needs an active Rhino document; without one the method cancels before asking
      ' anything.
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      If (doc Is Nothing) Then
        Return GH_GetterResult.cancel
      End If

      ' The loop shows the prompt again after an unknown name or an option other than Solid; it
      ' ends only on success or on a result that is neither an option nor a string.
      Do
        Dim gs As New Rhino.Input.Custom.GetString()
        Dim index As Integer = doc.HatchPatterns.CurrentHatchPatternIndex
        Dim currentPattern = doc.HatchPatterns(index)

        ' The lookup by current index may return Nothing, in which case the prompt has no default
        ' string.
        If (currentPattern IsNot Nothing) Then
          gs.SetDefaultString(currentPattern.Name)
        End If

        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        ' Empty input is accepted rather than repeated, and any result other than Option or String
        ' leaves the loop and cancels.
        gs.AcceptNothing(True)

        ' The returned index is kept so the chosen option can be told apart from any other after
        ' Get returns.
        Dim solid As Integer = gs.AddOption(GH_ModelHatchPattern.Solid.Name)

        Select Case gs.Get()
          Case Input.GetResult.Option
            If (gs.OptionIndex() <> solid) Then
              Continue Do
            End If

            value = GH_ModelHatchPattern.Solid
            Return GH_GetterResult.success
          Case Input.GetResult.String
            ' The typed name is looked up in the document; a match is stored by document and
            ' pattern Id, not by name.
            Dim pattern As DocObjects.HatchPattern = doc.HatchPatterns.FindName(gs.StringResult())

            If (pattern IsNot Nothing) Then
              value = New Types.GH_ModelHatchPattern(doc, pattern.Id)
              Return GH_GetterResult.success
            End If

            ' An unknown name is reported on the command line and the prompt is shown again.
            RhinoApp.WriteLine(String.Format("{0} '{1}' is not present on active Rhino document.", TypeName, gs.StringResult()))
            Continue Do
          Case Else
            Exit Do
        End Select
      Loop

      Return GH_GetterResult.cancel
    End Function


    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_ModelHatchPattern)) As GH_GetterResult
      ' Several patterns cannot be picked at once from the command line, so this always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only while the parameter has no sources and a Rhino document is
      ' active; otherwise Nothing is returned and no menu item appears.
      If sourceCount = 0 AndAlso (Instances.ActiveRhinoDoc IsNot Nothing) Then
        Dim item_make As New ToolStripMenuItem(String.Format("Set {0}", "Hatch Patterns"))
        ' Sizes scale with the UI, e.g. 150 at a scale of 1.5 gives 225 pixels; Sorted is off so
        ' the built-in patterns stay ahead of the document ones.
        Dim list_box = New ListBox With {
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(150 * Grasshopper.GUI.GH_GraphicsUtil.UiScale),
                    .Height = CInt(150 * Grasshopper.GUI.GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
                }

        ' The handler is attached before RefreshList runs, and RefreshList detaches it while it
        ' fills the list.
        AddHandler list_box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(item_make.DropDown, list_box, Nothing, True, CInt(150 * Grasshopper.GUI.GH_GraphicsUtil.UiScale), True)
        Me.RefreshList(list_box)
        Return item_make
      End If

      Return Nothing
    End Function

    Private Sub RefreshList(ByVal listBox As System.Windows.Forms.ListBox)
      ' Without detaching, the selections added below would fire the handler, which would clear
      ' and rewrite the persistent data and expire the solution while the list is still being
      ' built.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.DisplayMember = "Path"
      listBox.Items.Clear()

      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      'Add standard patterns.
      For Each pattern In DefaultPatterns
        ' For example, if the document already has a pattern with the same name as the built-in
        ' Grid, only the document's Grid is listed.
        If (doc.HatchPatterns.FindName(pattern.Name) Is Nothing) Then
          listBox.Items.Add(pattern)
        End If
      Next

      For Each pattern In doc.HatchPatterns
        ' Deleted patterns and patterns marked as references are skipped, so only the document's
        ' own live patterns are listed.
        If pattern.IsDeleted OrElse pattern.IsReference Then Continue For
        Dim linetype_content As New GH_ModelHatchPattern(doc, pattern.Id)
        ' The wrapper pulls the pattern's content from the document before it is added as a list
        ' item.
        linetype_content.PullContent()
        listBox.Items.Add(linetype_content)
      Next

      ' Each hatch pattern already in the persistent data is marked as selected, so the menu opens
      ' showing the current values.
      For Each value In Me.PersistentData.OfType(Of GH_ModelHatchPattern)()
        listBox.SelectedItems.Add(value)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim menu = TryCast(sender, System.Windows.Forms.ListBox)
      If menu IsNot Nothing Then
        ' The change is recorded under "Set: " plus the nickname before the persistent data is
        ' touched.
        Me.RecordPersistentDataEvent($"Set: {NickName}")
        ' The persistent data is replaced by the whole current selection rather than merged, so an
        ' empty selection leaves it empty.
        PersistentData.Clear()
        PersistentData.AppendRange(menu.SelectedItems.OfType(Of GH_ModelHatchPattern)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ' Expiring with True marks the solution as out of date and asks for it to be recomputed
        ' with the new values.
        ExpireSolution(True)
      End If
    End Sub

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'NOP, no default constant
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'NOP, ModelHatchPatterns cannot be created by the user.
    End Sub

  End Class
End Namespace
