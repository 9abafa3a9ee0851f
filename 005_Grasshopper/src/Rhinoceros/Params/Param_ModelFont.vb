' A persistent Grasshopper parameter that holds fonts. A value can be set by typing a family name
' at the Rhino command prompt, or by picking several entries from a list of installed fonts in the
' context menu. The list draws each name in its own typeface. Every change to the selection
' replaces the whole persistent data set, records an undo step and expires the solution.
' RefreshList detaches the selection handler while it fills the list, so that pre-selecting stored
' fonts does not write back into the data it is reading.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters

Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelFont
    Inherits GH_PersistentParam(Of ModelFont)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{91cba8ac-25ed-4ce5-9c14-59e806e573eb}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The two flags are OR-ed into an integer, so CType is needed to turn the result back into
        ' the enum type.
        Return CType(GH_Exposure.secondary Or GH_Exposure.dropdown, GH_Exposure)
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelFont_24x24
      End Get
    End Property


    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Font", "Font", "Contains a collection of fonts", "Params", "Primitive"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As ModelFont
      Return ModelFont.Cast(data)
    End Function

    ''' <summary>
    ''' A name is accepted only if some installed font has exactly that family name. An unknown
    ''' name, empty input or an escape all return cancel and leave value untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As ModelFont) As GH_GetterResult
      Dim go As New GetString()
      go.SetCommandPrompt(String.Format("{0} Family Name", TypeName))
      go.AcceptNothing(True)

      Dim result = go.Get
      If result = GetResult.String Then
        Dim fontName As String = go.StringResult()

        Dim fontList = Rhino.DocObjects.Font.InstalledFonts()
        If fontList.Any(Function(x) x.FamilyName = fontName) Then
          value = New ModelFont(fontName)
          Return GH_GetterResult.success
        Else
          Return GH_GetterResult.cancel
        End If
      Else
        Return GH_GetterResult.cancel
      End If
    End Function

    ''' <summary>
    ''' Entering several values through the prompt is not supported, so this always reports cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelFont)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "UI Methods"

    ''' <summary>
    ''' Returns Nothing, so no menu item appears, when the parameter has wired sources or there is
    ''' no active Rhino document. The list is sorted and owner-drawn, so ListBox_DrawItem renders
    ''' every row.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      If Not SourceCount = 0 OrElse (Instances.ActiveRhinoDoc Is Nothing) Then Return Nothing
      Dim menuItem As New ToolStripMenuItem(String.Format("Set {0}", "Fonts"))
      Dim customControl = New ListBox With {
          .DisplayMember = "DisplayName",
          .BorderStyle = BorderStyle.FixedSingle,
          .Width = CInt(200 * GH_GraphicsUtil.UiScale),
          .Height = CInt(200 * GH_GraphicsUtil.UiScale),
          .SelectionMode = SelectionMode.MultiExtended,
          .Sorted = True,
          .DrawMode = DrawMode.OwnerDrawFixed
        }

      ' A fixed owner-drawn list needs an explicit row height. Adding 8 pixels of padding turns a
      ' 15-pixel control font into 23-pixel rows.
      customControl.ItemHeight = customControl.Font.Height + 8
      AddHandler customControl.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      AddHandler customControl.DrawItem, AddressOf ListBox_DrawItem
      GH_DocumentObject.Menu_AppendCustomItem(menuItem.DropDown, customControl, Nothing, True, CInt(200 * GH_GraphicsUtil.UiScale), True)
      ' This runs after the handler is attached. RefreshList removes the handler and adds it back
      ' around its own changes.
      RefreshList(customControl)
      Return menuItem
    End Function

    ''' <summary>
    ''' If the handler stayed attached, the first SelectedItems.Add would fire
    ''' ListBox_SelectedIndexChanged. That handler clears PersistentData and refills it while this
    ''' loop is still enumerating it.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()

      listBox.Items.Clear()
      listBox.Items.AddRange(ModelFont.InstalledFonts.ToArray)
      For Each item In PersistentData.OfType(Of ModelFont)()
        listBox.SelectedItems.Add(item)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Replaces the persistent data with the full current selection. An empty selection leaves it
    ''' empty. The undo record is written before the clear, so the previous set can be restored.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelFont)())
      OnObjectChanged(GH_ObjectEventType.PersistentData)
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Draws each font name in its own typeface at the list font's point size. Symbol fonts, fonts
    ''' whose GDI charset is 2, and any failure to build the font fall through to drawing in the
    ''' list's own font.
    ''' </summary>
    Private Sub ListBox_DrawItem(sender As Object, e As DrawItemEventArgs)

      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return
      e.DrawBackground()

      Dim fontItem = TryCast(listBox.Items(e.Index), ModelFont)
      Dim displayName As String = listBox.GetItemText(fontItem)

      Using baseBrush As New SolidBrush(e.ForeColor)

        Try
          Using font As System.Drawing.Font = ToSystemDrawingFont(fontItem.Value, e.Font.SizeInPoints)

            If (Not fontItem.Value.IsSymbolFont) AndAlso (font.GdiCharSet <> 2) Then

              e.Graphics.DrawString(displayName, font, baseBrush, e.Bounds.X, e.Bounds.Y)
              ' Returning from inside the Using block disposes the temporary font and skips the
              ' fallback drawing below.
              Return

            End If

          End Using
        Catch ex As Exception

        End Try

        'Fall back to default font.
        e.Graphics.DrawString(displayName, e.Font, baseBrush, e.Bounds.X, e.Bounds.Y)
      End Using
    End Sub

    ''' <summary>
    ''' Builds a GDI+ font from the Rhino font's LogfontName. The System.Drawing.Font constructor
    ''' reads emSize in points. The caller owns the result and must dispose it.
    ''' </summary>
    Private Shared Function ToSystemDrawingFont(font As Rhino.DocObjects.Font, emSize As Single) As System.Drawing.Font

      Return New System.Drawing.Font(font.LogfontName, emSize)

    End Function

    ''' <summary>
    ''' Because these overrides are empty, the base class adds no prompt or collection entries, so
    ''' the font list is the only way to set values from the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      'By design. Generally these are set on the component.
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      'By design. Generally these are set on the component.
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      'By design. Generally these are set on the component.
    End Sub
#End Region

  End Class
End Namespace
