' A Windows Forms dialog that shows one side of a component's variable parameters as a stack of
' proxy controls and lets the user add new ones by name. Callers set Side, Component and,
' optionally, NameConstructor, then fill the list with AddProxy before the form loads. On load,
' and after every add, the name box is seeded with a suggested nickname. Each new proxy is moved
' to child index 0, so the panel's Controls collection holds proxies newest first, and Proxies
' reverses that back into the order they were added.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
''' <summary>
''' Represents the Variable Parameter Manager interface.
''' </summary>
Partial Public Class GH_VariableParameterManager
  Inherits Form

#Region " Fields "

  ''' <summary>Which side of the owning object we're going to be messing with.</summary>
  Private m_side As GH_VarParamSide
  ''' <summary>Which component owns this variable parameter manager?</summary>
  Private m_owner As IGH_VarParamComponent = Nothing
  ''' <summary>Which name constructor will be used to create new names.</summary>
  Private m_name_constructor As IGH_ParamNameConstructor = Nothing

#End Region

#Region " Private Methods "

  Private Sub GH_VariableParameterManager_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

    ' Pins row 1 to the text box height plus 8 pixels, so the name entry row keeps a fixed size
    ' when the form is resized.
    tblManager.RowStyles(1).SizeType = SizeType.Absolute
    tblManager.RowStyles(1).Height = txtNewName.Height + 8

    ' Runs at load time so that Side, Component and NameConstructor, set before the form is shown,
    ' are all used for the first suggestion.
    SetNextParameterName()

  End Sub

#End Region

#Region " Constructor "

  Public Sub New()
    Me.InitializeComponent()
  End Sub

#End Region

#Region " Public Properties "
  Public Sub ClearParameters()
    Me.pnlParams.Controls.Clear()
  End Sub
  Public Sub AddProxy(param As IGH_Param, bVariable As Boolean, bMutable As Boolean)
    Dim new_proxy As New GH_VariableParamProxy()
    new_proxy.NickName = param.NickName
    new_proxy.ID = param.InstanceGuid
    new_proxy.Variable = bVariable
    new_proxy.Mutable = bMutable
    new_proxy.Dock = DockStyle.Top

    pnlParams.Controls.Add(new_proxy)
    ' Index 0 puts the newest proxy at the front of Controls, so enumeration runs newest first.
    pnlParams.Controls.SetChildIndex(new_proxy, 0)
  End Sub
  Public Sub AddProxy(ByVal sNickName As String, bVariable As Boolean, bMutable As Boolean)
    Dim new_proxy As New GH_VariableParamProxy()
    ' Guid.Empty marks a proxy that no existing parameter backs yet.
    new_proxy.ID = Guid.Empty
    new_proxy.NickName = sNickName
    new_proxy.Variable = bVariable
    new_proxy.Mutable = bMutable
    new_proxy.Dock = DockStyle.Top

    pnlParams.Controls.Add(new_proxy)
    pnlParams.Controls.SetChildIndex(new_proxy, 0)
  End Sub
#End Region

#Region " Private Properties "

  Private Function NextParameterNameFromConstructor() As String
    If NameConstructor Is Nothing Then Return Nothing

    ' Reset restarts the sequence, so the first unused name is found again each time. For example,
    ' with proxies "x" and "y" and a constructor yielding x, y, z, the result is z.
    NameConstructor.Reset()

    Dim nick As String
    Dim unique As Boolean
    Do
      nick = NameConstructor.Next()
      ' A null or empty name ends the search with Nothing, which lets SetNextParameterName fall
      ' back to the component.
      If String.IsNullOrEmpty(nick) Then Return Nothing

      unique = True
      ' The comparison is ordinal and case sensitive, and every control in the panel is treated as
      ' a proxy.
      For Each proxy As GH_VariableParamProxy In Me.pnlParams.Controls
        If proxy.NickName.Equals(nick, StringComparison.Ordinal) Then
          unique = False
          Exit For
        End If
      Next
    Loop Until unique

    Return nick
  End Function

  Private Sub SetNextParameterName()
    ' Suggestions are tried in order: the name constructor, then the component's own new
    ' parameter, then a fixed placeholder.
    Dim next_name_constructor As String = NextParameterNameFromConstructor()
    If Not String.IsNullOrEmpty(next_name_constructor) Then
      Me.txtNewName.Text = next_name_constructor
      Me.txtNewName.Enabled = True
      Return
    End If

    If Component IsNot Nothing Then
      ' The index passed is the current proxy count, which is the position just after the existing
      ' proxies.
      Dim e As New GH_VarParamEventArgs(Nothing, Me.Side, Me.pnlParams.Controls.Count)
      Dim pVariable As IGH_Param = Component.ConstructVariable(e)

      If pVariable IsNot Nothing AndAlso Not String.IsNullOrEmpty(pVariable.NickName) Then
        Me.txtNewName.Text = pVariable.NickName
        ' If the component's nickname is fixed, the box is locked so the user cannot change it.
        Me.txtNewName.Enabled = pVariable.MutableNickName
        Return
      End If
    End If

    Me.txtNewName.Text = "<name>"
    Me.txtNewName.Enabled = True
  End Sub

  Private Sub lblAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAdd.Click
    If Not String.IsNullOrEmpty(txtNewName.Text) Then
      ' The box's Enabled state becomes the proxy's Mutable flag, so a locked suggested name
      ' produces an immutable proxy.
      AddProxy(Me.txtNewName.Text, True, Me.txtNewName.Enabled)
      SetNextParameterName()
    End If
  End Sub

  Private Sub txtNewName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewName.TextChanged
    ' An empty name disables Add, which matches the emptiness check in lblAdd_Click.
    If Me.txtNewName.Text.Length = 0 Then
      Me.lblAdd.Enabled = False
    Else
      Me.lblAdd.Enabled = True
    End If
  End Sub
  Private Sub txtNewName_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtNewName.KeyDown
    Select Case e.KeyCode
      Case Keys.Enter
        ' Pressing Enter goes through the same path as clicking Add.
        lblAdd_Click(lblAdd, e)
    End Select
  End Sub

  ''' <summary>
  ''' Gets or sets the side of the component that is being managed.
  ''' </summary>
  Public Property Side() As GH_VarParamSide
    Get
      Return Me.m_side
    End Get
    Set(ByVal value As GH_VarParamSide)
      Me.m_side = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the Variable Parameter component.
  ''' </summary>
  Public Property Component() As IGH_VarParamComponent
    Get
      Return Me.m_owner
    End Get
    Set(ByVal value As IGH_VarParamComponent)
      Me.m_owner = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the optional Name Constructor.
  ''' </summary>
  Public Property NameConstructor As IGH_ParamNameConstructor
    Get
      Return Me.m_name_constructor
    End Get
    Set(value As IGH_ParamNameConstructor)
      Me.m_name_constructor = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the list of parameter proxy controls found on this Variable Parameter Manager.
  ''' </summary>
  Public ReadOnly Property Proxies() As List(Of GH_VariableParamProxy)
    Get
      Dim list As New List(Of GH_VariableParamProxy)
      For Each proxy As GH_VariableParamProxy In Me.pnlParams.Controls
        list.Add(proxy)
      Next
      ' Reversing undoes the index-0 insertion, so the list comes back in the order the proxies
      ' were added.
      list.Reverse()

      Return list
    End Get
  End Property

#End Region

End Class
End Namespace
