' Holds annotation arrow styles as a persistent Grasshopper parameter and offers three ways to set
' them: a Rhino command-line prompt that takes a number, a multi-select list in the context menu,
' and autofill of a value list wired to its input. Both lists offer every arrow style except
' UserBlock, and the menu list also adds the active Rhino document's instance definitions. A menu
' selection replaces the stored data and recomputes, while autofill only rewrites the wired value
' list's items.
#Region "Imports"
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Rhino.DocObjects
#End Region

Namespace Grasshopper.Rhinoceros.Annotations.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{00027467-0D24-4fa7-B178-8DC0AC5F42EC}")>
  Public NotInheritable Class Param_AnnotationArrow
    Inherits GH_PersistentParam(Of AnnotationArrow)
    Implements IGH_AutocompleteAwareParam

#Region "properties"

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{a6035ecc-5551-4ea2-ac00-56ec5c6b0dcf}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ArrowType_24x24
      End Get
    End Property

#End Region

#Region "constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Arrow", "Arrow", "Arrow Type", "Params", "Annotations"))
    End Sub

#End Region

#Region "methods"

    Protected Overrides Function PreferredCast(data As Object) As AnnotationArrow
      Return AnnotationArrow.Cast(data)
    End Function

    ''' <summary>
    ''' Reads one value as text that must parse as an integer from 0 to 9 inclusive, cast straight
    ''' to an arrow style. For example "3" becomes style value 3, while "12", "abc" or an empty
    ''' reply (no String result) cancel and leave value untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As AnnotationArrow) As GH_GetterResult
      Dim gs As New Rhino.Input.Custom.GetString()
      gs.SetCommandPrompt($"{TypeName} Name")
      gs.AcceptNothing(True)
      Dim rs = gs.Get()

      If rs = Rhino.Input.GetResult.String Then
        Dim val As Integer
        If Not Integer.TryParse(gs.StringResult(), val) Then Return GH_GetterResult.cancel
        If val < 0 Or val > 9 Then
          Return GH_GetterResult.cancel
        Else
          value = CType(CType(val, DimensionStyle.ArrowType), AnnotationArrow)
        End If

        Return GH_GetterResult.success
      End If

      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Entering several values at the prompt is not supported, so it always cancels.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of AnnotationArrow)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The submenu is built only when nothing is wired in and a Rhino document is active, because
    ''' the list reads that document's instance definitions; otherwise no item appears.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        ' Collect menu item and drop down
        Dim item As New ToolStripMenuItem(String.Format("Set {0}", "Arrows"))

        Dim box As New ListBox With {
          .DisplayMember = "DisplayName",
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(150 * GH_GraphicsUtil.UiScale),
          .Height = CInt(150 * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
        }

        AddHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

        Menu_AppendCustomItem(item.DropDown, box, Nothing, True, CInt(150 * GH_GraphicsUtil.UiScale), True)
        RefreshList(box)
        Return item
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Lists the built-in styles, then one entry per instance definition, then preselects entries
    ''' equal to the stored values.
    ''' </summary>
    Private Sub RefreshList(box As ListBox)
      ' The handler is detached while filling so preselecting stored values does not fire
      ' ListBox_SelectedIndexChanged and overwrite persistent data with a partial selection.
      RemoveHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      box.BeginUpdate()
      box.Items.Clear()

      For Each style As DimensionStyle.ArrowType In [Enum].GetValues(GetType(DimensionStyle.ArrowType))
        ' UserBlock is skipped because block arrows come from the instance definitions below.
        If style = DimensionStyle.ArrowType.UserBlock Then Continue For

        box.Items.Add(New AnnotationArrow(style))
      Next

      For Each definition In Instances.ActiveRhinoDoc.InstanceDefinitions
        box.Items.Add(CType(definition, AnnotationArrow))
      Next

      For Each item In PersistentData.OfType(Of AnnotationArrow)()
        box.SelectedItems.Add(item)
      Next

      box.EndUpdate()

      AddHandler box.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Records an undo step, then replaces all persistent data with the current selection and
    ''' recomputes.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim box = TryCast(sender, ListBox)

      If box IsNot Nothing Then
        RecordPersistentDataEvent($"Set: {NickName}")
        PersistentData.Clear()
        PersistentData.AppendRange(box.SelectedItems.OfType(Of AnnotationArrow)())
        OnObjectChanged(GH_ObjectEventType.PersistentData)

        ExpireSolution(True)
      End If
    End Sub

    ''' <summary>
    ''' Empty overrides remove the default prompt and collection-management menu entries.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

#Region "IGH_AutocompleteAwareParam"

    ''' <summary>
    ''' Wiring a value list into this input replaces that list's items with the arrow styles.
    ''' </summary>
    Private Sub SourceWireConnected(source As IGH_Param) Implements IGH_AutocompleteAwareParam.SourceWireConnected
      If TypeOf source Is GH_ValueList Then
        PopulateValueList(DirectCast(source, GH_ValueList))
      End If
    End Sub

    Private Sub PopulateValueList(list As GH_ValueList)
      list.ListItems.Clear()

      ' A current value is matched only when exactly one item is present; with zero or several
      ' nothing is preselected.
      Dim selected = If(VolatileDataCount = 1, VolatileData.AllData(True).OfType(Of AnnotationArrow)().FirstOrDefault(), Nothing)

      For Each style As DimensionStyle.ArrowType In [Enum].GetValues(GetType(DimensionStyle.ArrowType))
        If style = DimensionStyle.ArrowType.UserBlock Then Continue For

        Dim arrow As New AnnotationArrow(style)
        ' The label drops surrounding parentheses from the display name, and the expression is the
        ' style's numeric enum value formatted with "D".
        Dim item As New GH_ValueListItem(arrow.DisplayName.TrimStart("("c).TrimEnd(")"c), $"{style:D}")

        If Object.Equals(selected, arrow) Then
          item.Selected = True
        End If

        list.ListItems.Add(item)
      Next

      ' ensure there is always a selection
      If selected Is Nothing AndAlso list.ListItems.Count > 0 Then
        list.ListItems(0).Selected = True
      End If
    End Sub

#End Region
  End Class
End Namespace
