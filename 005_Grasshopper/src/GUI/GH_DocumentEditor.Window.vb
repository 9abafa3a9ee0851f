Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI

  Partial Public Class GH_DocumentEditor
    Inherits Windows.Forms.Form

    Public Sub New()
      InitializeComponent()
      m_shepard = New GH_FormShepard(Me)
      m_statusbar_timer = New Timer()
      AddHandler Instances.DocumentServer.DocumentRemoved, AddressOf DocumentServerDocumentRemoved
    End Sub

    ''' <summary>A closed document leaves the canvas to the first document still open.</summary>
    Private Sub DocumentServerDocumentRemoved(ByVal sender As GH_DocumentServer, ByVal doc As GH_Document)
      If Canvas.Document Is doc Then Canvas.Document = If(sender.DocumentCount > 0, sender(0), Nothing)
    End Sub

    ''' <summary>Keeps the tool windows of the editor in place beside it.</summary>
    Public ReadOnly Property FormShepard As GH_FormShepard
      Get
        Return m_shepard
      End Get
    End Property

    ''' <summary>Whether the editor is folded up; a folded editor hides its tool windows.</summary>
    Public Property Collapsed As Boolean
      Get
        Return m_collapsed
      End Get
      Set(ByVal value As Boolean)
        If value = m_collapsed Then Return
        m_collapsed = value
        RaiseEvent EditorFoldStateChanged(Me, EventArgs.Empty)
      End Set
    End Property

    ''' <summary>Hides the editor while the user works in the host views.</summary>
    Public Sub FadeOut()
      If Not Visible Then Return
      Hide()
    End Sub
    ''' <summary>Shows the editor again after FadeOut.</summary>
    Public Sub FadeIn()
      If Visible Then Return
      Show()
      [Select]()
    End Sub

    ''' <summary>Locks the canvas and the ribbon while a tool window drives the document.</summary>
    Public Sub DisableUI()
      Canvas.Enabled = False
      Ribbon.Enabled = False
    End Sub
    ''' <summary>Unlocks the canvas and the ribbon after DisableUI.</summary>
    Public Sub EnableUI()
      Canvas.Enabled = True
      Ribbon.Enabled = True
    End Sub

    ''' <summary>The last message shown in the status bar, Nothing once cleared.</summary>
    Public ReadOnly Property StatusBarEvent As GH_RuntimeMessage
      Get
        Return m_statusbar_message
      End Get
    End Property
  End Class


End Namespace
