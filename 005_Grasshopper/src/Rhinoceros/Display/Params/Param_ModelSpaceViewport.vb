' Provides a Grasshopper parameter holding references to model-space viewports: main viewports of
' standard views, stored as ModelStandardViewport, and detail viewports inside layouts, stored as
' ModelDetailViewport. Values come from a command-line name prompt or from a multi-select list
' menu. In that list each entry is a ViewportItem pairing the viewport with the names shown for
' it. Selecting rows replaces the persistent data, and RemoteIdExpired expires this parameter or
' only its recipients when a referenced id changes in the document.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Display
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Display.Params

  <ParameterAutocomplete(GH_ParameterSide.Input, "{d79e5455-9dc8-4ecb-9fa2-fe511258841e}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{d79e5455-9dc8-4ecb-9fa2-fe511258841e}")>
  Public NotInheritable Class Param_ModelSpaceViewport
    Inherits ModelContentParam(Of ModelSpaceViewport)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{964FFE28-0F95-4836-B8A7-EF59EC8D17B3}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelStandardViewport_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Viewport", "Viewport", "Contains a collection of model viewports", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelSpaceViewport
      ' Conversion of incoming data is handed entirely to ModelSpaceViewport.Cast.
      Return ModelSpaceViewport.Cast(data)
    End Function

    ''' <summary>
    ''' Asks for a viewport name and resolves it against the active view's details when that view is
    ''' a layout, otherwise against the standard views. The active viewport's name is offered as
    ''' default only while the document is in model space. No document, an unmatched name or a
    ''' non-string result returns cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelSpaceViewport) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Dim gs As New GetString
      If Instances.ActiveRhinoDoc.ActiveSpace = ActiveSpace.ModelSpace Then
        gs.SetDefaultString(doc.Views.ActiveView.ActiveViewport.Name)
        gs.AcceptNothing(True)
      End If

      gs.SetCommandPrompt($"{TypeName} Name")
      If gs.[Get]() = GetResult.[String] Then
        Dim viewportName As String = gs.StringResult()

        If TypeOf doc.Views.ActiveView Is RhinoPageView Then
          ' Only details on the currently active page are searched, and the first detail with an
          ' exactly equal viewport name wins.
          Dim pdView As DetailViewObject = CType(doc.Views.ActiveView, RhinoPageView).GetDetailViews().FirstOrDefault(Function(x) x.Viewport.Name = viewportName)

          If pdView Is Nothing Then Return GH_GetterResult.cancel

          value = New ModelDetailViewport(pdView.Viewport.Id)
        Else

          ' Standard views are matched on their main viewport name; the first match wins when
          ' names repeat.
          Dim view As RhinoView = doc.Views.GetStandardRhinoViews().FirstOrDefault(Function(x) x.MainViewport.Name = viewportName)
          If view Is Nothing Then Return GH_GetterResult.cancel

          value = New ModelStandardViewport(view.MainViewport.Id)
        End If

        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelSpaceViewport)) As GH_GetterResult
      ' Plural prompting always cancels; several viewports are chosen through the list menu
      ' instead.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only for a parameter with no wired sources and an open document;
      ' otherwise no menu item is added.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim cms As ToolStripMenuItem = New ToolStripMenuItem("Set Viewports")
      Dim lst As New ListBox With {
        .DisplayMember = "DescriptiveName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150 * GH_GraphicsUtil.UiScale),
        .Height = CInt(150 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler lst.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      GH_DocumentObject.Menu_AppendCustomItem(cms.DropDown, lst, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

      RefreshList(lst)

      Return cms
    End Function

    ''' <summary>
    ''' A display wrapper used as a list row, so that a detail viewport can be labelled with the
    ''' page that contains it.
    ''' </summary>
    Public Structure ViewportItem
      Public ModelSpaceViewport As ModelSpaceViewport
      Public Page As String 'Name of the Page
      Public Name As String 'Name of the Viewport
      Public ReadOnly Property DescriptiveName As String
        Get
          ' A Nothing page marks a standard view and shows the bare name; a page "A1" with detail
          ' "Top" shows "A1 :: Top".
          Return If(Page Is Nothing, Name, $"{Page} :: {Name}")
        End Get
      End Property
    End Structure

    ''' <summary>
    ''' Refills the list with standard views ordered by name, followed by each page's details
    ''' grouped by page name and ordered by title within it. The change handler is detached for the
    ''' whole refill so that clearing and reselecting rows does not rewrite the persistent data.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim rhinoDoc As RhinoDoc = Instances.ActiveRhinoDoc

      For Each view As RhinoView In rhinoDoc.Views.GetStandardRhinoViews().OrderBy(Function(x) x.MainViewport.Name)
        Dim cont = New ModelStandardViewport(view.MainViewport.Id)
        cont.PullReference(rhinoDoc)
        listBox.Items.Add(New ViewportItem With {.ModelSpaceViewport = cont, .Name = cont.DisplayName})
      Next

      For Each view As RhinoPageView In rhinoDoc.Views.GetPageViews().OrderBy(Function(x) x.MainViewport.Name)
        For Each subview As DetailViewObject In view.GetDetailViews().OrderBy(Function(x) x.DescriptiveTitle)
          Dim detail = New ModelDetailViewport(subview.Viewport.Id)
          detail.PullReference(rhinoDoc)
          listBox.Items.Add(New ViewportItem With {.ModelSpaceViewport = detail, .Page = view.MainViewport.Name, .Name = subview.DescriptiveTitle})
        Next
      Next

      ' Each stored viewport matched by SelectedContent is reselected by adding a ViewportItem
      ' built with the same names the listing above used.
      For Each view As ModelSpaceViewport In SelectedContent(listBox.Items.OfType(Of ViewportItem).Select(Function(x) x.ModelSpaceViewport))

        If TypeOf view Is ModelDetailViewport Then
          ' A detail's page name is taken from the document: the detail object is found by id,
          ' using Guid.Empty when Id is Nothing, and its page by the detail's ViewportId. If
          ' either lookup fails, that detail is left unselected.
          Dim detail As DetailViewObject = TryCast(rhinoDoc.Objects.FindId(If(view.Id, Guid.Empty)), DetailViewObject)
          Dim page As RhinoView = Nothing

          If detail IsNot Nothing Then
            page = rhinoDoc.Views.Find(detail.Attributes.ViewportId)
            If page IsNot Nothing Then
              listBox.SelectedItems.Add(New ViewportItem With {.ModelSpaceViewport = view, .Name = detail.DescriptiveTitle, .Page = page.MainViewport.Name})
            End If
          End If

        Else
          listBox.SelectedItems.Add(New ViewportItem With {.ModelSpaceViewport = view, .Name = view.DisplayName})
        End If
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Replaces all persistent data with the viewports of the selected rows, in list order, and an
    ''' empty selection empties the parameter. An undo record is taken first, then the reference
    ''' table is cleared and the solution expired.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

      ' The null-conditional chain yields Nothing when the sender is not a ListBox, and nothing
      ' changes then.
      Dim lst = TryCast(sender, ListBox)?.SelectedItems?.OfType(Of ViewportItem)().Select(Function(x) x.ModelSpaceViewport)
      If lst Is Nothing Then Return

      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(lst)

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' These empty overrides add no prompt or collection-management items to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
    ''' <summary>
    ''' A deleted id expires unconditionally with a warning. Any other change expires when a stored
    ''' item with this ReferenceID is no longer NoDeepEquality-equal to a fresh lookup of that id.
    ''' The result reports whether expiry happened.
    ''' </summary>
    Protected Overrides Function RemoteIdExpired(document As RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
      Dim expire = False

      If change.HasFlag(GH_RemoteIdChange.Deleted) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")
        expire = True
      Else
        Dim sameViewport As ModelViewport = ModelContent.FromId(document, id)
        For Each branch As List(Of ModelSpaceViewport) In m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            Dim item As ModelSpaceViewport = branch(i)
            If item IsNot Nothing Then
              If item.ReferenceID = id AndAlso Not Equivalence.EquivalenceComparisons.NoDeepEquality.Equals(item, sameViewport) Then
                expire = True
                ' Exit For leaves only the current branch, but expire is already True and nothing
                ' later resets it.
                Exit For
              End If
            End If
          Next
        Next
      End If

      If expire Then
        ' The phase checked is that of the owning top-level object, or of this parameter when it
        ' stands alone.
        Dim ghSolving As IGH_ActiveObject = If(TryCast(Attributes?.GetTopLevel?.DocObject, IGH_ActiveObject), Me)
        ' For an output of an already computed owner, only the preview and recipients are expired
        ' so the owner is not recomputed. Any other case expires this parameter's own solution.
        If Kind = GH_ParamKind.output AndAlso ghSolving.Phase = GH_SolutionPhase.Computed Then
          ghSolving.ExpirePreview(False)
          ghSolving.ClearRuntimeMessages()
          ClearRuntimeMessages()
          If change.HasFlag(GH_RemoteIdChange.Deleted) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")
          For Each recipient As IGH_Param In Recipients : recipient.ExpireSolution(False) : Next
        Else
          ExpireSolution(False)
        End If
      End If

      Return expire
    End Function
  End Class

End Namespace
