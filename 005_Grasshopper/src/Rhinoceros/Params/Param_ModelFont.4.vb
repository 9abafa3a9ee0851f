' Provides a Grasshopper parameter for Rhino model fonts. Its persistent data can be set by typing
' an installed family name at the Rhino command line, or by picking from a multi-select list of
' installed fonts in the context menu. RefreshList rebuilds the list each time the menu is built,
' and ListBox_DrawItem renders each name in its own typeface. Every selection change replaces the
' whole persistent set and expires the solution.
Imports Grasshopper.Kernel
Imports Rhino.DocObjects
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Rhino

Namespace Grasshopper.Rhinoceros.Params
  ''' <summary>
  ''' Represents a Rhino font parameter that can display a user interface for Font selection.
  ''' </summary>
  Public Class Param_ModelFont
    Inherits GH_PersistentParam(Of GH_ModelFont)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{91cba8ac-25ed-4ce5-9c14-59e806e573eb}")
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
    ''' <summary>
    ''' Creates a new instance of the Font parameter.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Font", "Font", "Contains a collection of fonts", "Params", "Fonts"))
    End Sub
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelFont
      ' TryCast yields Nothing for anything but a Rhino Font; a Font is turned into a GH_ModelFont
      ' by implicit conversion on return.
      Return TryCast(data, Font)
    End Function
    ''' <summary>
    ''' Empty input, a non-string result, or a name matching no installed FamilyName all return
    ''' cancel and leave value unchanged.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelFont) As GH_GetterResult
      Dim gs As New GetString()
      gs.SetCommandPrompt($"{TypeName} Family Name")
      gs.AcceptNothing(True)
      Dim rc = gs.Get()
      If rc = GetResult.String Then
        Dim faceName = gs.StringResult()
        If Font.InstalledFonts().Any(Function(x) x.FamilyName = faceName) Then
          value = New GH_ModelFont(faceName)
          Return GH_GetterResult.success
        End If
      End If
      Return GH_GetterResult.cancel
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelFont)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list is offered only when nothing is wired into the parameter and a Rhino document is
      ' active; otherwise no menu item is added.
      If Me.SourceCount = 0 AndAlso Instances.ActiveRhinoDoc IsNot Nothing Then
        'Create the menu
        Dim item As New ToolStripMenuItem($"Set {"Fonts"}")

        'Create the input data list;
        Dim list As New ListBox()
        list.DisplayMember = "DisplayName"
        list.BorderStyle = BorderStyle.FixedSingle
        list.Width = CInt(200 * GH_GraphicsUtil.UiScale)
        list.Height = CInt(200 * GH_GraphicsUtil.UiScale)
        list.SelectionMode = SelectionMode.MultiExtended
        list.Sorted = True
        ' Owner drawing lets each name appear in its own typeface; the 8 extra pixels of item
        ' height leave room for fonts taller than the list's own font.
        list.DrawMode = DrawMode.OwnerDrawFixed
        list.ItemHeight = list.Font.Height + 8
        AddHandler list.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        AddHandler list.DrawItem, AddressOf ListBox_DrawItem

        GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, list, Nothing, True, CInt(200 * GH_GraphicsUtil.UiScale), True)

        ' RefreshList removes and re-adds the handler attached above, so the handler ends up
        ' attached once.
        RefreshList(list)

        Return item
      Else
        Return Nothing
      End If
    End Function


    ''' <summary>
    ''' The selection handler is detached while items are reloaded and persistent values are
    ''' reselected. This keeps these programmatic selections from clearing persistent data,
    ''' recording undo or expiring the solution.
    ''' </summary>
    Private Sub RefreshList(listBox As ListBox)
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "DisplayName"
      listBox.Items.Clear()
      listBox.Items.AddRange(GH_ModelFont.InstalledFonts.ToArray)

      'Run through all persistent values and select them in the list, if they are contained in the list;
      For Each value As GH_ModelFont In Me.PersistentData.OfType(Of GH_ModelFont)()
        listBox.SelectedItems.Add(value)
      Next
      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf Me.ListBox_SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Rebuilds persistent data from the whole current selection, not just the item that changed;
    ''' undo is recorded before clearing so it restores the prior set of fonts.
    ''' </summary>
    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        Me.RecordPersistentDataEvent($"Set: {NickName}")
        Me.PersistentData.Clear()
        Me.PersistentData.AppendRange(listBox.SelectedItems.OfType(Of GH_ModelFont))
        Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
        Me.ExpireSolution(True)
      End If
    End Sub
    ''' <summary>
    ''' Symbol fonts, or any exception while building or drawing with the entry's own font, fall
    ''' back to drawing the name in the list's font so it stays readable. The Return inside the
    ''' Using blocks still disposes the temporary font and the brush.
    ''' </summary>
    Private Sub ListBox_DrawItem(sender As Object, e As DrawItemEventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox IsNot Nothing Then
        e.DrawBackground()

        Dim gh_font = TryCast(listBox.Items(e.Index), GH_ModelFont)
        Dim gh_font_name = listBox.GetItemText(gh_font)

        Using b As New SolidBrush(e.ForeColor)
          Try
            Using font = ToSystemDrawingFont(gh_font.Value, e.Font.SizeInPoints)
              'Skip poorly behaving Symbol fonts like Wingdings (GDI name "Wingdings").
              If Not gh_font.Value.IsSymbolFont AndAlso font.GdiCharSet <> 2 Then
                e.Graphics.DrawString(gh_font_name, font, b, e.Bounds.X, e.Bounds.Y)
                Return
              End If
            End Using
          Catch ex As Exception
          End Try
          e.Graphics.DrawString(gh_font_name, e.Font, b, e.Bounds.X, e.Bounds.Y)
        End Using
      End If
    End Sub
    ''' <summary>
    ''' The caller owns and disposes the returned GDI+ font.
    ''' </summary>
    Private Shared Function ToSystemDrawingFont(font As Font, emSize As Single) As System.Drawing.Font
      Return New System.Drawing.Font(font.LogfontName, emSize)
    End Function

    ''' <summary>
    ''' These empty overrides add no prompt or collection-management entries to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub

    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class
End Namespace
