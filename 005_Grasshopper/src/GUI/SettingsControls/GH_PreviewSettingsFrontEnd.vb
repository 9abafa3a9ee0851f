' Keeps a settings panel in step with two preview options, the global gumball preview flag and the
' active document's preview mesh type, and writes the user's choices back. On load it copies the
' current values into the controls, then subscribes to gumball changes, canvas document switches
' and the current document's settings changes. Destroying the handle removes the same
' subscriptions. When the canvas swaps documents, the settings subscription moves to the new
' document. The m_active flag keeps the control handlers from writing settings while the controls
' are first being filled.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_PreviewSettingsFrontEnd

    ''' <summary>
    ''' False until Load has finished syncing and subscribing, and false again once the handle is
    ''' destroyed; every CheckedChanged handler checks it before writing anything.
    ''' </summary>
    Private m_active As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The controls are synced while m_active is still false, so setting GumballCheck and the
    ''' radios here does not write the same values back into the settings.
    ''' </summary>
    Private Sub GH_PreviewSettingsFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load

        PreviewGumballsChanged()

        ' Passing Nothing is fine because DocumentSettingsChanged reads neither argument and
        ' fetches the state from the active canvas.
        DocumentSettingsChanged(Nothing, Nothing)

        AddHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged
        AddHandler Instances.ActiveCanvas.DocumentChanged, AddressOf CanvasDocumentChanged

        ' With no document open there is nothing to subscribe to yet; CanvasDocumentChanged
        ' attaches the handler once a document arrives.
        If (Instances.ActiveCanvas.IsDocument) Then
            AddHandler Instances.ActiveCanvas.Document.SettingsChanged, AddressOf DocumentSettingsChanged
        End If

        m_active = True
    End Sub

    ''' <summary>
    ''' CanvasDocumentChanged keeps the settings subscription on the current document, so unhooking
    ''' from whatever document is current now removes it.
    ''' </summary>
    Private Sub GH_PreviewSettingsFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed

        m_active = False

        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged
        RemoveHandler Instances.ActiveCanvas.DocumentChanged, AddressOf CanvasDocumentChanged

        If (Instances.ActiveCanvas.IsDocument) Then
            RemoveHandler Instances.ActiveCanvas.Document.SettingsChanged, AddressOf DocumentSettingsChanged
        End If
    End Sub

    Private Sub PreviewGumballsChanged()
        GumballCheck.Checked = CentralSettings.PreviewGumballs
    End Sub

    ''' <summary>
    ''' Moves the settings subscription from the old document to the new one; either side may be
    ''' Nothing when a document is opened or closed.
    ''' </summary>
    Private Sub CanvasDocumentChanged(sender As Object, e As GH_CanvasDocumentChangedEventArgs)
        If (e.OldDocument IsNot Nothing) Then
            RemoveHandler e.OldDocument.SettingsChanged, AddressOf DocumentSettingsChanged
        End If
        If (e.NewDocument IsNot Nothing) Then
            AddHandler e.NewDocument.SettingsChanged, AddressOf DocumentSettingsChanged
        End If

        ' The mesh type is stored per document, so the radios are disabled while the canvas has no
        ' document.
        NoMeshRadio.Enabled = Instances.ActiveCanvas.IsDocument
        CoarseMeshRadio.Enabled = Instances.ActiveCanvas.IsDocument
        SmoothMeshRadio.Enabled = Instances.ActiveCanvas.IsDocument
        RhinoMeshRadio.Enabled = Instances.ActiveCanvas.IsDocument
        CustomMeshRadio.Enabled = Instances.ActiveCanvas.IsDocument

        DocumentSettingsChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Checks the radio that matches the document's mesh type. With no document, or a value not
    ''' listed here, the current selection stays as it is.
    ''' </summary>
    Private Sub DocumentSettingsChanged(sender As Object, e As GH_DocSettingsEventArgs)
        If (Instances.ActiveCanvas.IsDocument = False) Then Return

        Select Case (Instances.ActiveCanvas.Document.PreviewMeshType)
            Case GH_PreviewMesh.None
                NoMeshRadio.Checked = True
            Case GH_PreviewMesh.LowQuality
                CoarseMeshRadio.Checked = True
            Case GH_PreviewMesh.HighQuality
                SmoothMeshRadio.Checked = True
            Case GH_PreviewMesh.Document
                RhinoMeshRadio.Checked = True
            Case GH_PreviewMesh.Custom
                CustomMeshRadio.Checked = True
            Case Else
                Return
        End Select

    End Sub

    ''' <summary>
    ''' This handler runs during Load too; m_active stops that first sync from writing back to
    ''' CentralSettings.
    ''' </summary>
    Private Sub GumballCheck_CheckedChanged(sender As Object, e As EventArgs) Handles GumballCheck.CheckedChanged
        If (m_active) Then
            CentralSettings.PreviewGumballs = GumballCheck.Checked
        End If
    End Sub

    ''' <summary>
    ''' Changing the selection raises CheckedChanged on both the old and new radio. For example,
    ''' moving from Coarse to None: Coarse returns at the Checked test and None writes
    ''' GH_PreviewMesh.None. The other radio handlers follow the same pattern.
    ''' </summary>
    Private Sub NoMeshRadio_CheckedChanged(sender As Object, e As EventArgs) Handles NoMeshRadio.CheckedChanged
        If (m_active = False) Then Return
        If (NoMeshRadio.Checked = False) Then Return
        If (Instances.ActiveCanvas.IsDocument = False) Then Return

        Instances.ActiveCanvas.Document.PreviewMeshType = GH_PreviewMesh.None

        ' Runs after the document has been updated, so the toolbar and the redraw both pick up the
        ' new mesh type.
        Instances.DocumentEditor.FixCanvasToolbarState()
        Instances.RedrawAll()
    End Sub

    Private Sub CoarseMeshRadio_CheckedChanged(sender As Object, e As EventArgs) Handles CoarseMeshRadio.CheckedChanged
        If (m_active = False) Then Return
        If (CoarseMeshRadio.Checked = False) Then Return
        If (Instances.ActiveCanvas.IsDocument = False) Then Return

        Instances.ActiveCanvas.Document.PreviewMeshType = GH_PreviewMesh.LowQuality

        Instances.DocumentEditor.FixCanvasToolbarState()
        Instances.RedrawAll()
    End Sub

    Private Sub SmoothMeshRadio_CheckedChanged(sender As Object, e As EventArgs) Handles SmoothMeshRadio.CheckedChanged
        If (m_active = False) Then Return
        If (SmoothMeshRadio.Checked = False) Then Return
        If (Instances.ActiveCanvas.IsDocument = False) Then Return

        Instances.ActiveCanvas.Document.PreviewMeshType = GH_PreviewMesh.HighQuality

        Instances.DocumentEditor.FixCanvasToolbarState()
        Instances.RedrawAll()
    End Sub

    Private Sub RhinoMeshRadio_CheckedChanged(sender As Object, e As EventArgs) Handles RhinoMeshRadio.CheckedChanged
        If (m_active = False) Then Return
        If (RhinoMeshRadio.Checked = False) Then Return
        If (Instances.ActiveCanvas.IsDocument = False) Then Return

        Instances.ActiveCanvas.Document.PreviewMeshType = GH_PreviewMesh.Document

        Instances.DocumentEditor.FixCanvasToolbarState()
        Instances.RedrawAll()
    End Sub

    Private Sub CustomMeshRadio_CheckedChanged(sender As Object, e As EventArgs) Handles CustomMeshRadio.CheckedChanged
        If (m_active = False) Then Return
        If (CustomMeshRadio.Checked = False) Then Return
        If (Instances.ActiveCanvas.IsDocument = False) Then Return

        Instances.ActiveCanvas.Document.PreviewMeshType = GH_PreviewMesh.Custom

        Instances.DocumentEditor.FixCanvasToolbarState()
        Instances.RedrawAll()
    End Sub

End Class
End Namespace
