' A dialog for editing a list of colours: RegisterColours fills the palette list lstPalette from
' GH_Colour values, and GetColours wraps the palette's current colours back into new GH_Colour
' objects. Selecting swatches loads their average colour into ColourPicker. Changing the picker
' writes its colour into every active swatch. The Add and Delete buttons grow or shrink the
' palette. Whenever swatches are added, LayoutBuckets runs before the height is read from
' DesiredHeight.
Imports System.ComponentModel

Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Colours
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Colours
Public Class GH_MultiColourPicker

#Region " Form Methods "

  Private Sub GH_MultiColourPicker_Load(sender As System.Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    ' The picker starts at black. The Add button inserts whatever the picker holds.
    ColourPicker.Colour = Color.Black
  End Sub

  Private Sub GH_MultiColourPicker_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles MyBase.HelpButtonClicked
    ' Cancelling stops the default Windows Forms help handling, so only the HTML popup built below
    ' appears.
    e.Cancel = True
    Dim ghp As New GH_HtmlFormatter()
    ghp.Title = "Multi colour interface"
    ghp.Description = "This dialog allows you to add, delete and edit colours in a colour parameter. All the colours currently stored in the parameter are displayed on the right in the palette list. You can add colours either by clicking the green ADD button, or by double clicking the colour picker. <BR> <BR>When you press the red DELETE button, all selected colour swatches will be deleted. "
    ghp.ContactURI = "https://discourse.teltera.com/"
    ghp.AddRemark("Swatches can be selected by single-clicking them in the palette list. <BR> Hold down Shift to add swatches to a selection set. <BR> Hold down Control to remove swatches from a selection set.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
    ghp.AddRemark("Active swatches can be edited. Double-click a swatch to activate it. If there are active swatches, inactive swatches will be greyed out. <BR> Hold down Shift while double-clicking to add a swatch to the active set. <BR> Hold down Control while double-clicking to remove a swatch from the active set. <BR> Double click anywhere outside the list to deactivate all swatches.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Dim ghw As New GH_HtmlHelpPopup()
    ghw.LoadHTML(ghp)
    ghw.SetLocation(Cursor.Position)
    ghw.Show(Instances.DocumentEditor)
  End Sub

  Private Sub GH_MultiColourPicker_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    ' Setting DialogResult closes the dialog when it is shown modally, the same as pressing
    ' Cancel.
    If e.KeyCode = Keys.Escape Then DialogResult = DialogResult.Cancel
  End Sub

#End Region

#Region " Public Methods "

  Public Sub RegisterColours(c_list As List(Of GH_Colour))
    ' Clearing first makes repeated calls replace the palette contents instead of appending to
    ' them.
    lstPalette.ClearBuckets()
    For Each item As GH_Colour In c_list
      lstPalette.AddColour(item.Value)
    Next
    lstPalette.LayoutBuckets()
    lstPalette.Height = lstPalette.DesiredHeight()
  End Sub

  Public Function GetColours() As List(Of GH_Colour)
    ' Builds a fresh list on each call, so callers never hold the palette's own colour objects.
    Dim colours As List(Of Color) = lstPalette.Colours
    Dim c_list As New List(Of GH_Colour)

    For Each item As Color In colours
      c_list.Add(New GH_Colour(item))
    Next

    Return c_list
  End Function

#End Region

#Region " Control Events "

#Region " Colour Selection "

  Private Sub lstPalette_SelectionChanged(sender As GH_MultiColourPalette, e As GH_MultiColourPaletteEventArgs) Handles lstPalette.SelectionChanged
    ' The averages below divide by this count, so an empty active set leaves the picker unchanged.
    If e.ActiveBuckets.Count = 0 Then Return

    Dim r As Integer, g As Integer, b As Integer, a As Integer
    For Each bucket As GH_ColourBucket In e.ActiveBuckets
      r += bucket.m_Colour.R
      g += bucket.m_Colour.G
      b += bucket.m_Colour.B
      a += bucket.m_Colour.A
    Next
    ' The channels are averaged separately. For example, R values 100 and 201 sum to 301, and 301
    ' / 2 = 150.5, which CInt rounds to the even value 150. Alpha is averaged the same way.
    r = CInt(r / e.ActiveBuckets.Count)
    g = CInt(g / e.ActiveBuckets.Count)
    b = CInt(b / e.ActiveBuckets.Count)
    a = CInt(a / e.ActiveBuckets.Count)

    ColourPicker.Colour = Color.FromArgb(a, r, g, b)
  End Sub

  Private Sub pnlPalette_MouseClick(sender As Object, e As MouseEventArgs) Handles pnlPalette.MouseClick
    ' A single click on the background resets the swatches only while none are active. Once an
    ' edit session is active, a stray click cannot end it.
    If Not lstPalette.AnyActiveBuckets() Then
      lstPalette.BlankAllBuckets()
      lstPalette.Refresh()
    End If
  End Sub

  Private Sub pnlPalette_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles pnlPalette.MouseDoubleClick
    ' A double click resets the swatches unconditionally, which ends any active edit session as
    ' the help text describes.
    lstPalette.BlankAllBuckets()
    lstPalette.Refresh()
  End Sub

#End Region

#Region " Colour Tweaking "

  Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
    lstPalette.AddColour(ColourPicker.Colour)
    lstPalette.LayoutBuckets()
    lstPalette.Height = lstPalette.DesiredHeight()
    lstPalette.Refresh()
  End Sub

  Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
    lstPalette.RemoveSelected()
    lstPalette.Refresh()
  End Sub

  ''' <summary>
  ''' With no active swatches, moving the picker only changes the colour that the next Add will
  ''' insert.
  ''' </summary>
  Private Sub clrPicker_ColourChanged(sender As Object, e As Base.GH_ColourPickerEventArgs) Handles ColourPicker.ColourChanged
    If lstPalette.AnyActiveBuckets() Then
      Dim active As List(Of GH_ColourBucket) = lstPalette.ActiveBuckets()
      For Each bucket As GH_ColourBucket In active
        bucket.Colour = e.Colour
      Next

      lstPalette.Refresh()
    End If
  End Sub

  Private Sub clrPicker_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ColourPicker.MouseDoubleClick
    ' Only double-clicks inside SliceRectangle add a colour. They go through btnAdd so the same
    ' layout and resize steps run.
    If ColourPicker.SliceRectangle.Contains(e.Location) Then btnAdd.PerformClick()
  End Sub


#End Region

#End Region

End Class
End Namespace
