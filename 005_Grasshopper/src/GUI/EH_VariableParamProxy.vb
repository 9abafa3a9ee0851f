' Holds the editable state of one script parameter: an id, a nickname, whether it is variable,
' whether its name may be edited, and whether it is marked deleted. That state is mirrored into a
' name text box, a delete label icon and a tooltip. Each property setter refreshes the controls
' through UpdateUI. Typing in the box writes the nickname back, and clicking the label toggles
' deletion for variable parameters only.
Namespace Grasshopper.GUI
Public Class EH_VariableParamProxy

  Protected m_id As System.Guid = System.Guid.Empty
  Protected m_nickname As String
  Protected m_variable As Boolean = False
  Protected m_mutable As Boolean = True
  Protected m_deleted As Boolean = False

  ''' <summary>
  ''' True while the id is still Guid.Empty, its initial value.
  ''' </summary>
  Public ReadOnly Property BlankID() As Boolean
    Get
      Return (m_id = System.Guid.Empty)
    End Get
  End Property
  Public Property ID() As System.Guid
    Get
      Return m_id
    End Get
    Set(ByVal value As System.Guid)
      m_id = value
    End Set
  End Property

  Public Property NickName() As String
    Get
      Return m_nickname
    End Get
    Set(ByVal value As String)
      m_nickname = value
      ' Setting txtName.Text raises TextChanged, which writes the same value back into m_nickname.
      Me.UpdateUI()
    End Set
  End Property
  Public Property Variable() As Boolean
    Get
      Return m_variable
    End Get
    Set(ByVal value As Boolean)
      m_variable = value
      Me.UpdateUI()
    End Set
  End Property
  Public Property Mutable() As Boolean
    Get
      Return m_mutable
    End Get
    Set(ByVal value As Boolean)
      m_mutable = value
      Me.UpdateUI()
    End Set
  End Property
  Public Property Deleted() As Boolean
    Get
      Return m_deleted
    End Get
    Set(ByVal value As Boolean)
      m_deleted = value
      Me.UpdateUI()
    End Set
  End Property

  ''' <summary>
  ''' Fixed parameters show a lock icon and ignore Deleted. A deleted variable parameter is
  ''' read-only whatever Mutable says.
  ''' </summary>
  Public Sub UpdateUI()
    Me.txtName.Text = m_nickname
    If Not Me.Variable Then
      Me.txtName.Enabled = Me.Mutable
      Me.lblDelete.Image = My.Resources.ScriptVariableLocked
    Else
      If Me.Deleted Then
        Me.txtName.Enabled = False
        Me.lblDelete.Image = My.Resources.Warning_16x16
      Else
        Me.txtName.Enabled = Me.Mutable
        Me.lblDelete.Image = My.Resources.Error_16x16
      End If
    End If

    If Me.Variable Then
      If Me.Deleted Then
        Me.ToolTip.SetToolTip(Me.lblDelete, "Undelete parameter")
      Else
        Me.ToolTip.SetToolTip(Me.lblDelete, "Delete parameter")
      End If
    Else
      Me.ToolTip.SetToolTip(Me.lblDelete, "Parameter is fixed")
    End If
  End Sub

  Private Sub lblDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDelete.Click
    ' Fixed parameters cannot be deleted. The field is toggled directly and then refreshed once.
    If Me.Variable = False Then Exit Sub
    m_deleted = Not m_deleted

    Me.UpdateUI()
  End Sub

  Private Sub txtName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
    m_nickname = Me.txtName.Text
  End Sub

End Class
End Namespace
