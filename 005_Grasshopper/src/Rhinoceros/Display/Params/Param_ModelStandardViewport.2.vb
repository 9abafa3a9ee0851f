' Exposes Rhino's standard (non-page) model viewports as a hidden Grasshopper parameter whose
' items are referenced by viewport id. Values enter in one of two ways. A name typed at a Rhino
' command prompt is resolved to a standard view, and that view's main viewport id is stored.
' Picking names in a context-menu list box replaces the persistent data with the selection. Both
' paths need an active Rhino document. When the document reports a change to a referenced id, the
' stored items are compared with the document's current content, and the parameter or its
' downstream recipients are expired.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Display
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Display.Params
  Public NotInheritable Class Param_ModelStandardViewport
    Inherits ModelContentParam(Of ModelStandardViewport)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{2aab104a-5b20-4d8f-a918-fda5f016c828}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelStandardViewport_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Standard Viewport", "Viewport", "Contains a collection of standard viewports", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelStandardViewport
      Return ModelStandardViewport.Cast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As ModelStandardViewport) As GH_GetterResult
      Dim doc = ActiveRhinoDoc
      If (doc Is Nothing) Then
        Return GH_GetterResult.cancel
      End If

      Dim gs As Rhino.Input.Custom.GetString = New Rhino.Input.Custom.GetString()
      ' The active view's name is offered as the default answer only when its main viewport is a
      ' world (model) viewport.
      If (ActiveRhinoDoc.Views.ActiveView.MainViewport.ViewportType = Rhino.Display.ViewportType.World) Then
        gs.SetDefaultString(doc.Views.ActiveView.MainViewport.Name)
        gs.AcceptNothing(True)
      End If

      gs.SetCommandPrompt(String.Format("{0} Name", TypeName))

      Dim get_rc As Rhino.Input.GetResult = gs.Get()

      ' Any result other than a string cancels, so escaping the prompt leaves the value unchanged.
      If get_rc <> Rhino.Input.GetResult.String Then
        Return GH_GetterResult.cancel
      End If

      Dim viewportName As String = gs.StringResult()

      ' The name must match a standard view's main viewport name; if several share it, the first
      ' in the document's order wins, and no match cancels.
      Dim view = doc.Views.GetStandardRhinoViews().FirstOrDefault(Function(x) x.MainViewport.Name = viewportName)
      If (view Is Nothing) Then
        Return GH_GetterResult.cancel
      End If

      value = New ModelStandardViewport(view.MainViewport.Id)
      Return GH_GetterResult.success

    End Function

    ''' <summary>
    ''' Several viewports cannot be picked at the prompt; the list-box menu item is the way to set
    ''' more than one.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelStandardViewport)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem

      ' The list is offered only when no sources are wired in and there is an active document to
      ' list views from.
      If SourceCount = 0 AndAlso ActiveRhinoDoc IsNot Nothing Then
        Dim menuItem = New ToolStripMenuItem($"Set {"Viewports"}")


        Dim listBox = New ListBox() With {
              .DisplayMember = "DisplayName",
              .BorderStyle = BorderStyle.FixedSingle,
              .Width = CInt(150 * GH_GraphicsUtil.UiScale),
              .Height = CInt(150 * GH_GraphicsUtil.UiScale),
              .SelectionMode = SelectionMode.MultiExtended,
              .Sorted = False
        }

        AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

        ' The list box is hosted inside the menu item's drop-down, so it appears as a submenu.
        GH_Component.Menu_AppendCustomItem(menuItem.DropDown, listBox, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        RefreshList(listBox)
        Return menuItem
      End If

      Return Nothing
    End Function

    Private Sub RefreshList(listBox As ListBox)
      ' The handler is detached while items are cleared and reselected, so these programmatic
      ' selection changes do not each rewrite persistent data and expire the solution.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim doc = ActiveRhinoDoc

      ' Views are listed alphabetically by main viewport name, and PullReference fills each item
      ' from the document before it is shown by DisplayName.
      For Each view As RhinoView In doc.Views.GetStandardRhinoViews().OrderBy(Function(x) x.MainViewport.Name)
        Dim viewport As ModelStandardViewport = New ModelStandardViewport(view.MainViewport.Id)
        ModelContentExtension.PullReference(viewport, doc)
        listBox.Items.Add(viewport)
      Next

      ' Items that the base class's SelectedContent picks from the fresh list are preselected.
      For Each viewport In SelectedContent(listBox.Items.OfType(Of ModelStandardViewport)())
        listBox.SelectedItems.Add(viewport)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        ' Records an undo point, then replaces all persistent data with the selected items; an
        ' empty selection leaves the parameter empty.
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelStandardViewport)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        OnPingDocument()?.ClearReferenceTable()
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' These empty overrides remove the standard prompt and collection-management menu items,
    ''' leaving the list box as the only menu editor.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Function RemoteIdExpired(document As RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
      Dim expired = False

      ' A deletion always expires and adds a warning. For other changes, each stored item whose
      ' ReferenceID matches is compared with the document's current viewport content, and any
      ' difference expires.
      If change.HasFlag(GH_RemoteIdChange.Deleted) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")
        expired = True
      Else
        Dim content = ModelContent.FromId(Of ModelViewport)(document, id)
        For Each branch As List(Of ModelStandardViewport) In m_data.Branches
          For i = 0 To branch.Count - 1
            Dim x As ModelStandardViewport = branch(i)
            If x IsNot Nothing Then
              If x.ReferenceID = id AndAlso Not EquivalenceComparisons.NoDeepEquality.Equals(x, content) Then
                expired = True
                ' Exit For leaves only the inner loop, so later branches are still scanned after a
                ' difference is found.
                Exit For
              End If
            End If
          Next i
        Next
      End If

      If expired Then
        ' The top-level owner, or this parameter when it has none, is the object whose phase
        ' decides how to expire.
        Dim obj = TryCast(Attributes?.GetTopLevel?.DocObject, IGH_ActiveObject)
        If obj Is Nothing Then
          obj = Me
        End If
        ' For an output of an already computed object, only the owner's preview and messages are
        ' reset and the recipients are expired, so the owner itself is not recomputed; otherwise
        ' this parameter expires.
        If Kind = GH_ParamKind.output AndAlso obj.Phase = GH_SolutionPhase.Computed Then
          obj.ExpirePreview(False)
          obj.ClearRuntimeMessages()
          ClearRuntimeMessages()
          For Each r As IGH_Param In Recipients
            r.ExpireSolution(False)
          Next
        Else
          ExpireSolution(False)
        End If
      End If

      Return expired
    End Function

  End Class
End Namespace
