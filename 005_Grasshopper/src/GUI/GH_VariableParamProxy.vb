' A user control that edits one parameter's nickname and its deleted state. The NickName,
' Variable, Mutable and Deleted setters each call UpdateUI, which redraws the text box, the icon
' label and its tooltip from the fields. Typing in the text box writes straight back to
' m_nickname. Clicking the icon toggles deletion, but only for variable parameters. The ID is
' never shown in the control, and BlankID only reports whether one has been assigned.
Imports Grasshopper.Kernel


Namespace Grasshopper.GUI
Public Partial Class GH_VariableParamProxy
    Inherits UserControl

    Public Sub New()
        InitializeComponent()

    End Sub

    Protected m_id As System.Guid = System.Guid.Empty
    Protected m_nickname As String
    Protected m_variable As Boolean = False
    Protected m_mutable As Boolean = True
    Protected m_deleted As Boolean = False


    ''' <summary>
    ''' True until an ID has been set, because m_id starts as Guid.Empty.
    ''' </summary>
    Public ReadOnly Property BlankID() As Boolean
        Get
            Return m_id = Guid.Empty
        End Get
    End Property
    Public Property ID() As System.Guid
        Get
            Return m_id
        End Get
        Set(ByVal value As Guid)
            m_id = value
        End Set
    End Property
    Public Property NickName() As String
        Get
            Return m_nickname
        End Get
        Set(ByVal value As String)
            m_nickname = value
            UpdateUI()
        End Set
    End Property
    Public Property Variable() As Boolean
        Get
            Return m_variable
        End Get
        Set(ByVal value As Boolean)
            m_variable = value
            UpdateUI()
        End Set
    End Property
    Public Property [Mutable]() As Boolean
        Get
            Return m_mutable
        End Get
        Set(ByVal value As Boolean)
            m_mutable = value
            UpdateUI()
        End Set
    End Property
    Public Property Deleted() As Boolean
        Get
            Return m_deleted
        End Get
        Set(ByVal value As Boolean)
            m_deleted = value
            UpdateUI()
        End Set
    End Property

    ''' <summary>
    ''' There are three visual states: fixed (the lock icon, with editing allowed per Mutable),
    ''' variable and deleted (a warning icon and a disabled name box), and variable and live (an
    ''' error icon that acts as the delete button, with editing allowed per Mutable).
    ''' </summary>
    Public Sub UpdateUI()

        ' Assigning Text raises TextChanged, which copies the same value back into m_nickname, so
        ' this round trip leaves the state unchanged.
        Me.txtName.Text = m_nickname

        If (Not Me.Variable) Then
            Me.txtName.Enabled = Me.Mutable
            Me.lblDelete.Image = My.Resources.Res_GUI.Locked_20x20

        Else
            If (Me.Deleted) Then
                Me.txtName.Enabled = False
                Me.lblDelete.Image = My.Resources.Res_SignalIcons.Warning_16x16
            Else
                Me.txtName.Enabled = Me.Mutable
                Me.lblDelete.Image = My.Resources.Res_SignalIcons.Error_16x16
            End If
        End If

        If (Me.Variable) Then
            If (Me.Deleted) Then
                Me.ToolTip.SetToolTip(Me.lblDelete, "Undelete parameter")
            Else
                Me.ToolTip.SetToolTip(Me.lblDelete, "Delete parameter")
            End If
        Else
            Me.ToolTip.SetToolTip(Me.lblDelete, "Parameter is fixed")
        End If


    End Sub


    Private Sub lblDelete_Click(sender As Object, e As System.EventArgs) Handles lblDelete.Click
        If (Me.Variable) Then
            ' This writes the field instead of the Deleted property, so UpdateUI runs only once,
            ' on the next line.
            Me.m_deleted = Not Me.m_deleted
            Me.UpdateUI()

        End If
    End Sub

    Private Sub txtName_TextChanged(sender As Object, e As System.EventArgs) Handles txtName.TextChanged
        ' This assigns the field and not NickName, whose setter would call UpdateUI and set
        ' txtName.Text again from inside its own TextChanged handler.
        Me.m_nickname = Me.txtName.Text
    End Sub
End Class
End Namespace
