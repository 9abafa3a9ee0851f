Imports System.Windows.Forms
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
  ''' <summary>
  ''' One row of the save-all dialog: the name of a modified document and a button that saves it.
  ''' </summary>
  Public Class GH_MultiSaveDocumentEntry
    Inherits UserControl

    Private ReadOnly m_label As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
    Private WithEvents m_save As New Button With {.Dock = DockStyle.Right, .Text = "Save", .Width = 75}
    Private m_document As GH_Document
    Private m_saved As Boolean

    Public Event DocumentSaved(sender As Object, e As EventArgs)

    Public Sub New()
      Height = 28
      Padding = New Padding(0, 2, 0, 2)
      Controls.Add(m_label)
      Controls.Add(m_save)
    End Sub

    Public Property Document As GH_Document
      Get
        Return m_document
      End Get
      Set(value As GH_Document)
        m_document = value
        m_label.Text = If(value Is Nothing, String.Empty, value.DisplayName)
      End Set
    End Property

    ''' <summary>
    ''' Whether the document of this row has been saved from the dialog.
    ''' </summary>
    Public ReadOnly Property IsSaved As Boolean
      Get
        Return m_saved
      End Get
    End Property

    Private Sub SaveClick(sender As Object, e As EventArgs) Handles m_save.Click
      If m_document Is Nothing Then Return
      If Not New GH_DocumentIO(m_document).Save() Then Return
      m_saved = True
      m_save.Enabled = False
      m_label.Text = m_document.DisplayName
      RaiseEvent DocumentSaved(Me, EventArgs.Empty)
    End Sub
  End Class
End Namespace
