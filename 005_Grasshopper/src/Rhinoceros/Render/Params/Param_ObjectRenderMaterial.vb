' Holds object render materials in a Grasshopper parameter. Values come from upstream sources,
' from a single-value Rhino command-line prompt, or from a multi-select list box in the context
' menu. Materials that reference document content are registered with the document's guid table,
' loaded once volatile data is collected, and unloaded again when data is cleared. Only parameters
' without sources take part in registration, loading and the menu list, so wired inputs pass their
' data through as is.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Linq

Imports Rhino
Imports Rhino.Commands
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Render
Imports Rhino.DocObjects
Imports Rhino.Collections

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Rhinoceros.Render.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{2846E179-728A-4146-B0CE-A33E7D591873}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{2846E179-728A-4146-B0CE-A33E7D591873}")>
  Public NotInheritable Class Param_ObjectRenderMaterial
    Inherits GH_PersistentParam(Of ObjectRenderMaterial)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{C17F7249-7F62-477D-B66D-FB79EF67EAE0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelMaterial_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Material",
                                            "Object Material",
                                            "Contains a collection of object materials",
                                            "Rhino", "Params"))
    End Sub

    ''' <summary>
    ''' Converts incoming data to ObjectRenderMaterial by delegating to ObjectRenderMaterial.Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ObjectRenderMaterial
      Return ObjectRenderMaterial.Cast(data)
    End Function


    Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)
      ' Only source-less parameters register ids; of these, inputs read persistent data and
      ' outputs read volatile data.
      If SourceCount <> 0 Then Exit Sub
      Dim persistent As Boolean = SourceCount = 0 AndAlso Not (Kind = GH_ParamKind.output)

      Dim sourceStructure As IGH_Structure = If(persistent, PersistentData, VolatileData)
      If sourceStructure.DataCount <= 0 Then Exit Sub

      Dim document = OnPingDocument()?.RhinoDocument
      If document Is Nothing Then Exit Sub

      ' The set removes duplicates, so each content id is added to the table once, however many
      ' items share a material.
      Dim [set] As New HashSet(Of ModelContentId)
      For Each omat As ObjectRenderMaterial In sourceStructure.AllData(True).OfType(Of ObjectRenderMaterial)()
        ' Only materials taken from the object that carry referenced data have a document id worth
        ' registering.
        If omat.Source <> ObjectMaterialSource.MaterialFromObject Then Continue For
        Dim mat = omat.Material
        If mat Is Nothing OrElse Not mat.IsReferencedData Then Continue For
        If persistent Then
          ' Persistent items build the id from the document and their stored ReferenceID; volatile
          ' items use the runtime id already on their attributes.
          [set].Add(New ModelContentId(document, mat.ReferenceID))
        Else
          If mat.Attribs.RuntimeId.HasValue Then
            [set].Add(mat.Attribs.RuntimeId.Value)
          End If
        End If
      Next

      For Each id As ModelContentId In [set]
        ' Ids whose container serial number differs from the current Rhino document are skipped.
        If id.ContainerId <> document.RuntimeSerialNumber Then Continue For
        table.Add(id.ContentId, Me)
      Next
    End Sub

    Protected Overrides Sub OnVolatileDataCollected()
      ' With no collected data there is nothing to load.
      If m_data Is Nothing Then Exit Sub

      ' Loading applies only to data that did not come from upstream sources.
      If SourceCount = 0 Then
        For Each list As List(Of ObjectRenderMaterial) In m_data.Branches
          For j As Integer = 0 To list.Count - 1
            Dim item = list(j)
            If item Is Nothing OrElse item.Source <> ObjectMaterialSource.MaterialFromObject Then Continue For
            Try
              Dim m As IGH_ReferencedData = item.Material
              If m Is Nothing OrElse Not m.IsReferencedData Then Continue For
              ' Outputs keep items that are already loaded; inputs always call LoadReferencedData.
              If Kind = GH_ParamKind.output Then
                If m.IsReferencedDataLoaded Then Continue For
              End If
              ' A successful load keeps the item; a failed load or an exception falls through and
              ' the slot is set to Nothing.
              If m.LoadReferencedData() Then Continue For
              AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"A referenced {item.TypeName} could not be found.")
            Catch ex As Exception
              AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message)
            End Try

            'One way or the other, we'll need to wipe the input data.
            list(j) = Nothing
          Next
        Next
      End If

      MyBase.OnVolatileDataCollected()
    End Sub


    Public Overrides Sub ClearData()
      ' After the base clear, loaded data is released from every persistent material, and
      ' OnVolatileDataCollected loads it again on the next solution.
      MyBase.ClearData()
      If PersistentDataCount = 0 Then Exit Sub

      For Each omat As ObjectRenderMaterial In PersistentData.AllData(True)
        Dim mat = omat.Material
        If mat Is Nothing Then Continue For

        mat.UnloadReferencedData()
      Next
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As ObjectRenderMaterial) As GH_GetterResult
      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return GH_GetterResult.cancel

      ' Loops until a Return or Exit Do, so a name that is not found prompts again rather than
      ' cancelling.
      Do Until False
        ' A new GetString is built on every pass, so its three options are added fresh each time.
        Dim go As New GetString()
        go.SetCommandPrompt($"{TypeName} Name")
        Dim optByLayer = go.AddOption("ByLayer")
        Dim optByParent = go.AddOption("ByParent")
        Dim optDefault = go.AddOption("Default")
        ' Choosing an option returns ByLayer, ByParent or Default; a typed string is looked up by
        ' name; any other result, such as a cancel, leaves the loop and returns cancel.
        Select Case go.Get()
          Case GetResult.Option
            Select Case go.OptionIndex
              Case optByLayer
                value = ObjectRenderMaterial.Value.ByLayer
                Return GH_GetterResult.success
              Case optByParent
                value = ObjectRenderMaterial.Value.ByParent
                Return GH_GetterResult.success
              Case optDefault
                value = ObjectRenderMaterial.Value.Default
                Return GH_GetterResult.success
            End Select

          Case GetResult.String
            Dim mat = ModelRenderContent.FindByName(Of RenderMaterial)(doc.RenderMaterials, go.StringResult())
            If mat IsNot Nothing Then
              ' Only the Id of the material that was found is stored, wrapped in a
              ' ModelRenderMaterial.
              value = New ObjectRenderMaterial(New ModelRenderMaterial(mat.Id))
              Return GH_GetterResult.success
            End If

            RhinoApp.WriteLine($"{TypeName} '{go.StringResult()}' is not present on active Rhino document.")

          Case Else
            Exit Do
        End Select
      Loop

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Entering several values at once is not supported, so the prompt always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectRenderMaterial)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function


    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only when the parameter has no sources and a Rhino document is active.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim item As New ToolStripMenuItem($"Set {"Materials"}")
      Dim listBox As New ListBox With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(150 * GH_GraphicsUtil.UiScale),
        .Height = CInt(150 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = False
      }
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, listBox, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)

      Return item
    End Function

    ''' <summary>
    ''' Rebuilds the list from the active document and restores the persistent selection.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      Dim rhdoc = Instances.ActiveRhinoDoc
      If rhdoc Is Nothing Then Exit Sub

      ' The handler is detached while items are replaced and selected, so these changes do not
      ' rewrite persistent data through ListBox_SelectedIndexChanged.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.Items.Clear()
      ' The three special values always come first, followed by the document materials ordered by
      ' name, with a null name sorting as an empty string.
      listBox.Items.Add(CType(ObjectRenderMaterial.Value.ByLayer, ObjectRenderMaterial))
      listBox.Items.Add(CType(ObjectRenderMaterial.Value.ByParent, ObjectRenderMaterial))
      listBox.Items.Add(CType(ObjectRenderMaterial.Value.Default, ObjectRenderMaterial))
      For Each rhmat In rhdoc.RenderMaterials.OrderBy(Function(x) If(x.Name, String.Empty))
        ' Materials hidden by auto-delete and reference materials are left out of the list.
        If rhmat.IsHiddenByAutoDelete OrElse rhmat.IsReference() Then Continue For

        Dim mat As New ModelRenderMaterial(rhmat.Id)
        mat.PullReference(rhdoc)

        listBox.Items.Add(New ObjectRenderMaterial(mat))
      Next

      ' Each persistent item is selected by matching it against the list items, which are new
      ' instances, so this depends on ObjectRenderMaterial equality.
      For Each material In PersistentData.OfType(Of ObjectRenderMaterial)
        listBox.SelectedItems.Add(material)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Exit Sub

      ' The undo record is made before the persistent data is replaced by the whole current
      ' selection.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ObjectRenderMaterial))

      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' The document's reference table is cleared, so RegisterRemoteIDs builds it again from the
      ' new data, and then the solution is expired.
      OnPingDocument()?.ClearReferenceTable()
      ExpireSolution(True)
    End Sub


    ''' <summary>
    ''' These empty overrides remove the default prompt and manage-collection items from the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class
End Namespace
