' Defines a Grasshopper parameter holding date/time format strings as GH_DateTimeFormat goo.
' Besides text casting and a one-line Rhino string prompt, its context menu offers a multi-select
' list of predefined formats. Choosing items there replaces the persistent data with the selection
' and re-solves. The predefined list is a shared field rebuilt by every constructor. The list box
' hands out those shared instances directly, so the persistent data and the menu list hold the
' same objects.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_DateTimeFormat
    Inherits GH_PersistentParam(Of GH_DateTimeFormat)

    ''' <summary>
    ''' Shared by all instances and replaced with a fresh list each time one is constructed.
    ''' </summary>
    Private Shared formats As New List(Of GH_DateTimeFormat)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{92fb7644-3d25-4ba1-ab06-469bd58add90}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DateTimeFormat_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Date Time Format", "Format", "Contains a collection of date time format strings", "Rhino", "Model"))

      ' Rebuilds the shared format list for every new instance, discarding the previous list's
      ' objects.
      CreateFormats()
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_DateTimeFormat
      ' Only a valid GH_String is converted; other goo and plain .NET strings give Nothing.
      Dim str_value = TryCast(data, Types.GH_String)
      If str_value IsNot Nothing AndAlso str_value.IsValid Then
        Return New GH_DateTimeFormat(str_value)
      End If

      Return Nothing
    End Function

    Protected Overrides Function InstantiateT() As GH_DateTimeFormat
      Return New GH_DateTimeFormat()
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_DateTimeFormat) As GH_GetterResult
      ' Prompting needs an open Rhino document; without one the prompt cancels at once.
      If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

      Dim gs As New Rhino.Input.Custom.GetString
      gs.SetCommandPrompt("Date Time Format")

      Dim rc = gs.Get()

      If rc <> Rhino.Input.GetResult.String Then Return GH_GetterResult.cancel
      ' A result that is not a typed string cancels, and so does an empty or whitespace-only
      ' answer, so a blank format is never stored.
      If String.IsNullOrWhiteSpace(gs.StringResult) Then Return GH_GetterResult.cancel

      ' Writes into the passed goo rather than replacing it, so the caller must supply a
      ' non-Nothing value, as Menu_PromptSingular does.
      value.Value = gs.StringResult
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Menu handler for a single format: it prompts, and on success records an undo event, clears
    ''' the persistent data and stores the new value. Cleanup runs in Finally, so the prompt state
    ''' is restored and the solution expires even when the prompt throws or is cancelled.
    ''' </summary>
    Private Sub Menu_PromptSingular(sender As Object, e As EventArgs)
      Try
        PrepareForPrompt()

        Dim data = New GH_DateTimeFormat
        If Prompt_Singular(data) = GH_GetterResult.success Then
          RecordPersistentDataEvent("Change data")
          PersistentData.Clear()
          If data IsNot Nothing Then SetPersistentData(data)
        End If
      Catch ex As Exception
        ' Exceptions are reported through Tracing.Assert instead of propagating out of the menu
        ' event.
        Tracing.Assert(New Guid("{DC8C119F-131E-42C1-8ACB-EDE64C4079AE}"), "Prompt_Singular threw an unhandled exception:" + Environment.NewLine + ex.Message)
      Finally
        ' Pairs with PrepareForPrompt above and must run on every exit path.
        RecoverFromPrompt()

        Dim Doc = OnPingDocument()
        If Doc IsNot Nothing Then Doc.ClearReferenceTable()

        ExpireSolution(True)
      End Try
    End Sub

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DateTimeFormat)) As GH_GetterResult
      ' Plural prompting always cancels; multiple formats are picked from the list box in the menu
      ' instead.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      GH_DocumentObject.Menu_AppendItem(menu, "Set one Date Time Format", AddressOf Me.Menu_PromptSingular, True, False)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' The list box is offered only when nothing is wired into the parameter and a Rhino document
      ' is open.
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        ' Sizes are multiplied by the UI scale, so at a scale of 1.5 the box is 405 by 225 pixels.
        ' MultiExtended lets several formats be picked with Shift and Ctrl.
        Dim listbox As New ListBox() With {
           .BorderStyle = BorderStyle.FixedSingle,
           .Width = CInt(270 * GH_GraphicsUtil.UiScale),
           .Height = CInt(150 * GH_GraphicsUtil.UiScale),
           .SelectionMode = SelectionMode.MultiExtended,
           .Sorted = False
       }
        AddHandler listbox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(menu, listbox)
        ' Filled after the handler is attached; RefreshList detaches it while filling, so loading
        ' the items does not rewrite the data.
        RefreshList(listbox)
      End If

      ' Calls the base implementation directly, because this class's own override is empty.
      MyBase.Menu_AppendManageCollection(menu)
    End Sub

    ''' <summary>
    ''' Entries appear in the list box in this order, since the box is created with Sorted set to
    ''' False.
    ''' </summary>
    Private Shared Sub CreateFormats()
      formats = New List(Of GH_DateTimeFormat)
      formats.Add(New GH_DateTimeFormat("M/d/yyyy"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy HH:mm"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("dddd, MMMM dd, yyyy"))
      formats.Add(New GH_DateTimeFormat("dddd, MMMM dd, yyyy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("dddd, MMMM dd, yyyy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("dddd, MMMM dd, yyyy HH:mm"))
      formats.Add(New GH_DateTimeFormat("dddd, MMMM dd, yyyy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("MMMM d, yyyy"))
      formats.Add(New GH_DateTimeFormat("MMMM d, yyyy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("MMMM d, yyyy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("MMMM d, yyyy HH:mm"))
      formats.Add(New GH_DateTimeFormat("MMMM d, yyyy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("M/d/yy"))
      formats.Add(New GH_DateTimeFormat("M/d/yy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("M/d/yy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("M/d/yy HH:mm"))
      formats.Add(New GH_DateTimeFormat("M/d/yy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("yyyy-MM-dd"))
      formats.Add(New GH_DateTimeFormat("yyyy-MM-dd h:mm tt"))
      formats.Add(New GH_DateTimeFormat("yyyy-MM-dd h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("yyyy-MM-dd HH:mm"))
      formats.Add(New GH_DateTimeFormat("yyyy-MM-dd HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("d-MMM-yy"))
      formats.Add(New GH_DateTimeFormat("d-MMM-yy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("d-MMM-yy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("d-MMM-yy HH:mm"))
      formats.Add(New GH_DateTimeFormat("d-MMM-yy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("M.d.yyyy"))
      formats.Add(New GH_DateTimeFormat("M.d.yyyy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("M.d.yyyy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("M.d.yyyy HH:mm"))
      formats.Add(New GH_DateTimeFormat("M.d.yyyy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("MMM. d, yy"))
      formats.Add(New GH_DateTimeFormat("MMM. d, yy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("MMM. d, yy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("MMM. d, yy HH:mm"))
      formats.Add(New GH_DateTimeFormat("MMM. d, yy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("d MMMM yyyy"))
      formats.Add(New GH_DateTimeFormat("d MMMM yyyy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("d MMMM yyyy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("d MMMM yyyy HH:mm"))
      formats.Add(New GH_DateTimeFormat("d MMMM yyyy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy h:mm tt"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy HH:mm"))
      formats.Add(New GH_DateTimeFormat("M/d/yyyy HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("h:mm tt"))
      formats.Add(New GH_DateTimeFormat("h:mm:ss tt"))
      formats.Add(New GH_DateTimeFormat("HH:mm"))
      formats.Add(New GH_DateTimeFormat("HH:mm:ss"))
      formats.Add(New GH_DateTimeFormat("MMMM yy"))
      formats.Add(New GH_DateTimeFormat("MMM-yy"))
    End Sub

    Private Sub RefreshList(listBox As ListBox)
      ' Detached while the items and selection are rebuilt; otherwise every programmatic selection
      ' change would clear and refill the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged

      ' Captured once, so every entry is given the same timestamp.
      Dim dtNow = DateTime.Now

      listBox.BeginUpdate()

      TryCast(listBox, ListControl).DisplayMember = "Name"
      listBox.Items.Clear()

      For Each fmt In formats
        fmt.CurrentDateTime = dtNow
        listBox.Items.Add(fmt)
      Next

      ' Marks the formats already stored in the persistent data as selected.
      For Each goo In PersistentData.OfType(Of GH_DateTimeFormat)()
        listBox.SelectedItems.Add(goo)
      Next

      listBox.EndUpdate()

      ' Reattached last, so from here on only user clicks update the data.
      AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Replaces the whole persistent data with the current selection, so deselecting everything
    ''' leaves it empty. An undo record is made first; the object-changed event and a solution
    ''' expiry follow the change.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_DateTimeFormat)())

      OnObjectChanged(GH_ObjectEventType.PersistentData)

      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Left empty so that nothing is added through this override; Menu_AppendPromptMore calls the
    ''' base version itself.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'just block the re-add
    End Sub
  End Class
End Namespace
