' Provides a Grasshopper parameter holding references to Rhino layout pages, each stored as a
' ModelPageViewport built from the page's main viewport id. Values come from a command-line name
' prompt or from a multi-select list menu that RefreshList fills from the document's page views.
' Selecting rows in that list replaces the persistent data through ListBox_SelectedIndexChanged.
' RemoteIdExpired reacts to document changes on referenced ids by expiring either this parameter
' or only its downstream recipients.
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

  <ParameterAutocomplete(GH_ParameterSide.Input, "{4BB4665D-DD15-4FE0-AA16-749A6D1C7B55}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{4BB4665D-DD15-4FE0-AA16-749A6D1C7B55}")>
  Public NotInheritable Class Param_ModelPageViewport
    Inherits ModelContentParam(Of ModelPageViewport)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{4E007C9E-6521-4819-B16F-BDD3E768E003}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelPageViewport_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Layout Viewport", "Layout", "Contains a collection of model page layouts", "Params", "Rhino"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelPageViewport
      ' Conversion of incoming data is handed entirely to ModelPageViewport.Cast.
      Return ModelPageViewport.Cast(data)
    End Function

    ''' <summary>
    ''' Asks for a page name and resolves it against the document's page views, storing only the
    ''' matched page's main viewport id. When the active view is a layout, its name is offered as
    ''' the default. No document, an unknown name or a non-string result returns cancel and leaves
    ''' value unset.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelPageViewport) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Dim gs As New GetString

      If Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.ViewportType = ViewportType.PageViewMainViewport Then
        gs.SetDefaultString(doc.Views.ActiveView.MainViewport.Name)
        gs.AcceptNothing(True)
      End If

      gs.SetCommandPrompt($"{TypeName} Name")
      If gs.[Get]() = GetResult.[String] Then
        Dim pageName As String = gs.StringResult()

        ' Names are compared exactly and the first match wins, so two pages sharing a name resolve
        ' to the earlier one in GetPageViews order.
        Dim pageView As RhinoPageView = doc.Views.GetPageViews().FirstOrDefault(Function(x) x.MainViewport.Name = pageName)
        If pageView Is Nothing Then Return GH_GetterResult.cancel

        value = New ModelPageViewport(pageView.MainViewport.Id)
        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelPageViewport)) As GH_GetterResult
      ' Plural prompting always cancels; several pages are chosen through the list menu instead.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only for a parameter with no wired sources and an open document;
      ' returning Nothing adds no menu item.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim cms As ToolStripMenuItem = New ToolStripMenuItem($"Set {GH_Convert.ToPlural(TypeName)}")
      Dim lst As New ListBox With {
        .DisplayMember = "DisplayName",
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
    ''' Refills the list with every page, ordered by page number, then reselects the entries that
    ''' SelectedContent matches against the stored data. The change handler is detached for the
    ''' whole refill so that clearing and reselecting rows does not rewrite the persistent data, and
    ''' it is reattached only after EndUpdate.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()

      Dim rhinoDoc As RhinoDoc = Instances.ActiveRhinoDoc

      For Each view As RhinoPageView In rhinoDoc.Views.GetPageViews().OrderBy(Function(x) x.PageNumber)
        Dim cont = New ModelPageViewport(view.MainViewport.Id)
        cont.PullReference(rhinoDoc)
        listBox.Items.Add(cont)
      Next

      For Each view As ModelPageViewport In SelectedContent(listBox.Items.OfType(Of ModelPageViewport))
        listBox.SelectedItems.Add(view)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Replaces all persistent data with the selected pages in list order, so an empty selection
    ''' empties the parameter. An undo record is taken first, then the reference table is cleared
    ''' and the solution expired so the new ids take effect.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)

      Dim lst = TryCast(sender, ListBox)?.SelectedItems?.OfType(Of ModelPageViewport)()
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
    ''' For a deletion, expiry is unconditional and carries a warning. Otherwise each stored item
    ''' with this ReferenceID is compared with a fresh lookup of the id, and any inequality under
    ''' NoDeepEquality causes expiry; the return value says whether anything was expired.
    ''' </summary>
    Protected Overrides Function RemoteIdExpired(document As RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
      Dim expire = False

      If change.HasFlag(GH_RemoteIdChange.Deleted) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")
        expire = True
      Else
        Dim sameViewport As ModelViewport = ModelContent.FromId(document, id)
        For Each branch As List(Of ModelPageViewport) In m_data.Branches
          For i As Integer = 0 To branch.Count - 1
            Dim item As ModelPageViewport = branch(i)
            If item IsNot Nothing Then
              If item.ReferenceID = id AndAlso Not Equivalence.EquivalenceComparisons.NoDeepEquality.Equals(item, sameViewport) Then
                expire = True
                Exit For
              End If
            End If
          Next
        Next
      End If

      If expire Then
        ' The owning top-level object, or this parameter when it has none, is the one whose phase
        ' is checked.
        Dim ghSolving As IGH_ActiveObject = If(TryCast(Attributes?.GetTopLevel?.DocObject, IGH_ActiveObject), Me)
        ' For an output of an already computed owner, only the preview and downstream recipients
        ' are expired so the owner is not recomputed; the deletion warning is re-added after
        ' clearing messages so it stays visible.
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
