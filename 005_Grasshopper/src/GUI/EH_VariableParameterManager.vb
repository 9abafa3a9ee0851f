' Shows a component's parameters as proxy rows in a panel and lets the user add new, named
' variable parameters. Each suggested name comes from the name constructor if one is set,
' otherwise from a trial parameter built by the owning component, otherwise from a placeholder.
' Side, Component and NameConstructor should be set before the form loads, because Load picks the
' first suggested name. New proxies are inserted at child index 0, so Proxies reverses the panel's
' collection to return them in the order they were added.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Partial Class EH_VariableParameterManager
    Inherits Form

    Private m_side As EH_VarParamSide
    Private m_owner As IEH_VarParamComponent
    Private m_name_constructor As EH_AutoParamNameConstructor

    Private Sub EH_VariableParameterManager_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

        'Bodge the size of the new parameter form.
        tblManager.RowStyles.Item(1).SizeType = SizeType.Absolute
        ' Fixes the new-name row to the textbox height plus an 8-pixel margin instead of letting
        ' it size itself.
        tblManager.RowStyles.Item(1).Height = txtNewName.Height + 8

        'Set the default parameter name.
        SetNextParameterName()
    End Sub

    Public Sub ClearParameters()
        pnlParams.Controls.Clear()
    End Sub
    ''' <summary>
    ''' Keeps the parameter's InstanceGuid so the proxy can be matched back to an existing
    ''' parameter.
    ''' </summary>
    Public Sub AddProxy(ByVal param As IEH_Param, ByVal bVariable As Boolean, ByVal bMutable As Boolean)
        Dim proxy As New EH_VariableParamProxy
        proxy.NickName = param.NickName
        proxy.ID = param.InstanceGuid
        proxy.Variable = bVariable
        proxy.Mutable = bMutable
        proxy.Dock = DockStyle.Top
        pnlParams.Controls.Add(proxy)
        ' Index 0 means that, with Top docking, the newest proxy is laid out below the earlier
        ' ones.
        pnlParams.Controls.SetChildIndex(proxy, 0)
    End Sub
    Public Sub AddProxy(ByVal sNickName As String, ByVal bVariable As Boolean, ByVal bMutable As Boolean)
        Dim proxy As New EH_VariableParamProxy
        ' Added by name only, so it carries Guid.Empty in place of an instance id.
        proxy.ID = Guid.Empty
        proxy.NickName = sNickName
        proxy.Variable = bVariable
        proxy.Mutable = bMutable
        proxy.Dock = DockStyle.Top
        pnlParams.Controls.Add(proxy)
        pnlParams.Controls.SetChildIndex(proxy, 0)
    End Sub

    Private Function NextParameterNameFromConstructor() As String

        If NameConstructor Is Nothing Then Return Nothing

        ' Restarts the sequence and takes candidates until one matches no proxy nickname under
        ' ordinal comparison. For example, with proxies "x" and "y" and candidates x, y, z, it
        ' returns "z". A null or empty candidate ends the search with Nothing.
        NameConstructor.ResetStack()
        While (True)
            Dim sName As String = NameConstructor.Next()
            If (String.IsNullOrEmpty(sName)) Then Return Nothing

            Dim bAvailable As Boolean = True
            ' Assumes every child of the panel is an EH_VariableParamProxy.
            For Each p As EH_VariableParamProxy In pnlParams.Controls
                If p.NickName.Equals(sName, StringComparison.Ordinal) Then
                    bAvailable = False
                    Exit For
                End If
            Next
            If (bAvailable) Then Return sName
        End While
    End Function

    Private Sub SetNextParameterName()
        Dim sName As String = NextParameterNameFromConstructor()
        If Not String.IsNullOrEmpty(sName) Then
            txtNewName.Text = sName
            txtNewName.Enabled = True
            Return
        End If

        If Component IsNot Nothing Then
            ' The trial parameter is requested at index equal to the current proxy count, which is
            ' the slot a new one would fill.
            Dim oArgs As New EH_VarParamEventArgs(Nothing, Side, pnlParams.Controls.Count)
            Dim oParam As IEH_Param = Component.ConstructVariable(oArgs)

            If oParam IsNot Nothing AndAlso (Not String.IsNullOrEmpty(oParam.NickName)) Then
                txtNewName.Text = oParam.NickName
                ' A fixed nickname disables the textbox, and lblAdd_Click then adds that proxy as
                ' not mutable.
                txtNewName.Enabled = oParam.MutableNickName
                Return
            End If
        End If

        txtNewName.Text = "<name>"
        txtNewName.Enabled = True
    End Sub


    Private Sub lblAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblAdd.Click
        If String.IsNullOrEmpty(txtNewName.Text) Then Return
        ' The textbox's Enabled state doubles as the new proxy's mutability.
        AddProxy(txtNewName.Text, True, txtNewName.Enabled)
        SetNextParameterName()
    End Sub

    Private Sub txtNewName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtNewName.TextChanged
        If txtNewName.Text.Length = 0 Then
            lblAdd.Enabled = False
        Else
            lblAdd.Enabled = True
        End If
    End Sub

    Private Sub txtNewName_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtNewName.KeyDown
        Select Case e.KeyCode
            Case Keys.Return
                ' Enter reuses the Add path, including its empty-name check.
                lblAdd_Click(lblAdd, e)
        End Select
    End Sub

    Public Property Side() As EH_VarParamSide
        Get
            Return m_side
        End Get
        Set(ByVal value As EH_VarParamSide)
            m_side = value
        End Set
    End Property
    Public Property Component() As IEH_VarParamComponent
        Get
            Return m_owner
        End Get
        Set(ByVal value As IEH_VarParamComponent)
            m_owner = value
        End Set
    End Property
    Public Property NameConstructor() As EH_AutoParamNameConstructor
        Get
            Return m_name_constructor
        End Get
        Set(ByVal value As EH_AutoParamNameConstructor)
            m_name_constructor = value
        End Set
    End Property
    Public ReadOnly Property Proxies() As List(Of EH_VariableParamProxy)
        Get
            Dim list As New List(Of EH_VariableParamProxy)
            For Each proxy As EH_VariableParamProxy In pnlParams.Controls
                list.Add(proxy)
            Next
            ' The panel holds the newest proxy first, so reversing restores the order in which
            ' they were added.
            list.Reverse()
            Return list
        End Get
    End Property
End Class
End Namespace
