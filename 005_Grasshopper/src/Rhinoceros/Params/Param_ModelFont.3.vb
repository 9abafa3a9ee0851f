' Holds font values for the Rhino model. A font is set in one of two ways: by typing a family name
' at the Rhino command prompt, which must match an installed font exactly, or by selecting
' installed fonts in a multi-select list in the menu. Each list entry is drawn in its own typeface
' when possible. Changing the selection replaces the persistent data and recomputes.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Params
  Public Class Param_ModelFont
    Inherits GH_PersistentParam(Of ModelFont)

#Region "Members"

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

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Font_24x24
      End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Font", "Font", "Contains a collection of fonts", "Params", "Fonts"))
    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Function PreferredCast(data As Object) As ModelFont
      ' Only a Rhino Font is taken, and it is converted to ModelFont by cast.
      Return CType(TryCast(data, Rhino.DocObjects.Font), ModelFont)
    End Function

#End Region

#Region "UI Methods"

    Protected Overrides Function Prompt_Singular(ByRef value As ModelFont) As GH_GetterResult
      Dim gs = New Rhino.Input.Custom.GetString
      gs.SetCommandPrompt(String.Format("{0} Family Name", TypeName))
      ' With AcceptNothing set, pressing Enter gives a result other than String, which cancels the
      ' prompt.
      gs.AcceptNothing(True)

      Dim rc = gs.Get()
      If rc <> Rhino.Input.GetResult.String Then
        Return GH_GetterResult.cancel
      End If

      Dim value_str = gs.StringResult
      ' The typed name must equal the family name of an installed font; otherwise nothing is set
      ' and the prompt cancels.
      If Rhino.DocObjects.Font.InstalledFonts.Any(Function(x) x.FamilyName = value_str) Then
        value = New ModelFont(value_str)
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function


    ''' <summary>
    ''' Multiple fonts can be picked only through the menu list.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelFont)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function


    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The list appears only when no wires feed the parameter and a Rhino document is active.
      If SourceCount <> 0 Then Return Nothing
      If Instances.ActiveRhinoDoc Is Nothing Then Return Nothing

      Dim item As New ToolStripMenuItem(String.Format("Set {0}", "Fonts"))

      Dim listBox As New ListBox() With {
        .DisplayMember = "DisplayName",
        .BorderStyle = BorderStyle.FixedSingle,
        .Width = CInt(200 * GH_GraphicsUtil.UiScale),
        .Height = CInt(200 * GH_GraphicsUtil.UiScale),
        .SelectionMode = SelectionMode.MultiExtended,
        .Sorted = True,
        .DrawMode = DrawMode.OwnerDrawFixed
      }
      With listBox
        ' Eight pixels added to the list font height leave room for each sample drawn in its own
        ' font.
        .ItemHeight = .Font.Height + 8
        AddHandler .SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
        AddHandler .DrawItem, AddressOf ListBox_DrawItem
      End With
      GH_DocumentObject.Menu_AppendCustomItem(item.DropDown, listBox, Nothing, True, CInt(200 * GH_GraphicsUtil.UiScale), True)
      RefreshList(listBox)

      Return item
    End Function

    Private Sub RefreshList(listBox As ListBox)
      ' Detaching the handler keeps the rebuild and the selection restore from rewriting
      ' PersistentData and expiring the solution.
      RemoveHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
      listBox.BeginUpdate()
      listBox.DisplayMember = "DisplayName"
      listBox.Items.Clear()

      listBox.Items.AddRange(ModelFont.InstalledFonts.ToArray)
      For Each item In PersistentData.OfType(Of ModelFont)()
        listBox.SelectedItems.Add(item)
      Next

      listBox.EndUpdate()
      AddHandler listBox.SelectedIndexChanged, AddressOf ListBox_SelectedIndexChanged
    End Sub

    Private Sub ListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      ' Records an undo step, then replaces the persistent data with every selected font and
      ' recomputes.
      RecordPersistentDataEvent(String.Format("Set: {0}", NickName))
      PersistentData.Clear()
      PersistentData.AppendRange(listBox.SelectedItems.OfType(Of ModelFont))
      OnObjectChanged(GH_ObjectEventType.PersistentData)

      ExpireSolution(True)
    End Sub

    Private Sub ListBox_DrawItem(sender As Object, e As DrawItemEventArgs)
      Dim listBox = TryCast(sender, ListBox)
      If listBox Is Nothing Then Return

      e.DrawBackground()

      Dim font = TryCast(listBox.Items(e.Index), ModelFont)
      Dim displayName As String = listBox.GetItemText(font)

      Using Brush As SolidBrush = New SolidBrush(e.ForeColor)

        Try
          ' Try drawing using sample
          Using drawingFont As System.Drawing.Font = ToSystemDrawingFont(font.Value, e.Font.SizeInPoints)
            ' Symbol fonts and fonts with GdiCharSet 2 skip the sample and fall through to the
            ' list font, as does any exception while creating the drawing font. Return exits once
            ' the sample is drawn, and the Using blocks still dispose of the font and brush.
            If Not font.Value.IsSymbolFont AndAlso drawingFont.GdiCharSet <> 2 Then
              e.Graphics.DrawString(displayName, drawingFont, Brush, e.Bounds.X, e.Bounds.Y)
              Return
            End If
          End Using
        Catch ex As Exception
          ' do nothing, will use list default font
        End Try
        ' Otherwise use drawing fallback
        e.Graphics.DrawString(displayName, e.Font, Brush, e.Bounds.X, e.Bounds.Y)
      End Using
    End Sub

    Private Shared Function ToSystemDrawingFont(font As Rhino.DocObjects.Font, emSize As Single) As System.Drawing.Font
      ' Only the family name and size carry over; weight and style do not.
      Return New System.Drawing.Font(font.FamilyName, emSize)
    End Function


    ''' <summary>
    ''' These empty overrides add no single-value prompt or collection items to this menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
    End Sub


    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

#End Region

  End Class
End Namespace
