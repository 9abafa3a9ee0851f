' Holds references to Rhino standard modeling viewports, each stored only by its main viewport Id.
' Values come either from a command-line prompt that matches a typed viewport name, or from a
' multi-select list in the context menu that rewrites the persistent data whenever the selection
' changes. RefreshList fills that list from the document's standard views and reselects what is
' already held, with the change handler detached so the rebuild does not write data back.
' RemoteIdExpired reacts to document changes on referenced ids: it warns on deletion and expires
' either just the downstream recipients or this parameter's own solution.
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.PlugIns

Namespace Grasshopper.Rhinoceros.Display.Params
Public NotInheritable Class Param_ModelStandardViewport
    Inherits ModelContentParam(Of ModelStandardViewport)

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{2AAB104A-5B20-4D8F-A918-FDA5F016C828}")
        End Get
    End Property

    Public Sub New()
        MyBase.New(New GH_InstanceDescription("Standard Viewport", "Viewport", "Contains a collection of standard viewports", "Params", "Rhino"))
    End Sub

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

    Protected Overrides Function PreferredCast(data As Object) As ModelStandardViewport
        Return ModelStandardViewport.Cast(data)
    End Function

    ''' <summary>
    ''' Asks for a viewport name on the command line and resolves it against the document's standard
    ''' views. When the active view is a standard modeling viewport, its name is offered as the
    ''' default.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelStandardViewport) As GH_GetterResult
        ' Get the active document
        Dim doc = Instances.ActiveRhinoDoc

        ' With no active document there is nothing to look up, so the prompt is cancelled.
        If doc Is Nothing Then
            Return GH_GetterResult.cancel
        End If

        Dim gs = New GetString()

        If Instances.ActiveRhinoDoc.Views.ActiveView.MainViewport.ViewportType = ViewportType.StandardModelingViewport Then
            gs.SetDefaultString(doc.Views.ActiveView.MainViewport.Name)
            gs.AcceptNothing(True)
        End If

        gs.SetCommandPrompt($"{TypeName} Name")

        Dim rc = gs.Get()

        ' Only a string result goes on to the lookup. Any other result, such as escape or an
        ' option, falls through to cancel.
        If rc = GetResult.String Then
            Dim viewName = gs.StringResult()
            ' Takes the first standard view whose main viewport name equals the input. An
            ' unmatched name cancels rather than prompting again.
            Dim view = doc.Views.GetStandardRhinoViews().FirstOrDefault(Function(x) x.MainViewport.Name = viewName)

            If view Is Nothing Then
                Return GH_GetterResult.cancel
            End If

            ' Only the viewport Id is kept, so the value follows the viewport even if its name
            ' changes later.
            value = New ModelStandardViewport(view.MainViewport.Id)
            Return GH_GetterResult.success
        End If

        Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Picking several viewports is handled by the menu list, not the command line.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelStandardViewport)) As GH_GetterResult
        Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
        ' The list is offered only when no wires feed this parameter and a document exists.
        ' Otherwise Nothing is returned and no menu item is added.
        If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
            Dim item = New ToolStripMenuItem($"Set {"Viewports"}")

            ' MultiExtended allows ctrl and shift range selection. Sizes scale with the UI, so 150
            ' becomes 225 pixels at a scale of 1.5.
            Dim viewList = New ListBox() With {
                    .DisplayMember = "DisplayName",
                    .BorderStyle = BorderStyle.FixedSingle,
                    .Width = CInt(150 * GH_GraphicsUtil.UiScale),
                    .Height = CInt(150 * GH_GraphicsUtil.UiScale),
                    .SelectionMode = SelectionMode.MultiExtended,
                    .Sorted = False
                    }

            AddHandler viewList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

            GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, viewList, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

            RefreshList(viewList)
            Return item
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the list from the current document. The selection handler is removed for the
    ''' duration, because clearing and reselecting items would otherwise fire it and overwrite the
    ''' persistent data.
    ''' </summary>
    Private Sub RefreshList(viewList As ListBox)
        RemoveHandler viewList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

        viewList.BeginUpdate()
        viewList.Items.Clear()

        Dim doc = Instances.ActiveRhinoDoc

        ' Views are sorted by name so the list order is stable. Each item is built from the Id and
        ' then pulled from the document before being listed under its DisplayName.
        For Each view In doc.Views.GetStandardRhinoViews().OrderBy(Function(x) x.MainViewport.Name)
            Dim standardViewport = New ModelStandardViewport(view.MainViewport.Id)

            standardViewport.PullReference(doc)

            viewList.Items.Add(standardViewport)
        Next

        ' Items that match the currently held content are preselected, so the list opens showing
        ' the existing choice.
        For Each standardViewport In SelectedContent(viewList.Items.OfType(Of ModelStandardViewport)())
            viewList.SelectedItems.Add(standardViewport)
        Next

        viewList.EndUpdate()

        AddHandler viewList.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Each selection change replaces the whole persistent data with the selected viewports.
    ''' Deselecting everything leaves the parameter empty.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim viewList = TryCast(sender, ListBox)

        If viewList IsNot Nothing Then
            ' The undo record is taken before the data is cleared, so undo restores the previous
            ' selection.
            RecordPersistentDataEvent($"Set: {NickName}")
            PersistentData.Clear()

            PersistentData.AppendRange(viewList.SelectedItems.OfType(Of ModelStandardViewport)())

            OnObjectChanged(GH_ObjectEventType.PersistentData)

            ' The null-conditional call skips this when the parameter belongs to no document.
            ' ExpireSolution(True) then recomputes with the new data.
            OnPingDocument()?.ClearReferenceTable()

            ExpireSolution(True)
        End If
    End Sub

    ''' <summary>
    ''' These empty overrides suppress the base prompt and collection menu items; the viewport list
    ''' replaces them.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Returns True when a change to the referenced document object with this id makes the held
    ''' data stale.
    ''' </summary>
    Protected Overrides Function RemoteIdExpired(document As RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
        Dim expired = False

        ' A deletion always expires the data and leaves a warning.
        If change.HasFlag(GH_RemoteIdChange.Deleted) Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")
            expired = True
        Else
            ' Test if any of the referenced items match
            Dim standardViewport = DirectCast(ModelContent.FromId(document, id), ModelViewport)

            For Each branch In m_data.Branches
                For i As Integer = 0 To branch.Count - 1
                    Dim item = branch(i)

                    If item IsNot Nothing AndAlso item.ReferenceID = id AndAlso Not Equivalence.EquivalenceComparisons.NoDeepEquality.Equals(item, standardViewport) Then
                        expired = True
                        Exit For
                    End If
                Next
            Next
        End If

        If expired Then
            ' The owning top-level object, such as the component this parameter sits on, is used
            ' when there is one; otherwise the parameter itself.
            Dim topLevel = TryCast(Attributes?.GetTopLevel?.DocObject, IGH_ActiveObject)
            Dim activeObject = If(topLevel, Me)

            ' For an output of an already computed object, only the preview and downstream
            ' recipients are expired, and its own results are kept. In every other case the
            ' parameter's solution is expired.
            If Kind = GH_ParamKind.output AndAlso activeObject.Phase = GH_SolutionPhase.Computed Then
                ' Expire preview
                activeObject.ExpirePreview(False)

                ' Clear runtime messages
                activeObject.ClearRuntimeMessages()
                ' Messages are cleared on both objects, then the deletion warning is added again
                ' so it survives the clearing.
                ClearRuntimeMessages()
                If change.HasFlag(GH_RemoteIdChange.Deleted) Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {TypeName} was deleted.")

                ' Expire recipients
                For Each recipient In Recipients
                    recipient.ExpireSolution(False)
                Next
            Else
                ExpireSolution(False)
            End If
        End If

        Return expired
    End Function
End Class
End Namespace
