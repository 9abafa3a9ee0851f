' Holds references to linetypes of the active Rhino document as the persistent data of a
' Grasshopper parameter. A command-line prompt takes a linetype name, or the continuous linetype
' by option or by typing its name, and a context-menu list box shows Continuous followed by the
' document's linetypes in name order. The list box and its SelectedIndexChanged handler share
' PersistentData: RefreshList reflects the current persistent values as selections while the
' handler is detached, and each later selection change replaces the persistent data as a whole and
' expires the solution. Plural prompting always cancels, and the prompt-one and manage-collection
' menu items are suppressed.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports My.Resources

Imports Grasshopper.GUI
Imports Grasshopper.Rhinoceros.Drafting.Types
Imports Grasshopper.Rhinoceros.Params

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Drafting.Params
  Public Class Param_ModelLinetype

    Inherits GH_ModelContentParam(Of GH_ModelLinetype)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C2C85A16-98F4-4F29-B1E4-9EA45744F80E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_DraftingLinetype_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Linetype", "Linetype", "Contains a collection of model linetypes", "Params", "Linetypes"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As Types.GH_ModelLinetype
      Return Types.GH_ModelLinetype.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_ModelLinetype) As GH_GetterResult
      ' Prompting needs an active Rhino document; without one the method cancels before asking
      ' anything.
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      If (doc Is Nothing) Then
        Return GH_GetterResult.cancel
      End If

      ' The loop shows the prompt again after an unknown name or an option other than the
      ' continuous one, and it ends only on success or on any other result.
      Do
        Dim gs As New Rhino.Input.Custom.GetString()
        ' The document's current linetype name is offered as the default answer.
        gs.SetDefaultString(doc.Linetypes.CurrentLinetype.Name)
        gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
        gs.AcceptNothing(True)

        ' The option is labelled with the document's own name for the continuous linetype, and its
        ' index is kept for the comparison after Get.
        Dim continuous As Integer = gs.AddOption(doc.Linetypes.ContinuousLinetypeName)

        Select Case gs.Get()
          Case Input.GetResult.Option
            If (gs.OptionIndex() <> continuous) Then
              Continue Do
            End If

            value = GH_ModelLinetype.Continuous
            Return GH_GetterResult.success
          Case Input.GetResult.String

            ' Typing the continuous name gives the shared Continuous value instead of a document
            ' lookup, matching what choosing the option gives.
            If (doc.Linetypes.ContinuousLinetypeName = gs.StringResult()) Then
              value = GH_ModelLinetype.Continuous
              Return GH_GetterResult.success
            End If

            ' Find returns a negative index when no linetype has this name.
            Dim index As Integer = doc.Linetypes.Find(gs.StringResult())

            If (index >= 0) Then
              ' A match is stored by document and linetype Id, not by name or index.
              value = New Types.GH_ModelLinetype(doc, doc.Linetypes(index).Id)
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

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_ModelLinetype)) As GH_GetterResult
      ' Several linetypes cannot be picked at once from the command line, so this always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only while the parameter has no sources and a Rhino document is
      ' active; otherwise Nothing is returned and no menu item appears.
      If sourceCount = 0 AndAlso (Instances.ActiveRhinoDoc IsNot Nothing) Then
        Dim item_make As New ToolStripMenuItem(String.Format("Set {0}", "Linetypes"))
        ' Sizes scale with the UI, e.g. 150 at a scale of 1.5 gives 225 pixels; Sorted is off so
        ' the order built by RefreshList is kept.
        Dim list_box = New ListBox With {
                    .DisplayMember = "DisplayName",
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
      ' and rewrite the persistent data and expire the solution during the rebuild.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.DisplayMember = "Path"
      listBox.Items.Clear()
      ' Continuous is added first, so it always heads the list whatever the document contains.
      listBox.Items.Add(GH_ModelLinetype.Continuous)

      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc

      ' Document linetypes are listed in name order, and deleted or reference linetypes are
      ' skipped.
      For Each linetype In doc.Linetypes.OrderBy(Function(x) x.Name)
        If linetype.IsDeleted OrElse linetype.IsReference Then Continue For
        Dim linetypeContent As New GH_ModelLinetype(doc, linetype.Id)
        ' The wrapper pulls the linetype's content from the document before it is added as a list
        ' item.
        linetypeContent.PullContent()
        listBox.Items.Add(linetypeContent)
      Next

      ' Each linetype already in the persistent data is marked as selected, so the menu opens
      ' showing the current values.
      For Each value In Me.PersistentData.OfType(Of GH_ModelLinetype)()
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
        PersistentData.AppendRange(menu.SelectedItems.OfType(Of GH_ModelLinetype)())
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
      'NOP, ModelLinetypes cannot be created by the user.
    End Sub
  End Class
End Namespace
