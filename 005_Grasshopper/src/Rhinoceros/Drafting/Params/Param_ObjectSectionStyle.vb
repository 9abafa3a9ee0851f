' Grasshopper persistent parameter for object section style values, hidden from the toolbar.
' Incoming data is converted through ObjectSectionStyle.Cast. When the parameter is unwired, the
' ids of referenced Rhino section styles in its data are registered in the supplied guid table.
' Those references are resolved after volatile data is collected and unloaded again when data is
' cleared. Values can be set at the command line, which offers four source options, or through a
' multi-select list that shows those options followed by the document's section styles. Changing
' the list selection replaces the persistent data and expires the solution.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' A section style parameter can accept a section style reference.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9c4d1a75-66d1-412b-b230-e5cfd84d1f6e}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{9c4d1a75-66d1-412b-b230-e5cfd84d1f6e}")>
  Public NotInheritable Class Param_ObjectSectionStyle
    Inherits GH_PersistentParam(Of ObjectSectionStyle)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{bab6de94-c2a6-4bf2-9e20-060578f4a1b1}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ObjectSectionStyle_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Section Style", "Section Style", "Contains a collection of object section styles", "Rhino", "Params"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ObjectSectionStyle
      Return ObjectSectionStyle.Cast(data)
    End Function

    Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)
      If SourceCount <> 0 Then Return
      ' After the early return above, SourceCount is always 0 here, so this depends only on Kind.
      ' Inputs read their persistent data; outputs read their volatile data.
      Dim persistent As Boolean = SourceCount = 0 AndAlso Kind <> GH_ParamKind.output
      Dim data As IGH_Structure = If(persistent, PersistentData, VolatileData)
      If data.DataCount = 0 Then Return
      Dim runtimeDoc As RhinoDoc = OnPingDocument()?.RhinoDocument
      If runtimeDoc Is Nothing Then Return
      ' A set keeps each content id once even when several values point at the same style.
      Dim runtimeIds As New HashSet(Of ModelContentId)()
      For Each value As ObjectSectionStyle In data.AllData(True).OfType(Of ObjectSectionStyle)()
        ' Only values that take their style from the object carry a section style reference worth
        ' registering.
        If value.Source <> ObjectSectionAttributesSource.FromObject Then Continue For
        Dim style As ModelSectionStyle = value.SectionStyle
        If style Is Nothing OrElse Not style.IsReferencedData Then
          Continue For
        ElseIf persistent Then
          ' Persistent values store an id valid in the active document, so it is paired with that
          ' document. Volatile values use the runtime id recorded on their attributes, which may
          ' be absent.
          runtimeIds.Add(New ModelContentId(runtimeDoc, style.ReferenceID))
        Else
          Dim modelId As ModelContentId? = style.Attribs.RuntimeId
          If modelId.HasValue Then runtimeIds.Add(modelId.Value)
        End If
      Next
      For Each modelId As ModelContentId In runtimeIds
        ' Ids belonging to another document are skipped; only those whose container matches this
        ' document's serial number are registered.
        If modelId.ContainerId <> runtimeDoc.RuntimeSerialNumber Then Continue For
        table.Add(modelId.ContentId, Me)
      Next
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      If m_data Is Nothing Then Return
      'Only input parameters should replace volatile references
      If SourceCount = 0 Then
        For Each list As List(Of ObjectSectionStyle) In m_data.Branches
          For i As Integer = 0 To list.Count - 1
            Dim value As ObjectSectionStyle = list(i)
            If value Is Nothing OrElse value.Source <> ObjectSectionAttributesSource.FromObject Then Continue For
            Try
              Dim reference As IGH_ReferencedData = value.SectionStyle
              ' Outputs skip references that are already loaded. Unreferenced or missing styles
              ' are left alone.
              If reference Is Nothing OrElse
                Not reference.IsReferencedData OrElse
                (Kind = GH_ParamKind.output AndAlso reference.IsReferencedDataLoaded) Then Continue For
              ' A reference that cannot be loaded becomes a null item with a warning. Any
              ' exception does the same with an error, so downstream never receives an unresolved
              ' reference.
              If Not reference.LoadReferencedData() Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {value.TypeName} could not be found.")
                list(i) = Nothing
              End If
            Catch ex As Exception
              AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], ex.Message)
              list(i) = Nothing
            End Try
          Next
        Next
      End If
      ' Runs after the references are resolved, so base processing sees the loaded or nulled
      ' items.
      MyBase.OnVolatileDataCollected()
    End Sub

    Public Overrides Sub ClearData()
      MyBase.ClearData()
      ' Unloading each persistent reference after the base clear forces the next collection to
      ' load it again from the document.
      If PersistentDataCount = 0 Then Return
      For Each value As ObjectSectionStyle In PersistentData.AllData(True)
        Dim reference As ModelSectionStyle = value.SectionStyle
        If reference Is Nothing Then Continue For
        reference.UnloadReferencedData()
      Next
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As ObjectSectionStyle) As GH_GetterResult
      ' Without an active Rhino document there is nothing to pick from, so the prompt cancels.
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc : If doc Is Nothing Then Return GH_GetterResult.cancel
      Do
        Dim gs As New GetString() : gs.SetDefaultString(doc.Linetypes.CurrentLinetype.Name) : gs.SetCommandPrompt($"{TypeName} Name") : gs.AcceptNothing(True)
        Dim go_none As Integer = gs.AddOption("None")
        Dim go_objectLayer As Integer = gs.AddOption("ByLayer")
        Dim go_objectParent As Integer = gs.AddOption("ByParent")
        Dim go_objectCP As Integer = gs.AddOption("ByClippingPlane")
        ' Only the four options return success. Typing a name shows the prompt again, and any
        ' other result, including pressing Enter on the accepted empty input, leaves the loop and
        ' cancels.
        Select Case gs.Get()
          Case GetResult.Option
            Select Case gs.OptionIndex
              Case go_none
                value = ObjectSectionStyle.ByObject
                Return GH_GetterResult.success
              Case go_objectLayer
                value = ObjectSectionStyle.ByLayer
                Return GH_GetterResult.success
              Case go_objectParent
                value = ObjectSectionStyle.ByParent
                Return GH_GetterResult.success
              Case go_objectCP
                value = ObjectSectionStyle.BySectioner
                Return GH_GetterResult.success
            End Select
          Case GetResult.String
            Continue Do
          Case Else : Exit Do
        End Select
      Loop
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectSectionStyle)) As GH_GetterResult
      ' Multiple values cannot be prompted for, so this always cancels.
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list menu appears only for an unwired parameter while a Rhino document is active,
      ' because the list reads that document's section styles.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing
      Dim menuSingle As New ToolStripMenuItem("Set Section Styles")
      ' Items show their DisplayName property, and the box size follows the UI scale, for example
      ' 225 × 150 at a scale of 1.
      Dim listBox As New ListBox() With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(225 * GH_GraphicsUtil.UiScale),
        .Height = CInt(150 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      GH_DocumentObject.Menu_AppendCustomItem(menuSingle.DropDown, listBox, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)
      Return menuSingle
    End Function
    Private Sub RefreshList(listBox As ListBox)
      Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return
      ' The handler is detached while the list is rebuilt. Otherwise the preselection below would
      ' fire ListBox_SelectedIndexChanged and overwrite the persistent data; it is reattached at
      ' the end.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      listBox.Items.Add(ObjectSectionStyle.ByObject)
      listBox.Items.Add(ObjectSectionStyle.ByLayer)
      listBox.Items.Add(ObjectSectionStyle.ByParent)
      listBox.Items.Add(ObjectSectionStyle.BySectioner)
      Dim styles As SectionStyleTable = doc.SectionStyles
      ' Styles are ordered by name, with a null name sorted as empty. Deleted styles and styles
      ' flagged IsReference are left out.
      For Each style As SectionStyle In styles.OrderBy(Function(x) If(x.Name, String.Empty))
        If Not style.IsDeleted AndAlso Not style.IsReference Then
          Dim reference As New ModelSectionStyle(style.Id)
          reference.PullReference(doc)
          listBox.Items.Add(New ObjectSectionStyle(CType(reference, ObjectSectionStyle.Value)))
        End If
      Next
      ' ListBox finds each selected item through Equals, so existing values are preselected only
      ' when they match a listed entry.
      For Each goo As ObjectSectionStyle In PersistentData.OfType(Of ObjectSectionStyle)()
        listBox.SelectedItems.Add(goo)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
    End Sub
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox) : If listBox Is Nothing Then Return
      ' The undo record is taken before the data changes so the previous selection can be
      ' restored.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ObjectSectionStyle))
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' Clearing the reference table lets the new values register their style ids again.
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Empty overrides drop the default prompt menu items; values come from the list menu instead.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown) : End Sub
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown) : End Sub
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      ' The collection-management menu is replaced by the document items shared with
      ' Param_ModelSectionStyle.
      Param_ModelSectionStyle.AppendDocumentMenuItems(menu)
    End Sub

  End Class

End Namespace
