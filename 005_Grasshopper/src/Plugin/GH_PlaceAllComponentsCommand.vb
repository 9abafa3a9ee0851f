' Rhino test command that fills the active Grasshopper canvas with one instance of every
' registered object proxy, arranged in a square-ish grid. It fails early with a message if the
' component server or the editor window is missing. It shows the editor if it is hidden, and
' returns failure if there is no active canvas. After placing the objects, it regenerates all
' Grasshopper views.
Imports System
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Imports RMA.Rhino
Imports RMA.OpenNURBS


Namespace Grasshopper.Plugin
  Public Class GH_PlaceAllComponentsCommand

#Region " Plugin Mechanism "
    Inherits MRhinoTestCommand
    Public Overrides Function CommandUUID() As Guid
      Return New Guid("{5f18b76d-556b-4b49-a09a-e41b02487a4f}")
    End Function

    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperPlaceAllComponents"
    End Function

    ''' <summary>
    ''' Detaches itself from the editor's FormClosed event and clears the editor reference, so the
    ''' instance server no longer points at a closed form.
    ''' </summary>
    Private Sub EditorCloseHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)

      RemoveHandler GH_InstanceServer.DocumentEditor.FormClosed, AddressOf Me.EditorCloseHandler
      Instances.SetDocumentEditor(Nothing)
    End Sub
#End Region

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
      If GH_InstanceServer.ComponentServer Is Nothing Then
        MsgBox("Component server failed to load." & lf & _
          "The GrasshopperPlaceAllComponents command will not run.", MsgBoxStyle.Exclamation, "Grasshopper Error")
        Return IRhinoCommand.result.failure
      End If

      If GH_InstanceServer.DocumentEditor Is Nothing Then
        MsgBox("Grasshopper Editor window is not loaded." & lf & _
          "The GrasshopperPlaceAllComponents command will not run.", MsgBoxStyle.Exclamation, "Grasshopper Error")
        Return IRhinoCommand.result.failure
      End If

      If GH_InstanceServer.DocumentEditor.Visible = False Then
        ' The editor is shown with Rhino's main window as its owner.
        GH_InstanceServer.DocumentEditor.Show(RhUtil.RhinoApp().MainWnd())
      End If

      Dim canvas As GH_Canvas = GH_InstanceServer.ActiveCanvas
      If canvas Is Nothing Then Return IRhinoCommand.result.failure

      Dim nTotal As Integer = GH_InstanceServer.ComponentServer.ObjectProxies.Count
      ' Rounds the square root to the nearest integer, so 200 proxies give 14 columns. Zero
      ' proxies make the loop below run no times.
      Dim columns As Integer = Convert.ToInt32(Math.Sqrt(nTotal))

      Dim i As Integer
      Dim col As Integer = 0
      Dim row As Integer = 0


      ' Get a list data and align all components accordingly
      For i = 0 To nTotal - 1

        ' These three objects are skipped by their display name, and they do not take a grid slot,
        ' so the grid has no gaps.
        If GH_InstanceServer.ComponentServer.ObjectProxies(i).Desc.Name = "Cluster" Then Continue For
        If GH_InstanceServer.ComponentServer.ObjectProxies(i).Desc.Name = "Graph Mapper" Then Continue For
        If GH_InstanceServer.ComponentServer.ObjectProxies(i).Desc.Name = "Panel" Then Continue For

        ' "col" steps along X and "row" along Y, 150 units apart. With 14 per row, the 15th placed
        ' object lands at (0, 150).
        Dim pt As Point = New Point(col * 150, row * 150)
        canvas.InstantiateNewObject(GH_InstanceServer.ComponentServer.ObjectProxies(i).Guid, pt, False)


        col = col + 1
        If col >= columns Then
          col = 0
          row = row + 1
        End If
      Next

      GH_InstanceServer.RegenAll()

      Return IRhinoCommand.result.success
    End Function
  End Class
End Namespace
