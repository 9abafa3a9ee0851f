' Grasshopper parameter holding date-time format patterns, edited from its context menu rather
' than by typing. When nothing is wired in and a Rhino document is active, the menu shows a
' multi-select list of preset patterns, chosen as metric or imperial from the document's units,
' each rendered against the current time. RefreshList fills the list and preselects the stored
' patterns with its change handler detached; ListBox_SelectedIndexChanged then writes each later
' selection back as persistent data, with an undo record, and recomputes. A command-line prompt
' sets a single typed pattern, while plural prompting always cancels.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public NotInheritable Class Param_DateTimeFormat
    Inherits GH_PersistentParam(Of AnnotationDateTimeFormat)

#Region "Class properties"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Fixed type identifier; it must stay constant so existing definitions keep resolving to
        ' this parameter.
        Return New Guid("{92fb7644-3d25-4ba1-ab06-469bd58add90}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the component toolbar tabs.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Time_24x24
      End Get
    End Property

#End Region

    Public Sub New()
      ' Arguments are name, nickname, description, category and subcategory.
      MyBase.New(New GH_InstanceDescription("Date Time Format", "Format", "Contains a collection of date time format strings", "Params", "Model"))
    End Sub

    ''' <summary>
    ''' Only a raw String is wrapped here, e.g. "yyyy-MM-dd" becomes a format holding that text; any
    ''' other input, including a GH_String, yields Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As AnnotationDateTimeFormat
      Dim str As String = TryCast(data, String)
      If str IsNot Nothing Then Return New AnnotationDateTimeFormat(str)
      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As AnnotationDateTimeFormat
      Return New AnnotationDateTimeFormat()
    End Function

    ''' <summary>
    ''' Reads one pattern from the Rhino command line. It needs an active document and treats blank
    ''' or whitespace-only input as a cancel. It writes into the caller's existing instance instead
    ''' of replacing it, so value must not be Nothing.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As AnnotationDateTimeFormat) As GH_GetterResult
      If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

      Dim gs As New GetString()
      gs.SetCommandPrompt("Date Time Format")

      If gs.Get() = GetResult.String Then
        If String.IsNullOrWhiteSpace(gs.StringResult()) Then
          Return GH_GetterResult.cancel
        End If

        value.Value = gs.StringResult()
        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Makes a single prompted pattern the whole persistent data. The undo record is taken before
    ''' the data is cleared so the change can be undone. The Finally block restores the UI and
    ''' recomputes whether the prompt succeeded, cancelled or threw.
    ''' </summary>
    Private Sub Menu_PromptSingular(sender As Object, e As EventArgs)
      Try
        PrepareForPrompt()
        Dim d As New AnnotationDateTimeFormat

        If Prompt_Singular(d) = GH_GetterResult.success Then
          RecordPersistentDataEvent("Change data")
          PersistentData.Clear()
          ' d is passed ByRef to the prompt, so it is checked again before being stored.
          If d IsNot Nothing Then SetPersistentData(d)
        End If
      Catch ex As Exception
        ' Failures are reported through Tracing.Assert with a fixed identifier and otherwise
        ' swallowed, so the menu action never propagates an exception.
        Tracing.Assert(New Guid("{dc8c119f-131e-42c1-8acb-ede64c4079ae}"), "Prompt_Singular threw an unhandled exception:" & Environment.NewLine & ex.Message)
      Finally
        RecoverFromPrompt()
        ExpireSolution(True)
      End Try
    End Sub

    ''' <summary>
    ''' Multi-value prompting is not offered; it always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of AnnotationDateTimeFormat)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Builds the list menu only when the parameter has no wired sources and a document exists;
    ''' returning Nothing leaves the menu without this item.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim doc = Instances.ActiveRhinoDoc
      If SourceCount <> 0 OrElse doc Is Nothing Then Return Nothing

      Dim subitem = New ToolStripMenuItem(String.Format("Set {0}", "Date Time Formats"))

      ' DisplayName makes each row show the pattern applied to the preview time, and MultiExtended
      ' allows Ctrl and Shift selection. Sizes scale with the UI, e.g. a scale of 1.5 gives a 375
      ' by 300 list.
      Dim listbox = New ListBox() With {
      .DisplayMember = "DisplayName",
      .BorderStyle = BorderStyle.FixedSingle,
      .Width = CInt(250 * GH_GraphicsUtil.UiScale),
      .Height = CInt(200 * GH_GraphicsUtil.UiScale),
      .SelectionMode = SelectionMode.MultiExtended,
      .Sorted = False
      }
      ' The handler is attached here, and RefreshList detaches and re-attaches it around its own
      ' changes.
      AddHandler listbox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      Menu_AppendCustomItem(subitem.DropDown, listbox, Nothing, True, CInt(250 * GH_GraphicsUtil.UiScale), True)

      RefreshList(listbox)
      Return subitem
    End Function

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' The handler is removed first so the programmatic selections below don't each rewrite the
      ' persistent data and trigger a recompute.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      listBox.Items.Clear()

      ' Imperial documents get month-first presets, all others day-first ones; ActiveRhinoDoc is
      ' not checked here because Menu_CustomMultiValueItem already required it.
      Dim defaults = If(ModelUnitSystem.IsImperial(Instances.ActiveRhinoDoc.ModelUnitSystem), DefaultImperial, DefaultMetric)
      ' Refreshing the shared preview time here makes every row render the same current instant.
      AnnotationDateTimeFormat.DisplayDateTime = DateTime.Now

      For Each v As AnnotationDateTimeFormat In defaults
        listBox.Items.Add(v)
      Next

      ' Stored patterns are matched to list rows by value through the Equals override, since
      ' persisted instances are separate objects from the presets.
      For Each v As AnnotationDateTimeFormat In PersistentData.OfType(Of AnnotationDateTimeFormat)()
        listBox.SelectedItems.Add(v)
      Next
      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Records an undo step, then replaces the persistent data with the current selection in list
    ''' order; clearing every selection leaves the parameter with no data. It then raises a change
    ''' event and recomputes.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      RecordPersistentDataEvent(String.Format("Set: {0}", Me.NickName))

      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of AnnotationDateTimeFormat)())

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Left empty so no single-value prompt item is added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Left empty so no collection-management items are added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Month-first presets for imperial documents. In custom patterns "/" and ":" are culture
    ''' separators, a T is copied literally, and tt is the AM/PM designator; e.g. "h:mm tt" at 14:05
    ''' shows "2:05 PM" in an English culture.
    ''' </summary>
    Private Shared ReadOnly DefaultImperial() As AnnotationDateTimeFormat = New AnnotationDateTimeFormat() {
    New AnnotationDateTimeFormat("yyyy/MM/dd"),
    New AnnotationDateTimeFormat("HH:mm:ss"),
    New AnnotationDateTimeFormat("yyyy/MM/ddTHH:mm:ss"),
    New AnnotationDateTimeFormat("M/d/yyyy"),
    New AnnotationDateTimeFormat("M/d/yyyy h:mm tt"),
    New AnnotationDateTimeFormat("M/d/yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("M/d/yyyy HH:mm"),
    New AnnotationDateTimeFormat("M/d/yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("dddd, MMMM dd, yyyy"),
    New AnnotationDateTimeFormat("dddd, MMMM dd, yyyy h:mm tt"),
    New AnnotationDateTimeFormat("dddd, MMMM dd, yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("dddd, MMMM dd, yyyy HH:mm"),
    New AnnotationDateTimeFormat("dddd, MMMM dd, yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("MMMM d, yyyy"),
    New AnnotationDateTimeFormat("MMMM d, yyyy h:mm tt"),
    New AnnotationDateTimeFormat("MMMM d, yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("MMMM d, yyyy HH:mm"),
    New AnnotationDateTimeFormat("MMMM d, yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("M/d/yy"),
    New AnnotationDateTimeFormat("M/d/yy h:mm tt"),
    New AnnotationDateTimeFormat("M/d/yy h:mm:ss tt"),
    New AnnotationDateTimeFormat("M/d/yy HH:mm"),
    New AnnotationDateTimeFormat("M/d/yy HH:mm:ss"),
    New AnnotationDateTimeFormat("yyyy-MM-dd"),
    New AnnotationDateTimeFormat("yyyy-MM-dd h:mm tt"),
    New AnnotationDateTimeFormat("yyyy-MM-dd h:mm:ss tt"),
    New AnnotationDateTimeFormat("yyyy-MM-dd HH:mm"),
    New AnnotationDateTimeFormat("yyyy-MM-dd HH:mm:ss"),
    New AnnotationDateTimeFormat("d-MMM-yy"),
    New AnnotationDateTimeFormat("d-MMM-yy h:mm tt"),
    New AnnotationDateTimeFormat("d-MMM-yy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d-MMM-yy HH:mm"),
    New AnnotationDateTimeFormat("d-MMM-yy HH:mm:ss"),
    New AnnotationDateTimeFormat("M.d.yyyy"),
    New AnnotationDateTimeFormat("M.d.yyyy h:mm tt"),
    New AnnotationDateTimeFormat("M.d.yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("M.d.yyyy HH:mm"),
    New AnnotationDateTimeFormat("M.d.yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("MMM. d, yy"),
    New AnnotationDateTimeFormat("MMM. d, yy h:mm tt"),
    New AnnotationDateTimeFormat("MMM. d, yy h:mm:ss tt"),
    New AnnotationDateTimeFormat("MMM. d, yy HH:mm"),
    New AnnotationDateTimeFormat("MMM. d, yy HH:mm:ss"),
    New AnnotationDateTimeFormat("d MMMM yyyy"),
    New AnnotationDateTimeFormat("d MMMM yyyy h:mm tt"),
    New AnnotationDateTimeFormat("d MMMM yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d MMMM yyyy HH:mm"),
    New AnnotationDateTimeFormat("d MMMM yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("M/d/yyyy h:mm tt"),
    New AnnotationDateTimeFormat("M/d/yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("M/d/yyyy HH:mm"),
    New AnnotationDateTimeFormat("M/d/yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("h:mm tt"),
    New AnnotationDateTimeFormat("h:mm:ss tt"),
    New AnnotationDateTimeFormat("HH:mm"),
    New AnnotationDateTimeFormat("HH:mm:ss"),
    New AnnotationDateTimeFormat("MMMM yy"),
    New AnnotationDateTimeFormat("MMM-yy")}

    ''' <summary>
    ''' Day-first presets for metric documents, kept in the same order as the imperial list so each
    ''' row has its counterpart; the time-only and year-first entries are identical in both lists.
    ''' </summary>
    Private Shared ReadOnly DefaultMetric() As AnnotationDateTimeFormat = New AnnotationDateTimeFormat() {
    New AnnotationDateTimeFormat("yyyy/MM/dd"),
    New AnnotationDateTimeFormat("HH:mm:ss"),
    New AnnotationDateTimeFormat("yyyy/MM/ddTHH:mm:ss"),
    New AnnotationDateTimeFormat("d/M/yyyy"),
    New AnnotationDateTimeFormat("d/M/yyyy h:mm tt"),
    New AnnotationDateTimeFormat("d/M/yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d/M/yyyy HH:mm"),
    New AnnotationDateTimeFormat("d/M/yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("dddd, dd MMMM, yyyy"),
    New AnnotationDateTimeFormat("dddd, dd MMMM, yyyy h:mm tt"),
    New AnnotationDateTimeFormat("dddd, dd MMMM, yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("dddd, dd MMMM, yyyy HH:mm"),
    New AnnotationDateTimeFormat("dddd, dd MMMM, yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("d MMMM, yyyy"),
    New AnnotationDateTimeFormat("d MMMM, yyyy h:mm tt"),
    New AnnotationDateTimeFormat("d MMMM, yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d MMMM, yyyy HH:mm"),
    New AnnotationDateTimeFormat("d MMMM, yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("d/M/yy"),
    New AnnotationDateTimeFormat("d/M/yy h:mm tt"),
    New AnnotationDateTimeFormat("d/M/yy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d/M/yy HH:mm"),
    New AnnotationDateTimeFormat("d/M/yy HH:mm:ss"),
    New AnnotationDateTimeFormat("yyyy-MM-dd"),
    New AnnotationDateTimeFormat("yyyy-MM-dd h:mm tt"),
    New AnnotationDateTimeFormat("yyyy-MM-dd h:mm:ss tt"),
    New AnnotationDateTimeFormat("yyyy-MM-dd HH:mm"),
    New AnnotationDateTimeFormat("yyyy-MM-dd HH:mm:ss"),
    New AnnotationDateTimeFormat("d-MMM-yy"),
    New AnnotationDateTimeFormat("d-MMM-yy h:mm tt"),
    New AnnotationDateTimeFormat("d-MMM-yy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d-MMM-yy HH:mm"),
    New AnnotationDateTimeFormat("d-MMM-yy HH:mm:ss"),
    New AnnotationDateTimeFormat("d.M.yyyy"),
    New AnnotationDateTimeFormat("d.M.yyyy h:mm tt"),
    New AnnotationDateTimeFormat("d.M.yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d.M.yyyy HH:mm"),
    New AnnotationDateTimeFormat("d.M.yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("d MMM., yy"),
    New AnnotationDateTimeFormat("d MMM., yy h:mm tt"),
    New AnnotationDateTimeFormat("d MMM., yy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d MMM., yy HH:mm"),
    New AnnotationDateTimeFormat("d MMM., yy HH:mm:ss"),
    New AnnotationDateTimeFormat("d MMMM yyyy"),
    New AnnotationDateTimeFormat("d MMMM yyyy h:mm tt"),
    New AnnotationDateTimeFormat("d MMMM yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d MMMM yyyy HH:mm"),
    New AnnotationDateTimeFormat("d MMMM yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("d/M/yyyy h:mm tt"),
    New AnnotationDateTimeFormat("d/M/yyyy h:mm:ss tt"),
    New AnnotationDateTimeFormat("d/M/yyyy HH:mm"),
    New AnnotationDateTimeFormat("d/M/yyyy HH:mm:ss"),
    New AnnotationDateTimeFormat("h:mm tt"),
    New AnnotationDateTimeFormat("h:mm:ss tt"),
    New AnnotationDateTimeFormat("HH:mm"),
    New AnnotationDateTimeFormat("HH:mm:ss"),
    New AnnotationDateTimeFormat("MMMM yy"),
    New AnnotationDateTimeFormat("MMM-yy")}

  End Class
End Namespace
