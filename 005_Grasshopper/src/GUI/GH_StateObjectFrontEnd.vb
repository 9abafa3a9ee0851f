' Shows one document object as a row with its 24x24 icon, nickname and name, plus an include
' checkbox. SetupObject stores the object, fills the labels, then tints the row and presets the
' checkbox from the object's selection state.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_StateObjectFrontEnd

    Private m_obj As IGH_DocumentObject

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Public Sub SetupObject(ByVal obj As IGH_DocumentObject)

        m_obj = obj
        lblIcon.Image = obj.Icon_24x24
        lblName.Text = obj.NickName
        lblType.Text = obj.Name

        ' Selected reads m_obj, so this test only works after the assignment above; a selected
        ' object starts green and ticked, any other white and unticked.
        If (Me.Selected) Then
            tblContent.BackColor = Drawing.Color.FromArgb(175, 230, 110)
            Me.Include = True
        Else
            tblContent.BackColor = Drawing.Color.White
            Me.Include = False
        End If

    End Sub

    Public ReadOnly Property Target() As IGH_DocumentObject
        Get
            Return m_obj
        End Get
    End Property
    Public ReadOnly Property Selected() As Boolean
        Get
            ' Before SetupObject runs there is no object, so the row reports itself unselected.
            If (m_obj Is Nothing) Then Return False
            Return m_obj.Attributes.Selected
        End Get
    End Property
    Public Property Include() As Boolean
        Get
            Return chkInclude.Checked
        End Get
        Set(ByVal value As Boolean)
            chkInclude.Checked = value
        End Set
    End Property

End Class
End Namespace
