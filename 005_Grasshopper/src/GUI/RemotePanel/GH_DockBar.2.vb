' Hosts the shared Remote Control Panel front end inside a dock bar and connects the bar's buttons
' to it. On load, the single panel instance held by GH_InstanceServer is docked to fill this
' control. The Document property reads and writes that panel's document directly, so the bar and
' the panel always point at the same document. Recompute starts a new solution on that document.
' Populate replaces the document's proxy with a complete one and then reloads the panel from it.
Imports Grasshopper.Kernel
Imports Microsoft.Win32

Namespace Grasshopper.GUI.RemotePanel
Partial Public Class GH_DockBar

#Region "DockBar Management"

  ''' <summary>
  ''' A new Guid is parsed from the same literal on every call, so the bar's identity stays constant
  ''' between calls and sessions.
  ''' </summary>
  Public Shared Function BarID() As System.Guid
    Return New System.Guid("{7F21A56A-5176-4ff2-8574-18C4ACC05703}")
  End Function

  Private Sub GH_RemoteCanvasDockBar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim upfront As GH_RCP_UI_FrontEnd = GH_InstanceServer.RCP_Panel
    upfront.Dock = DockStyle.Fill
    upfront.BorderStyle = BorderStyle.Fixed3D

    Controls.Add(upfront)
    ' Moving the panel to child index 0 makes WinForms dock it last, so its Fill takes only the
    ' space that the other docked controls leave.
    Controls.SetChildIndex(upfront, 0)

    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

  Public Property Document() As Kernel.GH_Document
    Get
      Return GH_InstanceServer.RCP_Panel.Document
    End Get
    Set(ByVal value As Kernel.GH_Document)
      GH_InstanceServer.RCP_Panel.Document = value
    End Set
  End Property

#End Region

#Region "User events"

  Private Sub btnRecompute_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles btnRecompute.Click
    ' Does nothing when the panel has no document.
    If (GH_InstanceServer.RCP_Panel.Document IsNot Nothing) Then GH_InstanceServer.RCP_Panel.Document.NewSolution(True)
  End Sub

  Private Sub btnPreviewSettings_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreviewSettings.DropDownOpening

  End Sub
  Private Sub btnNoPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoPreview.Click

  End Sub
  Private Sub btnWireframePreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWireframePreview.Click

  End Sub
  Private Sub btnShadedPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShadedPreview.Click

  End Sub

  Private Sub btnPopulate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPopulate.Click
    If (GH_InstanceServer.RCP_Panel.Document Is Nothing) Then
      MessageBox.Show("You can only populate the Remote Panel if a document is currently active")
      Exit Sub
    End If

    ' Confirmation is only asked when groups already exist; No, Cancel or closing the box all
    ' leave the layout untouched.
    If (GH_InstanceServer.RCP_Panel.Groups.Count > 0) Then
      Dim response As DialogResult = MessageBox.Show("Are you sure you want to discard the current layout?", "Populate Remote Panel", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
      If Not (response = Windows.Forms.DialogResult.Yes) Then Exit Sub
    End If

    ' The proxy must be stored on the document before LoadRCPProxyFromDocument runs, because that
    ' call reads it back from the document.
    GH_InstanceServer.RCP_Panel.Document.RCP_Proxy = GH_InstanceServer.RCP_Panel.Document.CreateCompleteProxy(True, True)
    GH_InstanceServer.RCP_Panel.LoadRCPProxyFromDocument()
  End Sub

#End Region

End Class
End Namespace
