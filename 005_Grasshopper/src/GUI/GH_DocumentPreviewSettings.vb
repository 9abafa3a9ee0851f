' Dialog for editing two preview colours, a normal and a selected one, through two swatch controls
' that share one colour picker. Only one swatch is active at a time, and the picker always shows
' and edits that swatch's colour. Any swatch colour change raises ColoursChanged carrying both
' colours. The dialog also keeps a panel of preset thumbnails, stored under the
' "grasshopper_materials" settings as a Count plus numbered Preset keys. The panel stays empty
' until the host calls LoadPresets. Presets are added or removed by dropping XML text onto two
' labels.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base

Imports GH_IO.Serialization

Namespace Grasshopper.GUI
Public Class GH_DocumentPreviewSettings

  Private Sub GH_DocumentPreviewSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    ' Selecting the normal swatch runs its SelectedChanged handler, which clears the other swatch
    ' and loads the normal colour into the picker, so editing starts on the normal colour.
    prvNormal.Selected = True
  End Sub

  Private Sub GH_DocumentPreviewSettings_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
    ' When the form is shown modally, setting DialogResult closes it: Escape gives Cancel and
    ' Enter gives OK.
    If (e.KeyCode = Keys.Escape) Or (e.KeyCode = Keys.Cancel) Then
      Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End If

    If (e.KeyCode = Keys.Enter) Or (e.KeyCode = Keys.Return) Then
      Me.DialogResult = Windows.Forms.DialogResult.OK
    End If
  End Sub

  Public Property NormalColour() As Color
    Get
      Return prvNormal.Colour
    End Get
    Set(c As Color)
      prvNormal.Colour = c
      ' The picker is only updated if this swatch is the active one, so it keeps showing the
      ' colour being edited.
      If (prvNormal.Selected) Then ColourPicker.Colour = c
    End Set
  End Property

  Public Property SelectedColour() As Color
    Get
      Return prvSelected.Colour
    End Get
    Set(c As Color)
      prvSelected.Colour = c
      If (prvSelected.Selected) Then ColourPicker.Colour = c
    End Set
  End Property

  Private Sub prvNormal_SelectedChanged(sender As Object, e As System.EventArgs) Handles prvNormal.SelectedChanged
    ' The two swatches are kept mutually exclusive. If clearing the other swatch runs its handler,
    ' that handler loads its own colour into the picker first, and the next line then overwrites
    ' it, so the picker ends on this swatch's colour.
    If prvNormal.Selected Then prvSelected.Selected = False
    ColourPicker.Colour = prvNormal.Colour
  End Sub

  Private Sub prvSelected_SelectedChanged(sender As Object, e As System.EventArgs) Handles prvSelected.SelectedChanged
    If prvSelected.Selected Then prvNormal.Selected = False
    ColourPicker.Colour = prvSelected.Colour
  End Sub

  Private Sub prvNormal_ColourChanged(sender As Object, e As System.EventArgs) Handles prvNormal.ColourChanged
    If prvNormal.Selected Then ColourPicker.Colour = prvNormal.Colour

    ' Both colours are read back through the properties, so listeners get the full current pair
    ' whichever swatch changed.
    RaiseEvent ColoursChanged(Me, New GH_PreviewSettingsChangedEventArgs(NormalColour, SelectedColour))
  End Sub

  Private Sub prvSelected_ColourChanged(sender As Object, e As System.EventArgs) Handles prvSelected.ColourChanged
    If prvSelected.Selected Then ColourPicker.Colour = prvSelected.Colour

    RaiseEvent ColoursChanged(Me, New GH_PreviewSettingsChangedEventArgs(NormalColour, SelectedColour))
  End Sub

  Public Event ColoursChanged(sender As Object, e As GH_PreviewSettingsChangedEventArgs)

  Private Sub ColourPicker_ColourChanged(sender As Object, e As GH_ColourPickerEventArgs) Handles ColourPicker.ColourChanged
    ' Picker changes made while the form is hidden, such as those from the property setters before
    ' showing, are not written back into the swatches.
    If Me.Visible Then
      If prvNormal.Selected Then prvNormal.Colour = e.Colour
      If prvSelected.Selected Then prvSelected.Colour = e.Colour
    End If
  End Sub


#Region "Preview thumbnails"

  Public Sub LoadPresets()
    Dim gs As New GH_SettingsServer("grasshopper_materials")

    ' An empty store and a stored Count of 0 both fall back to the built-in palette.
    If gs.Count = 0 Then
      AddDefaultPresets()
      Return
    End If

    Dim count As Integer = gs.GetValue("Count", 0)
    If count = 0 Then
      AddDefaultPresets()
      Return
    End If

    ' Keys are 1-based, so a Count of 3 reads Preset_1 to Preset_3; a missing key yields white.
    For i As Integer = 1 To count
      Dim col As Color = gs.GetValue("Preset_" & CStr(i), Color.White)
      AddPreset(col)
    Next
  End Sub

  Public Sub SavePresets()
    Dim gs As New GH_SettingsServer("grasshopper_materials")
    ' Clearing first drops stale keys from a longer earlier list: saving 2 presets after 5 leaves
    ' only Preset_1, Preset_2 and Count = 2.
    gs.Clear()

    Dim count As Integer = 0
    ' Only preset thumbnails are counted and numbered, in panel order, so LoadPresets restores the
    ' same order.
    For Each ctrl As Control In flwThumbs.Controls
      If TypeOf ctrl Is GH_PreviewPreset Then
        count += 1
        Dim thm As GH_PreviewPreset = DirectCast(ctrl, GH_PreviewPreset)

        gs.SetValue("Preset_" & CStr(count), thm.Colour)
      End If
    Next

    gs.SetValue("Count", count)
    gs.WritePersistentSettings()
  End Sub

  ''' <summary>
  ''' Adds 28 colours in seven groups of four.
  ''' </summary>
  Private Sub AddDefaultPresets()
    AddPreset(Color.FromArgb(50, 50, 50))
    AddPreset(Color.FromArgb(120, 120, 120))
    AddPreset(Color.FromArgb(180, 180, 180))
    AddPreset(Color.FromArgb(255, 255, 255))

    AddPreset(Color.FromArgb(90, 0, 25))
    AddPreset(Color.FromArgb(100, 0, 55))
    AddPreset(Color.FromArgb(255, 40, 105))
    AddPreset(Color.FromArgb(255, 120, 160))

    AddPreset(Color.FromArgb(80, 0, 0))
    AddPreset(Color.FromArgb(150, 5, 0))
    AddPreset(Color.FromArgb(200, 10, 0))
    AddPreset(Color.FromArgb(255, 80, 70))

    AddPreset(Color.FromArgb(90, 40, 0))
    AddPreset(Color.FromArgb(140, 65, 0))
    AddPreset(Color.FromArgb(250, 120, 0))
    AddPreset(Color.FromArgb(255, 155, 0))

    AddPreset(Color.FromArgb(35, 50, 0))
    AddPreset(Color.FromArgb(80, 140, 0))
    AddPreset(Color.FromArgb(130, 195, 5))
    AddPreset(Color.FromArgb(170, 250, 0))

    AddPreset(Color.FromArgb(0, 85, 45))
    AddPreset(Color.FromArgb(0, 155, 90))
    AddPreset(Color.FromArgb(0, 215, 140))
    AddPreset(Color.FromArgb(80, 255, 175))

    AddPreset(Color.FromArgb(0, 40, 115))
    AddPreset(Color.FromArgb(0, 75, 190))
    AddPreset(Color.FromArgb(30, 150, 255))
    AddPreset(Color.FromArgb(100, 200, 255))
  End Sub

  Private Sub AddPreset(col As Color)
    Dim thm As New GH_PreviewPreset()

    thm.Size = New Size(42, 42)
    thm.Colour = col

    ' This subscription makes selecting one thumbnail clear all the others; RemovePreset detaches
    ' it again.
    AddHandler thm.SelectedChanged, AddressOf PresetSelectedChanged

    flwThumbs.Controls.Add(thm)
  End Sub
  Private Sub RemovePreset(preset As GH_PreviewPreset)
    RemoveHandler preset.SelectedChanged, AddressOf PresetSelectedChanged
    flwThumbs.Controls.Remove(preset)
  End Sub
  ''' <summary>
  ''' Thumbnails are matched by their window handle, which is the value a remove drop carries.
  ''' </summary>
  Private Sub RemovePreset(handle As IntPtr)
    For Each ctrl As Control In flwThumbs.Controls
      If ctrl.Handle = handle Then
        RemovePreset(DirectCast(ctrl, GH_PreviewPreset))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Keeps a single selection among the thumbnails by clearing every preset except the sender.
  ''' </summary>
  Private Sub PresetSelectedChanged(sender As Object, e As EventArgs)
    For Each ctrl As Control In flwThumbs.Controls
      If TypeOf ctrl Is GH_PreviewPreset Then
        Dim thm As GH_PreviewPreset = DirectCast(ctrl, GH_PreviewPreset)

        If thm Is sender Then Continue For
        thm.Selected = False
      End If
    Next
  End Sub

  Private Sub lblAdd_DragEnter(sender As Object, e As DragEventArgs) Handles lblAdd.DragEnter
    ' The dragged text is parsed as an XML chunk, and a copy is only offered if it holds a Colour
    ' item. A parse failure refuses the drop. Non-text data leaves Effect unchanged.
    If (e.Data.GetDataPresent(DataFormats.Text)) Then
      Try
        Dim data As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
        Dim chunk As New GH_LooseChunk("DragDropData")
        chunk.Deserialize_Xml(data)
        If chunk.ItemExists("Colour") Then
          e.Effect = DragDropEffects.Copy
        Else
          e.Effect = DragDropEffects.None
        End If
      Catch ex As Exception
        e.Effect = DragDropEffects.None
      End Try
    End If
  End Sub


  Private Sub lblAdd_DragDrop(sender As Object, e As DragEventArgs) Handles lblAdd.DragDrop
    If (e.Data.GetDataPresent(DataFormats.Text)) Then
      Try
        Dim data As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
        Dim chunk As New GH_LooseChunk("DragDropData")
        chunk.Deserialize_Xml(data)
        ' Any parse or read error is swallowed, and no preset is added.
        If chunk.ItemExists("Colour") Then
          Dim col As System.Drawing.Color = chunk.GetDrawingColor("Colour")
          AddPreset(col)
        End If
      Catch ex As Exception

      End Try
    End If
  End Sub

  Private Sub lblRemove_DragEnter(sender As Object, e As DragEventArgs) Handles lblRemove.DragEnter
    If (e.Data.GetDataPresent(DataFormats.Text)) Then
      Try
        Dim data As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
        Dim chunk As New GH_LooseChunk("DragDropData")
        chunk.Deserialize_Xml(data)
        ' The remove label only accepts payloads that carry a Handle item, not a Colour.
        If chunk.ItemExists("Handle") Then
          e.Effect = DragDropEffects.Copy
        Else
          e.Effect = DragDropEffects.None
        End If
      Catch ex As Exception
        e.Effect = DragDropEffects.None
      End Try
    End If
  End Sub


  Private Sub lblRemove_DragDrop(sender As Object, e As DragEventArgs) Handles lblRemove.DragDrop
    If (e.Data.GetDataPresent(DataFormats.Text)) Then
      Try
        Dim data As String = DirectCast(e.Data.GetData(DataFormats.Text), String)
        Dim chunk As New GH_LooseChunk("DragDropData")
        chunk.Deserialize_Xml(data)
        If chunk.ItemExists("Handle") Then
          Dim i64 As Int64 = chunk.GetInt64("Handle")
          ' The handle travels as a 64-bit integer and is turned back into an IntPtr to compare
          ' with the thumbnails' handles.
          RemovePreset(New IntPtr(chunk.GetInt64("Handle")))
        End If
      Catch ex As Exception

      End Try
    End If
  End Sub

#End Region

End Class
End Namespace
