Imports System.IO
Imports System.Windows.Forms

Namespace ScriptComponents
  ''' <summary>
  ''' The dialog that lists the assemblies a script references: Add picks .dll files, Remove drops
  ''' the selected ones. AssemblySetChanged tells whether the list differs from the one given.
  ''' </summary>
  Public Class ReferencedAssemblyBrowser
    Inherits Form

    Private m_original As New List(Of String)
    Private ReadOnly lstAssemblies As New ListBox()
    Private WithEvents btnAdd As New Button()
    Private WithEvents btnRemove As New Button()
    Private ReadOnly btnOK As New Button()
    Private ReadOnly btnCancel As New Button()

    Public Sub New()
      Text = "Referenced Assemblies"
      Size = New Size(520, 300)
      StartPosition = FormStartPosition.CenterParent
      MinimizeBox = False
      MaximizeBox = False
      ShowInTaskbar = False

      lstAssemblies.Dock = DockStyle.Fill
      lstAssemblies.SelectionMode = SelectionMode.MultiExtended
      lstAssemblies.HorizontalScrollbar = True

      Dim buttons As New FlowLayoutPanel()
      buttons.Dock = DockStyle.Bottom
      buttons.FlowDirection = FlowDirection.RightToLeft
      buttons.Height = 32
      btnOK.Text = "OK" : btnOK.DialogResult = DialogResult.OK
      btnCancel.Text = "Cancel" : btnCancel.DialogResult = DialogResult.Cancel
      btnAdd.Text = "Add…"
      btnRemove.Text = "Remove"
      buttons.Controls.AddRange(New Control() {btnCancel, btnOK, btnRemove, btnAdd})

      Controls.Add(lstAssemblies)
      Controls.Add(buttons)
      AcceptButton = btnOK
      CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The full paths of the referenced assemblies, in order. Setting it also sets the list that
    ''' AssemblySetChanged compares against.
    ''' </summary>
    Public Property Assemblies() As List(Of String)
      Get
        Dim rc As New List(Of String)
        For Each item As Object In lstAssemblies.Items
          rc.Add(CStr(item))
        Next
        Return rc
      End Get
      Set(ByVal value As List(Of String))
        m_original = New List(Of String)
        lstAssemblies.Items.Clear()
        If value Is Nothing Then Return
        For Each path As String In value
          m_original.Add(path)
          lstAssemblies.Items.Add(path)
        Next
      End Set
    End Property

    ''' <summary>
    ''' True when the paths differ from the ones given, in content or order (case-insensitive).
    ''' </summary>
    Public ReadOnly Property AssemblySetChanged() As Boolean
      Get
        Dim current As List(Of String) = Assemblies
        If current.Count <> m_original.Count Then Return True
        For i As Integer = 0 To current.Count - 1
          If Not String.Equals(current(i), m_original(i), StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Adds the picked files that are not listed yet.
    ''' </summary>
    Public Sub AddAssemblies(ByVal paths As IEnumerable(Of String))
      For Each path As String In paths
        If String.IsNullOrEmpty(path) Then Continue For
        Dim known As Boolean = False
        For Each item As Object In lstAssemblies.Items
          If String.Equals(CStr(item), path, StringComparison.OrdinalIgnoreCase) Then known = True : Exit For
        Next
        If Not known Then lstAssemblies.Items.Add(path)
      Next
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
      Dim dialog As New OpenFileDialog()
      dialog.Title = "Reference assemblies"
      dialog.Filter = "Assemblies (*.dll)|*.dll|All files (*.*)|*.*"
      dialog.Multiselect = True
      If dialog.ShowDialog(Me) = DialogResult.OK Then AddAssemblies(dialog.FileNames)
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
      Dim selected As New List(Of Object)
      For Each item As Object In lstAssemblies.SelectedItems
        selected.Add(item)
      Next
      For Each item As Object In selected
        lstAssemblies.Items.Remove(item)
      Next
    End Sub
  End Class
End Namespace
