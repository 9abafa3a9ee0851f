' Holds annotation arrow types as a persistent parameter that is hidden from the toolbar. The user
' sets values by typing a number at the Rhino command line or by picking entries in a multi-select
' list box in the context menu. Plural prompting always cancels, and the manage-collection menu
' adds nothing. The list box offers every ArrowType value and starts with the current persistent
' data selected. Each selection change replaces all persistent data with the selected items and
' expires the solution.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Linq

Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel


Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_AnnotationArrow
    Inherits GH_PersistentParam(Of GH_AnnotationArrow)

#Region " Component Identity "
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{A6035ECC-5551-4EA2-AC00-56EC5C6B0DCF}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ArrowType_24x24
      End Get
    End Property
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Arrow", "Arrow", "Arrow type", "Params", "Annotations"))
    End Sub
#End Region

    ' ------- PREFERRED CASTS -------
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationArrow
      ' Only input that is a GH_AnnotationArrow.Attributes is converted; for anything else TryCast
      ' yields Nothing, and that is what the conversion receives.
      Return CType(TryCast(data, GH_AnnotationArrow.Attributes), GH_AnnotationArrow)
    End Function

    ' ------- PROMPTS -------
    Protected Overrides Function Prompt_Singular(ByRef value As GH_AnnotationArrow) As GH_GetterResult
      Dim rc As GH_GetterResult = GH_GetterResult.cancel
      Dim gs = New GetString
      gs.SetDefaultString(Instances.ActiveRhinoDoc.Linetypes.CurrentLinetype.Name)
      gs.SetCommandPrompt(String.Format("{0} Name", TypeName))
      ' With AcceptNothing, pressing Enter on an empty line returns a result other than String,
      ' which ends in cancel below.
      gs.AcceptNothing(True)
      Dim res = gs.Get
      If (res = GetResult.String) Then
        ' The input is parsed as an integer and only 0 to 9 inclusive is accepted. That number is
        ' cast straight to ArrowType, so "3" gives the ArrowType whose value is 3.
        Dim i As Integer
        ' For example, "12", "-1" or "abc" all end in cancel and leave value unassigned.
        If (Not Integer.TryParse(gs.StringResult(), i)) OrElse ((i < 0) Or (i > 9)) Then
          rc = GH_GetterResult.cancel
        Else
          value = CType(CType(i, Rhino.DocObjects.DimensionStyle.ArrowType), GH_AnnotationArrow)
          rc = GH_GetterResult.success
        End If
      Else
        rc = GH_GetterResult.cancel
      End If
      Return rc
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_AnnotationArrow)) As GH_GetterResult
      ' Plural prompting always cancels, so values come only from the single prompt or the list
      ' box.
      Return GH_GetterResult.cancel
    End Function

    ' ------- UI -------
    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      ' Without an active document no list box is added to the menu.
      If Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim listbox As New System.Windows.Forms.ListBox() With {
          .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle,
          .Width = CInt(200.0F * GUI.GH_GraphicsUtil.UiScale),
          .Height = CInt(100.0F * GUI.GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = False
      }
      AddHandler listbox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      GH_DocumentObject.Menu_AppendCustomItem(menu, listbox)
      RefreshList(listbox)
    End Sub
    Private Sub RefreshList(listBox As System.Windows.Forms.ListBox)
      ' The handler is detached while items and selection are rebuilt; otherwise each
      ' SelectedItems.Add below would fire ListBox_SelectedIndexChanged and overwrite persistent
      ' data with a partial selection.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()
      Dim doc = Instances.ActiveRhinoDoc

      For Each arrow As Rhino.DocObjects.DimensionStyle.ArrowType In System.Enum.GetValues(GetType(Rhino.DocObjects.DimensionStyle.ArrowType))
        listBox.Items.Add(New GH_AnnotationArrow(arrow))
      Next

      ' SelectedItems.Add looks the item up in Items, so a stored arrow is highlighted only if it
      ' compares equal to one of the newly created entries.
      For Each attr As GH_AnnotationArrow In PersistentData.OfType(Of GH_AnnotationArrow)()
        listBox.SelectedItems.Add(attr)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim list As System.Windows.Forms.ListBox = TryCast(sender, System.Windows.Forms.ListBox)
      If list Is Nothing Then Return

      ' The undo record is taken before the data is cleared, so undo restores the previous
      ' selection.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(list.SelectedItems.OfType(Of GH_AnnotationArrow)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ' Passing True asks for a new solution immediately after the data change.
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Overridden with an empty body, so no manage-collection items appear for this parameter.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub

  End Class
End Namespace
