' Provides the abstract base for remote-panel entries that are linked to a document object through
' an owner id. A right click outside edit mode builds a fresh context menu from the Owner's menu
' items and shows it at the cursor.
Namespace Grasshopper.GUI.RemotePanel
  Public MustInherit Class GH_RCP_UI_Node
    Inherits Grasshopper.GUI.RemotePanel.GH_RCP_UI_Element
    Private m_owner_id As Guid = Guid.Empty
    Private m_menu As Windows.Forms.ContextMenuStrip = Nothing

    Public MustOverride ReadOnly Property Owner As Kernel.IGH_DocumentObject

    Protected Sub New(ByVal frontend As IGH_RCP_ParentControl, ByVal owner_id As Guid)
      MyBase.New(frontend)
      Me.m_owner_id = owner_id
    End Sub

    Public ReadOnly Property OwnerID As Guid
      Get
        Return m_owner_id
      End Get
    End Property

    ''' <summary>
    ''' Any previous menu is disposed before a new one is built. An empty menu is disposed and
    ''' Ignore is returned. A missing Owner, or any other click, falls through to the base class.
    ''' </summary>
    Public Overrides Function RespondToMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
      If (Me.FrontEnd.EditMode = False AndAlso e.Button = Windows.Forms.MouseButtons.Right) Then
        If (Me.Owner IsNot Nothing) Then
          If (m_menu IsNot Nothing) Then m_menu.Dispose()
          m_menu = New Windows.Forms.ContextMenuStrip
          Dim menu As Windows.Forms.ContextMenuStrip = m_menu
          Me.Owner.AppendMenuItems(menu)
          If (menu.Items.Count = 0) Then
            menu.Dispose()
            m_menu = Nothing
            Return Canvas.GH_ObjectResponse.Ignore
          End If
          menu.Show(Windows.Forms.Cursor.Position)
          Return Canvas.GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseClick(e)
    End Function


  End Class
End Namespace
