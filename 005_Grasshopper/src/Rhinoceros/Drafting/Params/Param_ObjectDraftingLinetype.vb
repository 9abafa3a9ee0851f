' Defines two hidden persistent parameters, one for object linetypes and one for object print
' widths. Both are filled either by a single-value command-line prompt or by a multi-select list
' in a "Set ..." submenu, offered when the parameter is unwired and a Rhino document is active.
' The linetype parameter also tracks linetypes that refer to document content: RegisterRemoteIDs
' records their ids in a GUID table, OnVolatileDataCollected loads the referenced data and drops
' entries that can't be loaded, and ClearData unloads it again. Both lists rebuild their items
' each time the submenu is built and write any selection change straight back into PersistentData,
' recording undo first and expiring the solution after.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Imports Rhino.Geometry
Imports Rhino.Commands
Imports Rhino.DocObjects.Tables
Imports Rhino.Render
Imports Rhino.Display
Imports Rhino.Input
Imports System.Linq
Imports Grasshopper.Kernel.Parameters.Primitive
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Input
Imports Grasshopper.Rhinoceros.Drafting

Namespace Grasshopper.Rhinoceros.Drafting.Params

  ''' <summary>
  ''' Represents a collection of object linetypes.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{40abbc84-7bc1-4b05-bb32-10976d2e7157}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{41995f16-087e-425a-97c4-ec4fa0f78e1c}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{41995f16-087e-425a-97c4-ec4fa0f78e1c}")>
  Public NotInheritable Class Param_ObjectDraftingLinetype
    Inherits GH_PersistentParam(Of ObjectDraftingLinetype)

#Region "Component General"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{8FF0C4B8-0798-49C0-8F2E-E726EDFE1B48}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingLinetype_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Linetype", "Linetype", "Contains a collection of object linetypes", "Rhino", "Params"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As ObjectDraftingLinetype
      Return ObjectDraftingLinetype.Cast(data)
    End Function
#End Region

#Region "RemoteID"
    ''' <summary>
    ''' Adds one table entry for each distinct document content id referenced by object-sourced
    ''' linetypes, each mapped to this parameter. Wired parameters register nothing.
    ''' </summary>
    Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)
      If SourceCount > 0 Then Return

      ' SourceCount is already zero here, so this is true for every non-output parameter.
      ' Non-output parameters register the stored reference ids of their persistent data, while
      ' outputs register the runtime ids of their volatile data.
      Dim requireReferenceId As Boolean = (SourceCount = 0 AndAlso Me.Kind <> GH_ParamKind.output)
      Dim data_structure As Kernel.Data.IGH_Structure = If(requireReferenceId, Me.PersistentData, Me.VolatileData)
      ' With no data, or no Rhino document behind the Grasshopper document, there is nothing to
      ' register.
      If data_structure.DataCount <= 0 Then Return

      Dim rhDoc As Rhino.RhinoDoc = OnPingDocument()?.RhinoDocument : If rhDoc Is Nothing Then Return

      ' The HashSet drops duplicates, so two items pointing at the same linetype add a single
      ' entry.
      Dim modelContentIds As New HashSet(Of ModelContentId)()
      For Each o As ObjectDraftingLinetype In data_structure.AllData(True).OfType(Of ObjectDraftingLinetype)()
        ' Only linetypes set on the object itself are considered. ByLayer and ByParent entries,
        ' null linetypes and linetypes that aren't referenced data are skipped.
        If o.Source = ObjectLinetypeSource.LinetypeFromObject Then
          Dim contentLinetype As ModelLinetype = o.Linetype
          If contentLinetype IsNot Nothing Then
            If contentLinetype.IsReferencedData() Then
              If requireReferenceId Then
                modelContentIds.Add(New ModelContentId(rhDoc, contentLinetype.ReferenceID))
              Else
                Dim runtime_serial_number As ModelContentId? = contentLinetype.Attribs.RuntimeId
                ' A runtime id may be absent, in which case the item adds nothing.
                If runtime_serial_number.HasValue Then modelContentIds.Add(runtime_serial_number.Value)
              End If
            End If
          End If
        End If
      Next

      For Each id As ModelContentId In modelContentIds
        ' Ids whose container is not this Rhino document, compared by runtime serial number, are
        ' left out of the table.
        If id.ContainerId = rhDoc.RuntimeSerialNumber Then table.Add(id.ContentId, Me)
      Next
    End Sub
#End Region

    ''' <summary>
    ''' For an unwired parameter, loads the referenced linetype data of each object-sourced item
    ''' before the base runs. An item whose data can't be loaded is replaced by Nothing in its
    ''' branch with a warning. An exception does the same but adds an error message, so one bad
    ''' reference doesn't stop the rest. Wired parameters skip this step entirely.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      If m_data Is Nothing Then Return
      If Me.SourceCount = 0 Then
        For Each branch As List(Of ObjectDraftingLinetype) In m_data.Branches
          For index As Integer = 0 To branch.Count - 1
            Dim item As ObjectDraftingLinetype = branch(index)
            If item Is Nothing Then Continue For
            If item.Source <> ObjectLinetypeSource.LinetypeFromObject Then Continue For
            Try
              Dim reference As IGH_ReferencedData = item.Linetype
              If reference Is Nothing Then Continue For
              If Not reference.IsReferencedData Then Continue For
              ' Outputs skip data that is already loaded, while inputs load on every collection.
              If Me.Kind = GH_ParamKind.output AndAlso reference.IsReferencedDataLoaded Then Continue For
              If Not reference.LoadReferencedData() Then
                Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {item.TypeName} could not be found.")
                ' Setting the slot to Nothing keeps the branch length and indices, so the other
                ' items stay in place.
                branch(index) = Nothing
              End If
            Catch ex As Exception
              Me.AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], ex.Message)
              branch(index) = Nothing
            End Try
          Next
        Next 'foreach branch
      End If
      ' Called last so the base sees the loaded or nulled items.
      MyBase.OnVolatileDataCollected()
    End Sub

    ''' <summary>
    ''' After the base clears, the referenced linetype data of each persistent item is unloaded,
    ''' undoing the loading done in OnVolatileDataCollected.
    ''' </summary>
    Public Overrides Sub ClearData()
      MyBase.ClearData()
      If Me.PersistentDataCount = 0 Then Return

      For Each item As ObjectDraftingLinetype In Me.PersistentData.AllData(True)
        Dim info As ModelLinetype = item.Linetype
        If info Is Nothing Then Continue For
        info.UnloadReferencedData()
      Next
    End Sub

#Region "Properties"


    ''' <summary>
    ''' Prompts for a linetype name, defaulting to the document's current linetype. The Continuous,
    ''' ByLayer and ByParent options return the shared values. A name equal to the document's
    ''' continuous linetype name also returns Continuous without a table lookup. Any other name that
    ''' is found returns that linetype via ModelLinetype.FromIndex. Unknown names and unmatched
    ''' option indices prompt again.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingLinetype) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      Do
        Dim gs As New GetString
        gs.SetDefaultString(doc.Linetypes.CurrentLinetype.Name)
        gs.SetCommandPrompt($"{TypeName} Name")
        gs.AcceptNothing(True)

        Dim continuous_index As Integer = gs.AddOption("Continuous")
        Dim by_layer_index As Integer = gs.AddOption("ByLayer")
        Dim by_parent_index As Integer = gs.AddOption("ByParent")
        Dim rc As GetResult = gs.[Get]()

        Select Case rc

          Case GetResult.Option
            Dim i As Integer = gs.OptionIndex()
            If i = continuous_index Then
              value = ObjectDraftingLinetype.Continuous
              Return GH_GetterResult.success
            ElseIf i = by_layer_index Then
              value = ObjectDraftingLinetype.ByLayer
              Return GH_GetterResult.success
            ElseIf i = by_parent_index Then
              value = ObjectDraftingLinetype.ByParent
              Return GH_GetterResult.success
            End If
            Continue Do

          Case GetResult.[String]
            If (doc.Linetypes.ContinuousLinetypeName = gs.StringResult()) Then
              value = ObjectDraftingLinetype.Continuous
              Return GH_GetterResult.success
            End If

            Dim linetype_index As Integer = doc.Linetypes.Find(gs.StringResult())
            If linetype_index >= 0 Then
              value = New ObjectDraftingLinetype(ModelLinetype.FromIndex(doc, linetype_index))
              Return GH_GetterResult.success
            End If

            RhinoApp.WriteLine($"{TypeName} '{gs.StringResult()}' is not present on active Rhino document.")
            Continue Do

        End Select
        ' Reached only for results other than Option and String, such as GetResult.Nothing or
        ' Cancel, because both of those cases either return or continue the loop.
        Return GH_GetterResult.cancel
      Loop
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingLinetype)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "UI Methods"
    ''' <summary>
    ''' Builds a "Set Linetypes" submenu holding the list, but only for an unwired parameter with an
    ''' active Rhino document; otherwise it returns Nothing. The list is 150 pixels square times the
    ''' UI scale, so 300 by 300 at a scale of 2.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim can_edit As Boolean = (SourceCount = 0)
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc()
      If can_edit AndAlso doc IsNot Nothing Then
        Dim subMenu As ToolStripMenuItem = New ToolStripMenuItem($"Set {"Linetypes"}")
        Dim listControl As Control = New ListBox() With {
              .DisplayMember = "DisplayName",
              .BorderStyle = BorderStyle.FixedSingle,
              .Width = CInt(150 * GH_GraphicsUtil.UiScale),
              .Height = CInt(150 * GH_GraphicsUtil.UiScale),
              .SelectionMode = SelectionMode.MultiExtended,
              .Sorted = False
            }
        AddHandler (CType(listControl, ListBox)).SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(subMenu.DropDown, listControl, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        ' The handler is attached before RefreshList, which detaches and re-attaches it around
        ' filling so the initial selection doesn't rewrite PersistentData.
        RefreshList(CType(listControl, ListBox))
        Return subMenu
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Fills the list with Continuous, ByLayer and ByParent, then the document's linetypes sorted
    ''' by name, skipping deleted ones and ones that are references. Each linetype entry is rebuilt
    ''' from its Id and pulled from the document. The stored values are then selected. Nothing
    ''' happens without an active Rhino document.
    ''' </summary>
    Private Sub RefreshList(listControl As ListBox)
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc()
      If doc Is Nothing Then Return

      RemoveHandler listControl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listControl.BeginUpdate()
      listControl.Items.Clear()

      listControl.Items.Add(ObjectDraftingLinetype.Continuous)
      listControl.Items.Add(ObjectDraftingLinetype.ByLayer)
      listControl.Items.Add(ObjectDraftingLinetype.ByParent)

      For Each docLinetype As Linetype In doc.Linetypes.OrderBy(Function(x) x.Name)
        If docLinetype.IsDeleted Then Continue For
        If docLinetype.IsReference Then Continue For
        Dim item As ModelLinetype = New ModelLinetype(docLinetype.Id)
        item.PullReference(doc)
        listControl.Items.Add(New ObjectDraftingLinetype(item))
      Next

      For Each o As ObjectDraftingLinetype In Me.PersistentData.OfType(Of ObjectDraftingLinetype)()
        listControl.SelectedItems.Add(o)
      Next

      listControl.EndUpdate()
      AddHandler listControl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Replaces PersistentData with the whole current selection, recording undo first. The
    ''' Grasshopper document's reference table is also cleared before the solution expires, a step
    ''' the print-width list below does not take.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listControl As ListBox = TryCast(sender, ListBox)
      If listControl IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listControl.SelectedItems.OfType(Of ObjectDraftingLinetype)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        Dim doc As GH_Document = OnPingDocument()
        doc?.ClearReferenceTable()
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' These two overrides append nothing.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' An unwired parameter gets the document menu items from Param_ModelLinetype; a wired one gets
    ''' none from this override.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      If SourceCount > 0 Then Return
      Param_ModelLinetype.AppendDocumentMenuItems(menu)
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Represents a collection of object print widths.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{52a53903-46bf-42c2-818f-c23344fc53c5}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{52a53903-46bf-42c2-818f-c23344fc53c5}")>
  Public NotInheritable Class Param_ObjectDraftingLineWidth
    Inherits GH_PersistentParam(Of ObjectDraftingLineWidth)

#Region "Component General"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{22149BE8-8A95-4018-AF41-050D03D5709B}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DraftingLineweight_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Print Width", "Print Width", "Contains a collection of object print widths", "Rhino", "Params"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As ObjectDraftingLineWidth
      Return ObjectDraftingLineWidth.Cast(data)
    End Function
#End Region

#Region "Properties"


    ''' <summary>
    ''' Prompts for a print width, with ByLayer, ByParent, Default, Hairline and NoPrint as options
    ''' mapping to the shared ObjectDraftingLineWidth.Value entries. A number of 0 or more becomes a
    ''' new width; for example, 0.35 gives New ObjectDraftingLineWidth(0.35). A negative number such
    ''' as -1 prints a message and prompts again, as does an unmatched option index.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingLineWidth) As GH_GetterResult
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel
      Do
        Dim gn As New GetNumber
        gn.SetCommandPrompt($"{TypeName}")

        Dim ByLayerIndex As Integer = gn.AddOption("ByLayer")
        Dim ByParentIndex As Integer = gn.AddOption("ByParent")
        Dim DefaultIndex As Integer = gn.AddOption("Default")
        Dim HairlineIndex As Integer = gn.AddOption("Hairline")
        Dim NoPrintIndex As Integer = gn.AddOption("NoPrint")
        Dim rc As GetResult = gn.[Get]()

        Select Case rc

          Case GetResult.Option
            Dim i As Integer = gn.OptionIndex()
            If i = ByLayerIndex Then
              value = ObjectDraftingLineWidth.Value.ByLayer
              Return GH_GetterResult.success
            ElseIf i = ByParentIndex Then
              value = ObjectDraftingLineWidth.Value.ByParent
              Return GH_GetterResult.success
            ElseIf i = DefaultIndex Then
              value = ObjectDraftingLineWidth.Value.[Default]
              Return GH_GetterResult.success
            ElseIf i = HairlineIndex Then
              value = ObjectDraftingLineWidth.Value.Hairline
              Return GH_GetterResult.success
            ElseIf i = NoPrintIndex Then
              value = ObjectDraftingLineWidth.Value.NoPrint
              Return GH_GetterResult.success
            End If
            Continue Do

          Case GetResult.Number
            Dim v As Double = gn.Number()
            If v < 0 Then
              RhinoApp.WriteLine($"{TypeName} '{gn.Number()}' is not valid on active Rhino document.")
              Continue Do
            End If

            value = New ObjectDraftingLineWidth(v)
            Return GH_GetterResult.success

        End Select
        ' Reached only for results other than Option and Number, which cancel.
        Return GH_GetterResult.cancel
      Loop
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingLineWidth)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "UI Methods"
    ''' <summary>
    ''' Same gating and sizing as the linetype submenu, titled "Set Print Widths"; it returns
    ''' Nothing when the parameter is wired or no Rhino document is active.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Dim can_edit As Boolean = (SourceCount = 0)
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc()
      If can_edit AndAlso doc IsNot Nothing Then
        Dim subMenu As ToolStripMenuItem = New ToolStripMenuItem($"Set {"Print Widths"}")
        Dim listControl As Control = New ListBox() With {
              .DisplayMember = "DisplayName",
              .BorderStyle = BorderStyle.FixedSingle,
              .Width = CInt(150 * GH_GraphicsUtil.UiScale),
              .Height = CInt(150 * GH_GraphicsUtil.UiScale),
              .SelectionMode = SelectionMode.MultiExtended,
              .Sorted = False
            }
        AddHandler (CType(listControl, ListBox)).SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        GH_DocumentObject.Menu_AppendCustomItem(subMenu.DropDown, listControl, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        RefreshList(CType(listControl, ListBox))
        Return subMenu
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Fills 19 entries in fixed order: ByLayer, ByParent, Default, Hairline, fourteen widths from
    ''' 0.13 to 2.0, and NoPrint last. It then selects the stored values. The handler is detached
    ''' meanwhile so the filling doesn't rewrite PersistentData.
    ''' </summary>
    Private Sub RefreshList(listControl As ListBox)
      RemoveHandler listControl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listControl.BeginUpdate()
      listControl.Items.Clear()
      listControl.Items.Add(ObjectDraftingLineWidth.Value.ByLayer)
      listControl.Items.Add(ObjectDraftingLineWidth.Value.ByParent)
      listControl.Items.Add(ObjectDraftingLineWidth.Value.Default)
      listControl.Items.Add(ObjectDraftingLineWidth.Value.Hairline)
      listControl.Items.Add(New ObjectDraftingLineWidth(0.13))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.18))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.25))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.3))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.35))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.5))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.6))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.7))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.8))
      listControl.Items.Add(New ObjectDraftingLineWidth(0.9))
      listControl.Items.Add(New ObjectDraftingLineWidth(1.0))
      listControl.Items.Add(New ObjectDraftingLineWidth(1.2))
      listControl.Items.Add(New ObjectDraftingLineWidth(1.4))
      listControl.Items.Add(New ObjectDraftingLineWidth(2.0))
      listControl.Items.Add(ObjectDraftingLineWidth.Value.NoPrint)

      For Each o As ObjectDraftingLineWidth In Me.PersistentData.OfType(Of ObjectDraftingLineWidth)()
        listControl.SelectedItems.Add(o)
      Next

      listControl.EndUpdate()
      AddHandler listControl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Replaces PersistentData with the whole current selection after recording undo, then raises
    ''' the change and expires the solution.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listControl As ListBox = TryCast(sender, ListBox)
      If listControl IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(listControl.SelectedItems.OfType(Of ObjectDraftingLineWidth)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)
        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' These three overrides append nothing.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub
#End Region

  End Class

End Namespace
