' Defines a hidden persistent parameter holding Rhino fonts. A single font is chosen by typing an
' installed family name at the command prompt. Several are chosen from a sorted, owner-drawn
' context-menu list that shows every installed family, each in its own typeface where possible.
' Changing the list selection replaces the stored fonts, records undo and expires the solution.
Imports Rhino
Imports Grasshopper.Kernel
Imports Rhino.DocObjects
Imports Rhino.Input.Custom
Imports System
Imports Rhino.Input
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports System.Collections.Generic

Namespace Grasshopper.Rhinoceros.Params

  Public Class Param_ModelFont
    Inherits GH_PersistentParam(Of GH_ModelFont)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{91cba8ac-25ed-4ce5-9c14-59e806e573eb}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Font_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Font", "Font", "Contains a collection of fonts", "Rhino", "Fonts"))
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelFont
      ' A Rhino Font becomes a GH_ModelFont through the conversion the return type requires; other
      ' input gives Nothing.
      Return TryCast(data, Rhino.DocObjects.Font)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelFont) As GH_GetterResult

      Dim gs As New GetString
      gs.SetCommandPrompt(String.Format("{0} Family Name", TypeName))
      gs.AcceptNothing(True)

      Dim rc As GetResult = gs.Get()
      If rc = GetResult.String Then
        Dim f_name As String = gs.StringResult()
        ' The typed name must equal the FamilyName of an installed font; a name that matches no
        ' family cancels, as does an empty entry.
        If Rhino.DocObjects.Font.InstalledFonts().Any(Function(x) x.FamilyName = f_name) Then
          value = New GH_ModelFont(f_name)
          Return GH_GetterResult.success
        End If
      End If

      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelFont)) As GH_GetterResult
      ' Several fonts are picked in the list box instead, so this always cancels.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      ' The list is offered only when no wires feed the parameter and a Rhino document is open.
      If SourceCount <> 0 OrElse Instances.ActiveRhinoDoc Is Nothing Then Return

      Dim slide As New ListBox
      slide.BorderStyle = BorderStyle.FixedSingle
      slide.Width = CInt(200 * GH_GraphicsUtil.UiScale)
      slide.Height = CInt(100 * GH_GraphicsUtil.UiScale)
      slide.SelectionMode = SelectionMode.MultiExtended
      slide.Sorted = True
      slide.DrawMode = DrawMode.OwnerDrawFixed
      ' Owner drawing needs a fixed row height, here the list font height plus 8 pixels.
      slide.ItemHeight = slide.Font.Height + 8

      AddHandler slide.SelectedIndexChanged, New EventHandler(AddressOf ListBox_SelectedIndexChanged)
      AddHandler slide.DrawItem, AddressOf ListBox_DrawItem

      GH_DocumentObject.Menu_AppendCustomItem(menu, slide)

      RefreshList(slide)
    End Sub

    Private Sub RefreshList(ByVal listBox As ListBox)
      ' Detached so the selection restored below does not fire the handler, which would overwrite
      ' PersistentData.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged

      listBox.BeginUpdate()
      ' DisplayMember gives the text the sorted list orders by, and it is set before items are
      ' added.
      listBox.DisplayMember = "FamilyName"
      listBox.Items.Clear()

      listBox.Items.AddRange(GH_ModelFont.InstalledFamilies)

      ' Stored fonts are selected by an equality match against the installed families just added.
      For Each item In PersistentData.OfType(Of GH_ModelFont)
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()

      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub
    Private Sub ListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      ' Undo state is recorded before clearing, so it holds the previous fonts.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))

      PersistentData.Clear()
      ' The full current selection becomes the stored data.
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelFont)())

      OnObjectChanged(GH_ObjectEventType.PersistentData)

      ExpireSolution(True)
    End Sub
    Private Sub ListBox_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
      Dim listBox As ListBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      e.DrawBackground()

      Dim brush As Brush = System.Drawing.SystemBrushes.ControlText
      ' Each row is first tried in its own typeface at the list's point size.
      Dim rg_fnt As Rhino.DocObjects.Font = TryCast(listBox.Items(e.Index), GH_ModelFont).Value
      Try
        Using fnt As New System.Drawing.Font(rg_fnt.LogfontName, listBox.Font.SizeInPoints)
          ' Symbol fonts and fonts with a GdiCharSet of 2 fall through to the plain font; the
          ' Return leaves the Using block, which disposes the temporary font.
          If rg_fnt.IsSymbolFont = False AndAlso fnt.GdiCharSet <> 2 Then
            e.Graphics.DrawString(rg_fnt.FamilyName, fnt, brush, e.Bounds.X, e.Bounds.Y)
            Return
          End If
        End Using
      Catch ex As Exception
      End Try
      ' Reached when the typeface was rejected or could not be created, since the exception is
      ' swallowed; the name is drawn in the list's own font.
      e.Graphics.DrawString(rg_fnt.FamilyName, listBox.Font, brush, e.Bounds.X, e.Bounds.Y)
    End Sub

    ''' <summary>
    ''' Empty to keep the base collection items out of the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
      'Display no items here.
    End Sub

  End Class

End Namespace
