Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Annotations.Params
Public Class Param_DateTimeFormat
  Inherits GH_PersistentParam(Of GH_DateTimeFormat)

#Region "Custom date time formats"
  ''' <summary>
  ''' Shared by every instance: the same objects are added to each list box and, once selected, to
  ''' persistent data, so they must not be changed in place. Array order is the order shown in the
  ''' menu.
  ''' </summary>
  Private Shared DefaultImperial As GH_DateTimeFormat() =
{
    New GH_DateTimeFormat("yyyy/MM/dd"), ' ABSOLUTE DATE TIME (ISO 8601)
    New GH_DateTimeFormat("HH:mm:ss"), ' ABSOLUTE DATE TIME (ISO 8601)
    New GH_DateTimeFormat("yyyy/MM/ddTHH:mm:ss"), ' ABSOLUTE DATE TIME (ISO 8601)
New GH_DateTimeFormat("M/d/yyyy"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("M/d/yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("M/d/yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("M/d/yyyy HH:mm"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("M/d/yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, MMMM dd, yyyy"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, MMMM dd, yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, MMMM dd, yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, MMMM dd, yyyy HH:mm"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, MMMM dd, yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("MMMM d, yyyy"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("MMMM d, yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("MMMM d, yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("MMMM d, yyyy HH:mm"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("MMMM d, yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("M/d/yy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M/d/yy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M/d/yy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M/d/yy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M/d/yy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M.d.yyyy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M.d.yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M.d.yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M.d.yyyy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M.d.yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("MMM. d, yy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("MMM. d, yy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("MMM. d, yy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("MMM. d, yy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("MMM. d, yy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("M/d/yyyy h:mm tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("M/d/yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("M/d/yyyy HH:mm"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("M/d/yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("h:mm tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("h:mm:ss tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("HH:mm"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("HH:mm:ss"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("MMMM yy"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("MMM-yy") ' ABSOLUTE DATE TIME (No date)
}

  ''' <summary>
  ''' Same layout as DefaultImperial with day before month, so "M/d/yyyy" there is "d/M/yyyy" here.
  ''' </summary>
  Private Shared DefaultMetric As GH_DateTimeFormat() =
{
    New GH_DateTimeFormat("yyyy/MM/dd"), ' ABSOLUTE DATE TIME (ISO 8601)
    New GH_DateTimeFormat("HH:mm:ss"), ' ABSOLUTE DATE TIME (ISO 8601)
    New GH_DateTimeFormat("yyyy/MM/ddTHH:mm:ss"), ' ABSOLUTE DATE TIME (ISO 8601)
    New GH_DateTimeFormat("d/M/yyyy"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d/M/yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d/M/yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d/M/yyyy HH:mm"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d/M/yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, dd MMMM, yyyy"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, dd MMMM, yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, dd MMMM, yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, dd MMMM, yyyy HH:mm"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("dddd, dd MMMM, yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d MMMM, yyyy"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d MMMM, yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d MMMM, yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d MMMM, yyyy HH:mm"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d MMMM, yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Variations)
    New GH_DateTimeFormat("d/M/yy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d/M/yy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d/M/yy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d/M/yy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d/M/yy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("yyyy-MM-dd HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d-MMM-yy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d.M.yyyy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d.M.yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d.M.yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d.M.yyyy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d.M.yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMM., yy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMM., yy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMM., yy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMM., yy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMM., yy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy h:mm tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy HH:mm"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d MMMM yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (Partial)
    New GH_DateTimeFormat("d/M/yyyy h:mm tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("d/M/yyyy h:mm:ss tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("d/M/yyyy HH:mm"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("d/M/yyyy HH:mm:ss"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("h:mm tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("h:mm:ss tt"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("HH:mm"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("HH:mm:ss"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("MMMM yy"), ' ABSOLUTE DATE TIME (No date)
    New GH_DateTimeFormat("MMM-yy") ' ABSOLUTE DATE TIME (No date)
}
#End Region

#Region "Instance description"
  Public Overrides ReadOnly Property ComponentGuid As Guid
    Get
      ' Saved definitions identify this parameter by this id, so it must never change.
      Return New Guid("{92fb7644-3d25-4ba1-ab06-469bd58add90}")
    End Get
  End Property

  Public Overrides ReadOnly Property Exposure As GH_Exposure
    Get
      ' Hidden keeps this parameter off the toolbar panels.
      Return GH_Exposure.hidden
    End Get
  End Property
  Protected Overrides ReadOnly Property Icon As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Time_24x24
    End Get
  End Property

  Public Sub New()
    MyBase.New(New GH_InstanceDescription("Date Time Format",
                                          "Format",
                                          "Contains a collection of date time format strings",
                                          "Params",
                                          "Model"))
  End Sub

#End Region

#Region "GetterAids"
  Protected Overrides Function PreferredCast(data As Object) As GH_DateTimeFormat
    ' Only strings convert; the text is wrapped as the format string without checking it.
    If TypeOf data Is String Then
      Return New GH_DateTimeFormat(CType(data, String))
    End If
    Return Nothing
  End Function

  Protected Overrides Function InstantiateT() As GH_DateTimeFormat
    Return New GH_DateTimeFormat()
  End Function

  Protected Overrides Function Prompt_Singular(ByRef value As GH_DateTimeFormat) As GH_GetterResult
    ' The command-line prompt needs an open Rhino document; without one the prompt cancels.
    If Instances.ActiveRhinoDoc Is Nothing Then Return GH_GetterResult.cancel

    Dim gs = New Rhino.Input.Custom.GetString()
    gs.SetCommandPrompt("Date Time Format")

    Dim result As Rhino.Input.GetResult = gs.Get()
    If result = Rhino.Input.GetResult.String Then
      ' Empty or whitespace-only input counts as a cancel and leaves value untouched.
      If String.IsNullOrWhiteSpace(gs.StringResult()) Then
        Return GH_GetterResult.cancel
      End If

      value.Value = gs.StringResult()
      Return GH_GetterResult.success
    End If

    ' Any other result, such as pressing Escape, cancels.
    Return GH_GetterResult.cancel
  End Function

  Private Sub Menu_PromptSingular(sender As Object,
                                  e As EventArgs)
    Try
      PrepareForPrompt()
      Dim value As GH_DateTimeFormat = New GH_DateTimeFormat()
      If Prompt_Singular(value) = GH_GetterResult.success Then
        RecordPersistentDataEvent("Change data")
        PersistentData.Clear()
        If value IsNot Nothing Then
          SetPersistentData(value)
        End If
      End If

    Catch ex As Exception
      Tracing.Assert(New Guid("{dc8c119f-131e-42c1-8acb-ede64c4079ae}"), "Prompt_Singular threw an unhandled exception:" & System.Environment.NewLine & ex.Message)

    Finally
      RecoverFromPrompt()

      Dim doc As GH_Document = OnPingDocument()
      If doc IsNot Nothing Then
        doc.ClearReferenceTable()
      End If
      ExpireSolution(True)
    End Try
  End Sub

  Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_DateTimeFormat)) As GH_GetterResult
    ' Several formats are chosen through the list box menu instead, so the plural prompt always
    ' cancels.
    Return GH_GetterResult.cancel
  End Function
#End Region

#Region "MenuItems"
  Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
    ' The list is offered only with no wired sources, since persistent data is not used while
    ' sources exist. An active document is required because RefreshList reads its unit system.
    If SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
      Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem(String.Format("Set {0}", "Date Time Formats"))
      Dim listBox As ListBox = New ListBox()
      listBox.DisplayMember = "DisplayName"
      listBox.BorderStyle = BorderStyle.FixedSingle
      ' Sizes follow the UI scale: at UiScale 1.5, 250 becomes 375 pixels.
      listBox.Width = CInt(250.0F * GH_GraphicsUtil.UiScale)
      listBox.Height = CInt(200.0F * GH_GraphicsUtil.UiScale)
      ' MultiExtended allows Shift and Ctrl to select several formats at once.
      listBox.SelectionMode = SelectionMode.MultiExtended
      ' Unsorted keeps the order of the default arrays.
      listBox.Sorted = False
      AddHandler listBox.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      Menu_AppendCustomItem(menuItem.DropDown, listBox, Nothing, True, CInt(250.0F * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)
      Return menuItem
    End If

    ' Returning Nothing leaves the item out of the menu.
    Return Nothing
  End Function

  Private Sub RefreshList(listBox As ListBox)
    ' Detached while rebuilding. Otherwise clearing and reselecting would fire the handler, which
    ' would rewrite persistent data while it is being enumerated below and record extra undo
    ' steps.
    RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    listBox.BeginUpdate()
    listBox.DisplayMember = "DisplayName"
    listBox.Items.Clear()
    ' Shared by all GH_DateTimeFormat instances; it is set once per refresh, before any item is
    ' added.
    GH_DateTimeFormat.DisplayDateTime = Date.Now
    ' Imperial model units pick the month-first list, and any other unit system picks the
    ' day-first one. The list is rebuilt each time the menu is built, so a unit change shows up
    ' the next time the menu opens.
    For Each format As GH_DateTimeFormat In If(GH_ModelUnitSystem.IsImperial(Instances.ActiveRhinoDoc.ModelUnitSystem), Param_DateTimeFormat.DefaultImperial, Param_DateTimeFormat.DefaultMetric)
      listBox.Items.Add(format)
    Next

    ' Reselects the stored formats so the list opens showing the current value.
    For Each format As GH_DateTimeFormat In PersistentData.OfType(Of GH_DateTimeFormat)()
      listBox.SelectedItems.Add(format)
    Next

    listBox.EndUpdate()
    ' Reattached only after EndUpdate, so user clicks update the data again.
    AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
  End Sub

  Private Sub ListBox_SelectedIndexChanged(sender As Object,
                                           e As EventArgs)
    Dim listBox As ListBox = TryCast(sender, ListBox)
    If listBox IsNot Nothing Then
      ' Undo is recorded before the data changes so that it captures the previous selection.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      ' Persistent data becomes exactly the selection, in list order; an empty selection leaves it
      ' empty.
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_DateTimeFormat)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End If
  End Sub

  ''' <summary>
  ''' Empty overrides remove these base menu entries; formats are set through the list instead.
  ''' </summary>
  Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
  End Sub

  Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
  End Sub
#End Region

End Class
End Namespace
