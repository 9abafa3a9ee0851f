' Holds fonts as a persistent parameter, hidden from the toolbar, whose values come from a typed
' family name or from an owner-drawn pick list of installed font families. A typed name is
' accepted only when an installed font reports exactly that family name. The context-menu list box
' is built only when the parameter has no sources and a Rhino document is active. It is filled
' from GH_ModelFont.InstalledFamilies and starts with persistent data selected. Each selection
' change replaces all persistent data and expires the solution, while ListBox_DrawItem shows each
' family in its own typeface when it can.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel

Imports Rhino
Imports Rhino.Input
Imports Rhino.Input.Custom


Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelFont
    Inherits GH_PersistentParam(Of GH_ModelFont)

#Region " Component Identity "
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{91CBA8AC-25ED-4ce5-9C14-59E806E573EB}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Font_24x24
      End Get
    End Property
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Font", "Font", "Contains a collection of fonts", "Params", "Fonts"))
    End Sub
#End Region

    ' ------- PREFERRED CASTS -------
    Protected Overrides Function PreferredCast(data As Object) As GH_ModelFont
      ' A Rhino Font is converted to GH_ModelFont; any other input reaches the conversion as
      ' Nothing through TryCast.
      Return CType(TryCast(data, Rhino.DocObjects.Font), GH_ModelFont)
    End Function

    ' ------- PROMPTS -------
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelFont) As GH_GetterResult
      Dim rc As GH_GetterResult = GH_GetterResult.cancel
      Dim gs = New GetString
      gs.SetCommandPrompt(String.Format("{0} Family Name", TypeName))
      ' Pressing Enter with no text gives a non-String result and ends in cancel.
      gs.AcceptNothing(True)
      Dim res = gs.Get
      If res = GetResult.String Then

        Dim family_name = gs.StringResult()
        ' The raw input is compared with each installed FamilyName using =, with no trimming, so a
        ' stray space makes an otherwise valid name fail.
        Dim exists = Rhino.DocObjects.Font.InstalledFonts().Any(Function(x) x.FamilyName = family_name)
        If exists Then
          value = New GH_ModelFont(family_name)
          rc = GH_GetterResult.success
        Else
          rc = GH_GetterResult.cancel
        End If
      Else
        rc = GH_GetterResult.cancel
      End If
      Return rc
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelFont)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ' ------- UI -------
    Protected Overrides Sub Menu_AppendPromptMore(menu As Windows.Forms.ToolStripDropDown)
      ' Do not allow fonts to be set as a Secondary data source!
      If SourceCount > 0 Then Return
      ' Without an active document no list box is added to the menu.
      If Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim listbox As New System.Windows.Forms.ListBox With {
          .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle,
          .Width = CInt(200.0F * GUI.GH_GraphicsUtil.UiScale),
          .Height = CInt(100.0F * GUI.GH_GraphicsUtil.UiScale),
          .SelectionMode = Windows.Forms.SelectionMode.MultiExtended,
          .Sorted = True,
          .DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
      }
      ' With OwnerDrawFixed every row has this one height, for example a 13-pixel list font gives
      ' 21-pixel rows.
      listbox.ItemHeight = listbox.Font.Height + 8
      AddHandler listbox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      AddHandler listbox.DrawItem, AddressOf ListBox_DrawItem
      GH_DocumentObject.Menu_AppendCustomItem(menu, listbox)
      RefreshList(listbox)
    End Sub
    Private Sub RefreshList(listBox As System.Windows.Forms.ListBox)
      ' Detached so the pre-selection below does not fire ListBox_SelectedIndexChanged and rewrite
      ' persistent data part way through.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      ' With Sorted set, the list orders entries by this display text, so families appear
      ' alphabetically by FamilyName.
      listBox.DisplayMember = "FamilyName"
      listBox.Items.Clear()
      listBox.Items.AddRange(GH_ModelFont.InstalledFamilies())
      ' SelectedItems.Add finds the entry in Items, so a stored font is highlighted only if it
      ' compares equal to one of the installed family entries.
      For Each attr In PersistentData.OfType(Of GH_ModelFont)()
        listBox.SelectedItems.Add(attr)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, e As EventArgs)
      Dim listBox As System.Windows.Forms.ListBox = TryCast(sender, System.Windows.Forms.ListBox)
      If listBox Is Nothing Then
        Return
      End If

      ' Undo is recorded before the data is cleared, so it restores the previous selection.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelFont)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub
    Private Sub ListBox_DrawItem(sender As Object, e As Windows.Forms.DrawItemEventArgs)

      Dim listBox As System.Windows.Forms.ListBox = TryCast(sender, System.Windows.Forms.ListBox)
      If listBox Is Nothing Then
        Return
      End If

      e.DrawBackground()
      Dim brush As Drawing.Brush = Drawing.SystemBrushes.ControlText
      ' Items holds GH_ModelFont entries, and Value supplies both the GDI face name and the text
      ' drawn.
      Dim font = TryCast(listBox.Items(e.Index), GH_ModelFont).Value
      Try
        ' The font is sized to the list box font so that names in other typefaces still fit the
        ' fixed row height.
        Using gdiFont = New Drawing.Font(font.LogfontName, listBox.Font.SizeInPoints)
          ' Symbol fonts, and fonts whose GdiCharSet is 2, skip this branch and reach the fallback
          ' below. The early Return keeps the name from being drawn twice.
          If Not font.IsSymbolFont AndAlso gdiFont.GdiCharSet <> 2 Then
            e.Graphics.DrawString(font.FamilyName, gdiFont, brush, e.Bounds.X, e.Bounds.Y)
            Return
          End If
        End Using
      Catch ex As Exception
        ' Catch exceptions that arise from attempting to work with some fonts that are not usable
      End Try

      ' Fallback
      e.Graphics.DrawString(font.FamilyName, listBox.Font, brush, e.Bounds.X, e.Bounds.Y)
    End Sub

    ''' <summary>
    ''' Empty override, so no manage-collection items are added for fonts.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As Windows.Forms.ToolStripDropDown)
    End Sub

  End Class

End Namespace
