' A settings panel that shows the seven default author fields held by CentralSettings in text
' boxes and keeps both sides in step. On load the boxes are filled from CentralSettings, and then
' the control subscribes to each author change event so outside edits refresh the boxes. Typing in
' a box writes its text straight back to the matching setting. The subscriptions are removed when
' the window handle is destroyed.
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI.SettingsControls
''' <summary>
''' Settings tab for default author information.
''' </summary>
Public Class GH_AuthorSettings_FrontEnd

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The panel itself cannot take focus, so focus lands on the text boxes it contains.
        Me.SetStyle(ControlStyles.Selectable, False)
    End Sub

    Private Sub GH_AuthorSettings_FrontEnd_Load(sender As Object, e As EventArgs) _
        Handles Me.Load
        ' The boxes are filled before the handlers are attached, so they show the current values
        ' even if no change event ever fires.
        AuthorDataChanged()
        AddHandler CentralSettings.AuthorNameChanged, AddressOf AuthorDataChanged
        AddHandler CentralSettings.AuthorCompanyChanged, AddressOf AuthorDataChanged
        AddHandler CentralSettings.AuthorCopyrightChanged, AddressOf AuthorDataChanged
        AddHandler CentralSettings.AuthorAddressChanged, AddressOf AuthorDataChanged
        AddHandler CentralSettings.AuthorWebsiteChanged, AddressOf AuthorDataChanged
        AddHandler CentralSettings.AuthorEMailChanged, AddressOf AuthorDataChanged
        AddHandler CentralSettings.AuthorPhoneChanged, AddressOf AuthorDataChanged
    End Sub

    Private Sub GH_AuthorSettings_FrontEnd_HandleDestroyed(sender As Object, e As EventArgs) _
        Handles Me.HandleDestroyed
        ' Without this removal, CentralSettings would keep calling AuthorDataChanged on a control
        ' whose handle is gone.
        RemoveHandler CentralSettings.AuthorNameChanged, AddressOf AuthorDataChanged
        RemoveHandler CentralSettings.AuthorCompanyChanged, AddressOf AuthorDataChanged
        RemoveHandler CentralSettings.AuthorCopyrightChanged, AddressOf AuthorDataChanged
        RemoveHandler CentralSettings.AuthorAddressChanged, AddressOf AuthorDataChanged
        RemoveHandler CentralSettings.AuthorWebsiteChanged, AddressOf AuthorDataChanged
        RemoveHandler CentralSettings.AuthorEMailChanged, AddressOf AuthorDataChanged
        RemoveHandler CentralSettings.AuthorPhoneChanged, AddressOf AuthorDataChanged
    End Sub

    ''' <summary>
    ''' All seven boxes are rewritten whenever any single field changes. Setting Text can raise the
    ''' TextChanged handlers below, which write the same value back into CentralSettings.
    ''' </summary>
    Private Sub AuthorDataChanged()
        Me.NameBox.Text = CentralSettings.AuthorName
        Me.CompanyBox.Text = CentralSettings.AuthorCompany
        Me.CopyrightBox.Text = CentralSettings.AuthorCopyright
        Me.AddressBox.Text = CentralSettings.AuthorAddress
        Me.WebsiteBox.Text = CentralSettings.AuthorWebsite
        Me.EmailBox.Text = CentralSettings.AuthorEMail
        Me.PhoneBox.Text = CentralSettings.AuthorPhone
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs) _
        Handles NameBox.KeyDown, CompanyBox.KeyDown, EmailBox.KeyDown, WebsiteBox.KeyDown, PhoneBox.KeyDown, AddressBox.KeyDown, CopyrightBox.KeyDown
        ' Tab moves focus forward through tab stops, including nested controls, and wraps from the
        ' last box to the first.
        If e.KeyCode = Keys.Tab Then Me.SelectNextControl(sender, True, True, True, True)
    End Sub

    ''' <summary>
    ''' Each keystroke stores the box's full text with no validation, and an emptied box stores an
    ''' empty string.
    ''' </summary>
    Private Sub NameBox_TextChanged(sender As Object, e As EventArgs) _
        Handles NameBox.TextChanged
        CentralSettings.AuthorName = NameBox.Text
    End Sub

    Private Sub CompanyBox_TextChanged(sender As Object, e As EventArgs) _
        Handles CompanyBox.TextChanged
        CentralSettings.AuthorCompany = CompanyBox.Text
    End Sub

    Private Sub copyrightBox_TextChanged(sender As Object, e As EventArgs) _
        Handles CopyrightBox.TextChanged
        CentralSettings.AuthorCopyright = CopyrightBox.Text
    End Sub

    Private Sub AddressBox_TextChanged(sender As Object, e As EventArgs) _
        Handles AddressBox.TextChanged
        CentralSettings.AuthorAddress = AddressBox.Text
    End Sub

    Private Sub WebsiteBox_TextChanged(sender As Object, e As EventArgs) _
        Handles WebsiteBox.TextChanged
        CentralSettings.AuthorWebsite = WebsiteBox.Text
    End Sub

    Private Sub EmailBox_TextChanged(sender As Object, e As EventArgs) _
        Handles EmailBox.TextChanged
        CentralSettings.AuthorEMail = EmailBox.Text
    End Sub

    Private Sub PhoneBox_TextChanged(sender As Object, e As EventArgs) _
        Handles PhoneBox.TextChanged
        CentralSettings.AuthorPhone = PhoneBox.Text
    End Sub

End Class
End Namespace
