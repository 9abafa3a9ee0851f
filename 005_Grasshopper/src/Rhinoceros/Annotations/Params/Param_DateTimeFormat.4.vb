' Implements a persistent parameter holding date-time format strings, set either by typing one
' pattern at a Rhino command prompt or by picking several from a shared list of preset patterns in
' the context menu. RefreshList fills a list box from the presets and reselects the current
' persistent values, and ListBox_SelectedIndexChanged writes the selection back as persistent data
' and re-solves. The single-value path runs Prompt_Singular between PrepareForPrompt and
' RecoverFromPrompt and needs an active Rhino document, while the plural prompt always cancels.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_DateTimeFormat
        Inherits GH_PersistentParam(Of GH_DateTimeFormat)

        ''' <summary>
        ''' Shared by all instances and reassigned whenever any instance is constructed, so the
        ''' preset objects, and the CurrentDateTime stamped on them, are common to every open list.
        ''' </summary>
        Private Shared formats As New List(Of GH_DateTimeFormat)

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{92fb7644-3d25-4ba1-ab06-469bd58add90}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Time_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Date Time Format", "Format", "Contains a collection of date time format strings", "Params", "Model"))
            ' Rebuilds the shared presets on each construction.
            CreateFormats()
        End Sub

        ''' <summary>
        ''' Only a valid GH_String is converted, its text becoming the pattern; any other input,
        ''' including an invalid string, gives Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_DateTimeFormat
            Dim g As GH_String = TryCast(data, GH_String)
            If g IsNot Nothing AndAlso g.IsValid Then
                Return New GH_DateTimeFormat(g)
            End If
            Return Nothing
        End Function

        Protected Overrides Function InstantiateT() As GH_DateTimeFormat
            Return New GH_DateTimeFormat()
        End Function

        ''' <summary>
        ''' Writes into value.Value rather than replacing value, so the caller must pass an existing
        ''' instance; Menu_PromptSingular passes a fresh GH_DateTimeFormat. Typing yyyy-MM-dd stores
        ''' that text as the pattern.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_DateTimeFormat) As GH_GetterResult
            If Instances.ActiveRhinoDoc Is Nothing Then
                Return GH_GetterResult.cancel
            End If

            Dim gs As New Rhino.Input.Custom.GetString()
            gs.SetCommandPrompt("Date Time Format")
            Dim rc As Rhino.Input.GetResult = gs.Get()

            ' Escape or any non-string result cancels.
            If rc <> Rhino.Input.GetResult.String Then
                Return GH_GetterResult.cancel
            End If

            ' An empty or whitespace-only entry is treated as a cancel, so a blank pattern is
            ' never stored.
            If String.IsNullOrWhiteSpace(gs.StringResult) Then
                Return GH_GetterResult.cancel
            End If

            value.Value = gs.StringResult()
            Return GH_GetterResult.success
        End Function

        ''' <summary>
        ''' Context-menu handler for setting one value: on success it records an undo step, then
        ''' replaces all persistent data with the new pattern; on cancel the data stays as it was.
        ''' </summary>
        Private Sub Menu_PromptSingular(sender As Object, e As EventArgs)
            Try
                Me.PrepareForPrompt()
                Dim val As New GH_DateTimeFormat()
                If Me.Prompt_Singular(val) = GH_GetterResult.success Then
                    Me.RecordPersistentDataEvent("Change data")
                    Me.PersistentData.Clear()
                    If val IsNot Nothing Then
                        Me.SetPersistentData(val)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions from the prompt are reported through Tracing.Assert instead of
                ' escaping the menu click.
                Tracing.Assert(New Guid("{dc8c119f-131e-42c1-8acb-ede64c4079ae}"), Convert.ToString("Prompt_Singular threw an unhandled exception:") & Environment.NewLine & ex.Message)
            Finally
                ' Runs on success, cancel and failure alike: the UI is restored, the document's
                ' reference table is cleared when there is a document, and the solution is
                ' expired.
                Me.RecoverFromPrompt()
                Me.OnPingDocument()?.ClearReferenceTable()
                Me.ExpireSolution(True)
            End Try
        End Sub

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DateTimeFormat)) As GH_GetterResult
            ' There is no multi-value prompt; several patterns are chosen through the list box
            ' instead.
            Return GH_GetterResult.cancel
        End Function

        Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
            ' Mirrors the active-document check in Prompt_Singular, so the item is offered only
            ' when the prompt can run.
            If Instances.ActiveRhinoDoc Is Nothing Then
                Return
            End If

            GH_DocumentObject.Menu_AppendItem(menu, "Set one Date Time Format", AddressOf Menu_PromptSingular, True, False)
        End Sub

        Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
            ' The preset list appears only when no sources are wired in and a Rhino document is
            ' active.
            If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
                Dim listbox As New ListBox()
                listbox.BorderStyle = BorderStyle.FixedSingle
                ' Sizes scale with the UI: at UiScale 1.5 the box is 405 by 225 pixels.
                listbox.Width = CInt((270.0F * GH_GraphicsUtil.UiScale))
                listbox.Height = CInt((150.0F * GH_GraphicsUtil.UiScale))
                listbox.SelectionMode = SelectionMode.MultiExtended
                listbox.Sorted = False ' Crucial!
                ' Attached before RefreshList, which detaches and reattaches it so that populating
                ' the box is not taken as a user selection.
                AddHandler listbox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
                Menu_AppendCustomItem(menu, listbox)
                RefreshList(listbox)
            End If

            ' Calls the base implementation directly, because this class overrides
            ' Menu_AppendManageCollection with an empty body.
            MyBase.Menu_AppendManageCollection(menu)
        End Sub

#Region "List methods"
        Private Shared Sub CreateFormats()
            formats = New List(Of GH_DateTimeFormat) From {
                New GH_DateTimeFormat("M/d/yyyy"),
                New GH_DateTimeFormat("M/d/yyyy h:mm tt"),
                New GH_DateTimeFormat("M/d/yyyy h:mm:ss tt"),
                New GH_DateTimeFormat("M/d/yyyy HH:mm"),
                New GH_DateTimeFormat("M/d/yyyy HH:mm:ss"),
                New GH_DateTimeFormat("dddd, MMMM dd, yyyy"),
                New GH_DateTimeFormat("dddd, MMMM dd, yyyy h:mm tt"),
                New GH_DateTimeFormat("dddd, MMMM dd, yyyy h:mm:ss tt"),
                New GH_DateTimeFormat("dddd, MMMM dd, yyyy HH:mm"),
                New GH_DateTimeFormat("dddd, MMMM dd, yyyy HH:mm:ss"),
                New GH_DateTimeFormat("MMMM d, yyyy"),
                New GH_DateTimeFormat("MMMM d, yyyy h:mm tt"),
                New GH_DateTimeFormat("MMMM d, yyyy h:mm:ss tt"),
                New GH_DateTimeFormat("MMMM d, yyyy HH:mm"),
                New GH_DateTimeFormat("MMMM d, yyyy HH:mm:ss"),
                New GH_DateTimeFormat("M/d/yy"),
                New GH_DateTimeFormat("M/d/yy h:mm tt"),
                New GH_DateTimeFormat("M/d/yy h:mm:ss tt"),
                New GH_DateTimeFormat("M/d/yy HH:mm"),
                New GH_DateTimeFormat("M/d/yy HH:mm:ss"),
                New GH_DateTimeFormat("yyyy-MM-dd"),
                New GH_DateTimeFormat("yyyy-MM-dd h:mm tt"),
                New GH_DateTimeFormat("yyyy-MM-dd h:mm:ss tt"),
                New GH_DateTimeFormat("yyyy-MM-dd HH:mm"),
                New GH_DateTimeFormat("yyyy-MM-dd HH:mm:ss"),
                New GH_DateTimeFormat("d-MMM-yy"),
                New GH_DateTimeFormat("d-MMM-yy h:mm tt"),
                New GH_DateTimeFormat("d-MMM-yy h:mm:ss tt"),
                New GH_DateTimeFormat("d-MMM-yy HH:mm"),
                New GH_DateTimeFormat("d-MMM-yy HH:mm:ss"),
                New GH_DateTimeFormat("M.d.yyyy"),
                New GH_DateTimeFormat("M.d.yyyy h:mm tt"),
                New GH_DateTimeFormat("M.d.yyyy h:mm:ss tt"),
                New GH_DateTimeFormat("M.d.yyyy HH:mm"),
                New GH_DateTimeFormat("M.d.yyyy HH:mm:ss"),
                New GH_DateTimeFormat("MMM. d, yy"),
                New GH_DateTimeFormat("MMM. d, yy h:mm tt"),
                New GH_DateTimeFormat("MMM. d, yy h:mm:ss tt"),
                New GH_DateTimeFormat("MMM. d, yy HH:mm"),
                New GH_DateTimeFormat("MMM. d, yy HH:mm:ss"),
                New GH_DateTimeFormat("d MMMM yyyy"),
                New GH_DateTimeFormat("d MMMM yyyy h:mm tt"),
                New GH_DateTimeFormat("d MMMM yyyy h:mm:ss tt"),
                New GH_DateTimeFormat("d MMMM yyyy HH:mm"),
                New GH_DateTimeFormat("d MMMM yyyy HH:mm:ss"),
                New GH_DateTimeFormat("M/d/yyyy h:mm tt"),
                New GH_DateTimeFormat("M/d/yyyy h:mm:ss tt"),
                New GH_DateTimeFormat("M/d/yyyy HH:mm"),
                New GH_DateTimeFormat("M/d/yyyy HH:mm:ss"),
                New GH_DateTimeFormat("h:mm tt"),
                New GH_DateTimeFormat("h:mm:ss tt"),
                New GH_DateTimeFormat("HH:mm"),
                New GH_DateTimeFormat("HH:mm:ss"),
                New GH_DateTimeFormat("MMMM yy"),
                New GH_DateTimeFormat("MMM-yy")
            }
        End Sub

        Private Sub RefreshList(ByVal listBox As ListBox)
            RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
            ' One timestamp for every preset, so all rows preview the same moment.
            Dim dt As DateTime = DateTime.Now
            listBox.BeginUpdate()
            ' Rows show each preset's DisplayName property.
            listBox.DisplayMember = "DisplayName"
            listBox.Items.Clear()
            For Each m As GH_DateTimeFormat In formats
                m.CurrentDateTime = dt
                listBox.Items.Add(m)
            Next

            ' Reselects the current persistent values so the list opens showing the active choice.
            For Each m As GH_DateTimeFormat In Me.PersistentData.OfType(Of GH_DateTimeFormat)()
                listBox.SelectedItems.Add(m)
            Next
            listBox.EndUpdate()
            ' Reattaching only after EndUpdate keeps the refill and reselection above from
            ' rewriting persistent data.
            AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        End Sub

        ''' <summary>
        ''' Each selection change replaces all persistent data with the selected presets in list
        ''' order and re-solves; clearing the selection leaves no persistent data. Selecting HH:mm
        ''' and yyyy-MM-dd stores yyyy-MM-dd first, then HH:mm.
        ''' </summary>
        Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim listBox As ListBox = TryCast(sender, ListBox)
            If listBox Is Nothing Then
                Return
            End If
            ' The undo record is taken before the data is cleared.
            RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
            PersistentData.Clear()
            PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_DateTimeFormat)())
            OnObjectChanged(GH_ObjectEventType.PersistentData)
            ExpireSolution(True)
        End Sub

#End Region

        ''' <summary>
        ''' Empty override: virtual calls add nothing here, and Menu_AppendPromptMore reaches the
        ''' base version through MyBase instead.
        ''' </summary>
        Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
        End Sub
    End Class

End Namespace
