' Context menu strip that gives Enter to menu items implementing IGH_ToolstripItemKeyHandler. An
' item can implement it directly or through a hosted control, and items in open submenus are
' reached recursively. The menu consumes the key only when a handler asks to keep the menu open.
' On .NET Core under Windows it also adds a mnemonic fallback that clicks the single enabled
' top-level item whose text starts with the typed character.
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Canvas
  Class GH_CanvasMenuStrip
    Inherits ContextMenuStrip

#Region " Overrides "
    ''' <summary>
    ''' Override the command key handling procedure to allow
    ''' for proper toolstrip element interaction while hidden in an
    ''' override redirect panel.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef m As System.Windows.Forms.Message, keyData As Keys) As Boolean

      ' Enter is consumed only when a handler returns MaintainMenu. Ignored and CloseMenu fall
      ' through to the standard processing.
      If keyData = Keys.Enter AndAlso RespondToEnter() Then

        Return True
      End If

      Return MyBase.ProcessCmdKey(m, keyData)

    End Function
#End Region
#Region "Handle ENTER press "
    ''' <summary>
    ''' Walks the top-level items in order and stops at the first one that keeps the menu open.
    ''' </summary>
    Private Function RespondToEnter() As Boolean

      For Each item As ToolStripItem In Me.Items
        If RespondToEnter(item) Then Return True
      Next

      Return False

    End Function

    ''' <summary>
    ''' Checks in order: the item itself, then a control it hosts, then the children of its visible
    ''' dropdown. Ignored or CloseMenu from a handler returns False at once and skips the later
    ''' checks. Only an unlisted result value moves on to the next check.
    ''' </summary>
    Private Function RespondToEnter(item As ToolStripItem) As Boolean

      If TypeOf (item) Is IGH_ToolstripItemKeyHandler Then

        Select Case (CType(item, IGH_ToolstripItemKeyHandler)).RespondToEnter()

          Case GH_ToolstripItemKeyHandlerResult.Ignored

            Return False

          Case GH_ToolstripItemKeyHandlerResult.CloseMenu

            Return False

          Case GH_ToolstripItemKeyHandlerResult.MaintainMenu

            Return True

          Case Else
            Exit Select

        End Select

      End If


      Dim item_asControl = TryCast(item, ToolStripControlHost)
      If item_asControl IsNot Nothing AndAlso TypeOf (item_asControl.Control) Is IGH_ToolstripItemKeyHandler Then

        Select Case (CType(item_asControl.Control, IGH_ToolstripItemKeyHandler)).RespondToEnter()
          Case GH_ToolstripItemKeyHandlerResult.Ignored

            Return False

          Case GH_ToolstripItemKeyHandlerResult.CloseMenu

            Return False

          Case GH_ToolstripItemKeyHandlerResult.MaintainMenu

            Return True

          Case Else
            Exit Select

        End Select

      End If


      Dim item_asDropDownItem = TryCast(item, ToolStripDropDownItem)
      ' Only dropdowns that are currently visible are searched, so closed submenus never see
      ' Enter.
      If item_asDropDownItem IsNot Nothing AndAlso item_asDropDownItem.DropDown IsNot Nothing AndAlso item_asDropDownItem.DropDown.Visible Then
        For Each childItem As ToolStripItem In item_asDropDownItem.DropDownItems
          If RespondToEnter(childItem) Then Return True
        Next
      End If


      Return False

    End Function
#End Region
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
      ' Handles Alt+Something commands.
      ' This is the first mnemonic handler. 

      Dim ReturnValue As Boolean = MyBase.ProcessMnemonic(charCode)

      ' Runs only when the base handler found nothing. The query takes enabled top-level items
      ' without submenus whose text starts with the character, ignoring case. Take(2) fetches just
      ' enough to tell whether the match is unique.
      If Not ReturnValue AndAlso Rhino.Runtime.HostUtils.RunningInNetCore AndAlso Rhino.Runtime.HostUtils.RunningOnWindows Then

        ''Note - this fixes an issue on windows with .net6+ only
        Dim searchedItems As List(Of ToolStripMenuItem) = Me.Items.OfType(Of ToolStripMenuItem).Where(Function(r As ToolStripItem)

                                                                                                        If r.Enabled Then

                                                                                                          If TypeOf r Is ToolStripDropDownItem And (CType(r, ToolStripDropDownItem).HasDropDown) Then

                                                                                                            Return False
                                                                                                          End If

                                                                                                          If (r.Text Is Nothing) Then

                                                                                                            Return False

                                                                                                          End If

                                                                                                          Return r.Text.StartsWith(charCode, StringComparison.InvariantCultureIgnoreCase)

                                                                                                        End If
                                                                                                        Return False

                                                                                                      End Function).Take(2).ToList()

        ' One match is clicked. With "Copy" and "Cut" both starting with 'c', two matches are
        ' found, so nothing is clicked and False is returned.
        If searchedItems.Count = 1 Then

          searchedItems(0).PerformClick()

          Return True

        End If

      End If

      Return ReturnValue

    End Function

  End Class
End Namespace
