' Defines a hidden parameter that refers to dimension styles in the active Rhino document by their
' id. A single style is set by typing its name. Several styles are set by selecting entries in a
' multi-select list box added to the parameter's menu. Each change in that list replaces the
' persistent data, records an undo step and expires the solution. RefreshList fills the box from
' the document's style table and detaches its change handler while it does so, so populating and
' reselecting never write back into the persistent data.
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_ModelDimensionStyle : Inherits GH_ModelContentParam(Of GH_ModelDimensionStyle)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{5CA0914D-B372-4A5E-AEF3-137BD34ABB6F}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DimensionSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Annotation Style", "Style", "Contains a collection of model annotation styles", "Rhino", "Annotations"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelDimensionStyle
      Return TryCast(data, GH_ModelDimensionStyle.Attributes)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelDimensionStyle) As GH_GetterResult
      Dim rc As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetString()
      Dim current_style = Instances.ActiveRhinoDoc.DimStyles.Current
      ' The current document style's name is offered as the default answer when there is one.
      If current_style IsNot Nothing Then go.SetDefaultString(current_style.Name)
      go.SetCommandPrompt($"{TypeName} Name")
      go.AcceptNothing(True)
      Dim gr = go.Get()

      ' Only a String result goes on to the lookup; any other result from the prompt returns
      ' cancel.
      If gr = Rhino.Input.GetResult.String Then
        Dim dim_name = go.StringResult()
        Dim object_table = Instances.ActiveRhinoDoc.DimStyles.FindName(dim_name)
        ' A name with no matching style in the table cancels, and value is left unchanged.
        If object_table Is Nothing Then Return GH_GetterResult.cancel
        ' Only the style's id is stored, not its name or settings.
        value = New GH_ModelDimensionStyle(object_table.Id)
        rc = GH_GetterResult.success

      Else
        rc = GH_GetterResult.cancel
      End If

      Return rc
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelDimensionStyle)) As GH_GetterResult
      ' Always cancels; several styles are chosen only through the list box built in
      ' Menu_AppendPromptMore.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      ' The single prompt reads Instances.ActiveRhinoDoc, so the menu item is left out when no
      ' document is open.
      If Instances.ActiveRhinoDoc Is Nothing Then Return
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' The list box is offered only while the parameter has no sources and a document is open.
      If SourceCount <> 0 Then Return

      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return

      Dim listBox As New ListBox With {
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(250.0F * GH_GraphicsUtil.UiScale),
        .Height = CInt(100.0F * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = True
      }
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu, listBox)

      RefreshList(listBox)
    End Sub

    Private Sub RefreshList(listBox As ListBox)
      ' Detaching the handler first stops Clear and the reselection below from firing
      ' ListBox_SelectedIndexChanged, which would wipe and rewrite the persistent data.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      CType(listBox, ListControl).DisplayMember = "Name"
      listBox.Items.Clear()

      Dim doc = Instances.ActiveRhinoDoc
      For Each object_table In doc.DimStyles
        ' Deleted and reference styles are left out of the choices.
        If object_table.IsDeleted OrElse object_table.IsReference Then Continue For
        Dim content = New GH_ModelDimensionStyle(object_table.Id)
        ' Each entry pulls its content from the document before it is listed, and the box shows
        ' its Name property.
        content.PullContent(doc)
        listBox.Items.Add(content)
      Next

      ' The listed items are new instances, so reselecting existing persistent values depends on
      ' how GH_ModelDimensionStyle compares for equality.
      For Each value In Me.PersistentData.OfType(Of GH_ModelDimensionStyle)()
        listBox.SelectedItems.Add(value)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      ' The undo record is taken before the data is cleared, so undo restores the previous
      ' selection.
      RecordPersistentDataEvent($"Set: {NickName}")
      PersistentData.Clear()
      ' Persistent data becomes exactly the current selection; an empty selection leaves it empty.
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelDimensionStyle))
      ' The change event is raised first, then ExpireSolution(True) recomputes with the new
      ' styles.
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Left empty so the base class's collection management items are not added to this menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class
End Namespace
