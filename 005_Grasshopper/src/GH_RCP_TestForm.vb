Imports Grasshopper.GUI
Imports Grasshopper.GUI.RemotePanel

Namespace Grasshopper
Public Class GH_RCP_TestForm

    ''' <summary>
    ''' On load, the panel stack is bound to the active canvas's document, if there is one.
    ''' </summary>
    Private Sub GH_RCP_TestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

        Dim doc As Kernel.GH_Document = Nothing
        If (Instances.ActiveCanvas IsNot Nothing) Then
            doc = Instances.ActiveCanvas.Document
        End If
        ' With no active canvas or document, the form opens on an empty panel.
        If (doc Is Nothing) Then Exit Sub


        ' The document's remote panel proxy is replaced before the stack receives the document.
        doc.RemotePanelProxy = doc.CreateCompleteProxy(True, True)
        Me.rcpStack.Document = doc
        ' Layout runs only after the document has been assigned to the stack.
        Me.rcpStack.Layout_ByIndex()

    End Sub
End Class
End Namespace
