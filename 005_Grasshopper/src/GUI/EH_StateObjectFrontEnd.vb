' A list row that displays a definition object's icon, nickname and name, and whose include
' checkbox and background colour follow that object's selection state. SetupObject must run before
' Target or Selected report anything.
Namespace Grasshopper.GUI
Public Class EH_StateObjectFrontEnd
    Private m_obj As Kernel.IEH_DefinitionObject 

    Public Sub SetupObject(ByVal obj As Kernel.IEH_DefinitionObject)
        ' The object is stored before Selected is read below, because Selected reads m_obj and
        ' would otherwise report False.
        m_obj = obj

        lblIcon.Image = obj.Icon_24x24
        lblName.Text = obj.NickName
        lblType.Text = obj.Name 

        ' Only the colour and the checkbox follow selection at setup; later clicks on the checkbox
        ' leave the background unchanged.
        If (Me.Selected) Then
            tblContent.BackColor = System.Drawing.Color.FromArgb(175, 230, 110) 
            Me.Include = True
        Else
            tblContent.BackColor = System.Drawing.Color.White 
            Me.Include = False
        End If
    End Sub
    Public ReadOnly Property Target() As Kernel.IEH_DefinitionObject
        Get
            Return m_obj
        End Get
    End Property
    Public ReadOnly Property Selected() As Boolean
        Get
            ' Until SetupObject has run, the row reports itself as not selected.
            If (m_obj Is Nothing) Then Return False
            Return m_obj.Attributes.Selected
        End Get
    End Property
    Public Property Include() As Boolean
        Get
            Return Me.chkInclude.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.chkInclude.Checked = value
        End Set
    End Property
End Class
End Namespace
