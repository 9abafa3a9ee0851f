' Grasshopper parameter that refers to annotation (dimension) styles in the active Rhino document.
' Values come from a command-line name prompt or, when nothing is wired in, from a multi-select
' list of the document's own styles. That list's selection becomes the persistent data and
' triggers a recompute. The manage-collection menu opens Rhino's annotation style page instead of
' editing values locally.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Annotations.Params
<ParameterAutocomplete(GH_ParameterSide.Input, "{62f8596e-ad64-4012-91d4-9fde13b96442}")>
<ParameterAutocomplete(GH_ParameterSide.Output, "{62f8596e-ad64-4012-91d4-9fde13b96442}")>
Public NotInheritable Class Param_ModelAnnotationStyle
  Inherits ModelContentParam(Of ModelAnnotationStyle)

#Region "Class properties"

  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      Return New Guid("{5CA0914D-B372-4A5E-AEF3-137BD34ABB6F}")
    End Get
  End Property

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      ' Secondary tier, flagged to appear in a dropdown.
      Return GH_Exposure.secondary Or GH_Exposure.dropdown
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_ModelAnnotationStyle_24x24
    End Get
  End Property

#End Region

  Public Sub New()
    MyBase.New(New GH_InstanceDescription("Model Annotation Style", "Style", "Contains a collection of model annotation styles", "Params", "Rhino"))
  End Sub

  Protected Overrides Function PreferredCast(data As Object) As ModelAnnotationStyle
    Return ModelAnnotationStyle.Cast(data)
  End Function

  ''' <summary>
  ''' Suggests the current style's name as the default and looks the typed name up among the
  ''' document's styles. On a match it replaces value with a new style referring to that record's
  ''' Id; an unknown name cancels.
  ''' </summary>
  Protected Overrides Function Prompt_Singular(ByRef value As ModelAnnotationStyle) As GH_GetterResult
    Dim doc = Instances.ActiveRhinoDoc
    If doc Is Nothing Then Return GH_GetterResult.cancel

    Dim gs As New GetString()
    Dim current = doc.DimStyles.Current
    If current IsNot Nothing Then

      gs.SetDefaultString(current.Name)
    End If
    gs.SetCommandPrompt(String.Format("{0} Name", Me.TypeName))
    gs.AcceptNothing(True)

    If gs.Get() = GetResult.String Then
      Dim name As String = gs.StringResult()
      Dim record As DimensionStyle = doc.DimStyles.FindName(name)
      If record Is Nothing Then Return GH_GetterResult.cancel
      value = New ModelAnnotationStyle(record.Id)
      Return GH_GetterResult.success
    End If

    Return GH_GetterResult.cancel
  End Function

  Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelAnnotationStyle)) As GH_GetterResult
    Return GH_GetterResult.cancel
  End Function

  Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
    Dim doc = Instances.ActiveRhinoDoc
    ' Only offered when no sources are wired in and a document is active.
    If SourceCount <> 0 OrElse doc Is Nothing Then Return Nothing

    Dim subitem = New ToolStripMenuItem(String.Format("Set {0}", "Annotation Styles"))

    Dim listbox = New ListBox() With {
      .DisplayMember = "DisplayName",
      .BorderStyle = BorderStyle.FixedSingle,
      .Width = CInt(150 * GH_GraphicsUtil.UiScale),
      .Height = CInt(150 * GH_GraphicsUtil.UiScale),
      .SelectionMode = SelectionMode.MultiExtended,
      .Sorted = False
      }
    AddHandler listbox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    Menu_AppendCustomItem(subitem.DropDown, listbox, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)

    RefreshList(listbox)
    Return subitem
  End Function

  Private Sub RefreshList(listBox As ListBox)
    ' Detached while filling and preselecting so these programmatic changes are not written back
    ' as persistent data.
    RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

    listBox.BeginUpdate()
    listBox.Items.Clear()

    Dim doc = Instances.ActiveRhinoDoc

    For Each record As DimensionStyle In doc.DimStyles
      ' Deleted and reference styles are skipped, so only the document's own live styles are
      ' listed; each listed entry is built from the record Id and passed to PullReference with the
      ' document.
      If record.IsDeleted OrElse record.IsReference Then Continue For
      Dim referenced = New ModelAnnotationStyle(record.Id)
      ModelContentExtension.PullReference(referenced, doc)
      listBox.Items.Add(referenced)
    Next

    ' Preselects whichever listed entries SelectedContent returns for them.
    For Each style As ModelAnnotationStyle In SelectedContent(listBox.Items.OfType(Of ModelAnnotationStyle)())
      listBox.SelectedItems.Add(style)
    Next

    listBox.EndUpdate()

    AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
  End Sub

  Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
    Dim listBox = TryCast(sender, ListBox)
    If listBox Is Nothing Then Return
    RecordPersistentDataEvent(String.Format("Set: {0}", Me.NickName))

    Me.PersistentData.Clear()
    Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelAnnotationStyle))

    OnObjectChanged(GH_ObjectEventType.PersistentData)
    ' After the data changes, the owning document's reference table is cleared; the
    ' null-conditional call does nothing when no document owns the parameter.
    OnPingDocument()?.ClearReferenceTable()
    ExpireSolution(True)
  End Sub

  Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
  End Sub

  Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    ' Nothing is added while inputs are wired.
    If SourceCount <> 0 Then Return

    AppendDocumentMenuItems(menu)
  End Sub

  Friend Shared Sub AppendDocumentMenuItems(menu As ToolStripDropDown)
    Dim t0 As ToolStripItem
    t0 = Menu_AppendItem(menu, "Manage Document Styles…", New EventHandler(AddressOf Menu_ManageDocumentItems), True, False)
  End Sub

  Private Shared Sub Menu_ManageDocumentItems(sender As Object, e As EventArgs)
    Dim doc As RhinoDoc
    doc = Instances.ActiveRhinoDoc
    ' Runs the scripted annotation-styles properties page. In Rhino macro syntax "!" cancels a
    ' running command, "_" uses the English command name and "-" the command-line form; False
    ' keeps the script from echoing.
    If doc IsNot Nothing Then RhinoApp.RunScript(doc.RuntimeSerialNumber, "!_-DocumentPropertiesPage _AnnotationStyles", False)
  End Sub

End Class
End Namespace
