Imports System.IO

Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_DocumentPropertiesEditor

#Region " Document Properties "

    ''' <summary>
    ''' Holds the properties object under edit; every handler shares it, and it is assigned only in
    ''' SetDocumentProperties.
    ''' </summary>
    Protected m_ActiveProperties As GH_DocumentProperties

    Private Sub GH_DocumentPropertiesEditor_Load(sender As Object, e As EventArgs) Handles Me.Load
        GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    Private Sub GH_DocumentPropertiesEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Setting DialogResult on a modally shown form closes it, so Escape dismisses the dialog
        ' as Cancel.
        If e.KeyCode = Keys.Escape Then DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Public Sub SetDocumentProperties(Props As GH_DocumentProperties)
        m_ActiveProperties = Props

        Me.Text = String.Format("Properties for {0}", Props.ProjectFileName)

        txtProjectName.Text = Props.ProjectFileName
        txtDate.Text = String.Format("{0} {1}", Props.Date.ToLongDateString, Props.Date.ToShortTimeString)
        txtCopyright.Text = Props.CopyRight
        txtDescription.Text = Props.Description
        ' If this changes the value, it raises CheckStateChanged, which writes the same value back
        ' because m_ActiveProperties is already assigned above.
        chkBoxKeepOpen.Checked = Props.KeepOpen
        ReloadRevisionList()
        UpdateIconControl()
    End Sub

    Public Sub UpdateIconControl()
        ' The old image is detached from the control before it is disposed, so the PictureBox
        ' never paints a disposed image. A new bitmap is requested at the preview's size, and when
        ' IconBitmap returns Nothing the preview stays empty.
        Dim oldimage As Image = _iconPreview.Image
        _iconPreview.Image = Nothing
        If oldimage IsNot Nothing Then oldimage.Dispose()

        Dim newimage As Image = m_ActiveProperties.IconBitmap(_iconPreview.Size)
        If newimage IsNot Nothing Then
            _iconPreview.Image = newimage
        End If
    End Sub

    Private Sub ReloadRevisionList()
        ' Items hold the GH_Revision objects themselves, so the selection handler and btnOK cast
        ' them back directly.
        lstRevisions.Items.Clear()
        For Each rev As GH_Revision In m_ActiveProperties.Revisions
            lstRevisions.Items.Add(rev)
        Next
    End Sub

    Private Sub lstRevisions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstRevisions.SelectedIndexChanged
        If lstRevisions.SelectedItem Is Nothing Then
            txtRevisionTag.Text = ""
        Else
            Dim rev As GH_Revision = CType(lstRevisions.SelectedItem, GH_Revision)
            txtRevisionTag.Text = rev.Description
        End If
    End Sub

    Private Sub lstRevisions_KeyDown(sender As Object, e As KeyEventArgs) Handles lstRevisions.KeyDown
        ' Delete or Backspace asks for confirmation; only a Yes answer removes the revision, while
        ' No or Cancel leave it in place.
        If lstRevisions.SelectedItem Is Nothing Then Exit Sub

        Select Case e.KeyCode
            Case Keys.Delete, Keys.Back
                Dim msg As String = "Are you sure you want to delete" & Environment.NewLine & "the selected revision tag?"
                Dim rc As MsgBoxResult = MsgBox(msg, MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, "Grasshopper Revision Manager")
                If rc = MsgBoxResult.Yes Then
                    m_ActiveProperties.Revisions.Remove(CType(lstRevisions.SelectedItem, GH_Revision))
                    ReloadRevisionList()
                End If
        End Select
    End Sub

    Private Sub btnAddRevision_Click(sender As Object, e As EventArgs) Handles btnAddRevision.Click
        ' The new revision's date comes from its constructor and is only displayed in the editor
        ' label. The revision is added only when the editor returns OK, taking its description
        ' from the editor text.
        Dim rev As New GH_Revision()
        Using rev_ed As New GH_RevisionEditor

        rev_ed.lblDate.Text = String.Format("Date: {0} {1}", rev.Date.ToLongDateString, rev.Date.ToShortTimeString)
        rev_ed.txtRevision.Text = "<Enter revision information here…>"

        GH_WindowsFormUtil.CenterFormOnCursor(rev_ed, True)
        Dim rc As DialogResult = rev_ed.ShowDialog(Me)
        If rc = Windows.Forms.DialogResult.OK Then
            rev.Description = rev_ed.txtRevision.Text
            m_ActiveProperties.Revisions.Add(rev)
            ReloadRevisionList()
        End If
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        m_ActiveProperties.ProjectFileName = txtProjectName.Text
        m_ActiveProperties.CopyRight = txtCopyright.Text
        m_ActiveProperties.Description = txtDescription.Text
        m_ActiveProperties.KeepOpen = chkBoxKeepOpen.Checked
        ' Revisions is cleared and refilled from the list box in list order; clearing first keeps
        ' the same objects from being added twice.
        m_ActiveProperties.Revisions.Clear()

        For Each o As Object In lstRevisions.Items
            Dim rev As GH_Revision = CType(o, GH_Revision)
            m_ActiveProperties.Revisions.Add(rev)
        Next

        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub IconSetButtonClick(sender As Object, e As EventArgs) Handles _iconSetButton.Click
        Dim opendlg As New OpenFileDialog()
        opendlg.Title = "Browse for Icon files"
        opendlg.Filter = "All Image Files|*.bmp;*.png;*.jpg;*.jpeg;*.svg|Scalable Vector Graphics (*.svg)|*.svg|Portable Network Graphics (*.png)|*.png|Windows Bitmap Graphics (*.bmp)|*.bmp|JPEG images (*.jpg)|*.jpg;*.jpeg"

        Dim rc As DialogResult = opendlg.ShowDialog(Me)
        If rc = Windows.Forms.DialogResult.OK Then
            Try
                Dim iconData As String = String.Empty
                ' An SVG file is stored as its raw text, and any other file as the Base64 encoding
                ' of its bytes. If reading throws, the exception is caught before IconImageData is
                ' assigned, so the previous icon and preview remain.
                If opendlg.FileName.EndsWith("svg", StringComparison.OrdinalIgnoreCase) Then
                    iconData = IO.File.ReadAllText(opendlg.FileName)
                Else
                    iconData = Convert.ToBase64String(IO.File.ReadAllBytes(opendlg.FileName))
                End If
                m_ActiveProperties.IconImageData = iconData

                UpdateIconControl()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub IconDeleteButtonClick(sender As Object, e As EventArgs) Handles _iconDeleteButton.Click
        ' An empty string clears the stored icon, and the preview is then refreshed from it.
        m_ActiveProperties.IconImageData = String.Empty
        UpdateIconControl()
    End Sub

    Private Sub chkBoxKeepOpen_CheckStateChanged(sender As Object, e As EventArgs) Handles chkBoxKeepOpen.CheckStateChanged
        ' The null check covers check-state changes raised before SetDocumentProperties has
        ' assigned a properties object.
        If m_ActiveProperties IsNot Nothing Then
            Dim chkBoxSender As CheckBox = TryCast(sender, CheckBox)
            If chkBoxSender IsNot Nothing Then
                m_ActiveProperties.KeepOpen = chkBoxSender.Checked
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
