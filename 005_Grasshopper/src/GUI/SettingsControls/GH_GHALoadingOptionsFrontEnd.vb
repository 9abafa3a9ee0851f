Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.SettingsControls
  ''' <summary>
  ''' Lists the loaded GHA libraries with the loading demand stored for each (keyed by the file
  ''' name without extension). Right-clicking a library picks its demand.
  ''' </summary>
  Public Class GH_GHALoadingOptionsFrontEnd
    Inherits UserControl

    ''' <summary>
    ''' One row per library: the first column shows the key name, the second the demand text. The
    ''' row's Tag holds the key name.
    ''' </summary>
    Private ReadOnly m_list As ListView

    Public Sub New()
      m_list = New ListView With {
        .Dock = DockStyle.Fill,
        .View = View.Details,
        .FullRowSelect = True,
        .HeaderStyle = ColumnHeaderStyle.Nonclickable,
        .MultiSelect = False
      }
      m_list.Columns.Add("Library", 150)
      m_list.Columns.Add("Loading", 100)
      AddHandler m_list.MouseUp, AddressOf List_MouseUp
      Controls.Add(m_list)
      PopulateList()
    End Sub

    ''' <summary>
    ''' Any value other than the three listed cases shows as "Force Direct".
    ''' </summary>
    Private Shared Function DemandName(ByVal demand As GH_LoadingDemand) As String
      Select Case demand
        Case GH_LoadingDemand.None : Return "Plugin Default"
        Case GH_LoadingDemand.Default : Return "Grasshopper Default"
        Case GH_LoadingDemand.ForceCOFF : Return "Force COFF"
        Case Else : Return "Force Direct"
      End Select
    End Function

    Public Sub PopulateList()
      m_list.Items.Clear()
      ' With no component server the list stays empty.
      If Not Instances.IsComponentServer Then Return
      For Each info As GH_AssemblyInfo In Instances.ComponentServer.Libraries
        ' Libraries with no file location are skipped. Two files of the same name in different
        ' folders share one key, so they share one stored setting.
        If String.IsNullOrEmpty(info.Location) Then Continue For
        Dim name As String = IO.Path.GetFileNameWithoutExtension(info.Location)
        Dim item As New ListViewItem(New String() {name, DemandName(CentralSettings.GetLoadMechanism(name))}) With {.Tag = name}
        m_list.Items.Add(item)
      Next
    End Sub

    Private Sub List_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
      ' Only the right button opens the menu. GetItemAt returns Nothing over empty space below the
      ' rows.
      If e.Button <> MouseButtons.Right Then Return
      Dim hit As ListViewItem = m_list.GetItemAt(e.X, e.Y)
      If hit Is Nothing Then Return
      Dim name As String = CStr(hit.Tag)
      Dim current As GH_LoadingDemand = CentralSettings.GetLoadMechanism(name)
      Dim menu As New ContextMenuStrip()
      ' The menu lists all four demands, and the one stored now is checked.
      For Each demand As GH_LoadingDemand In New GH_LoadingDemand() {GH_LoadingDemand.None, GH_LoadingDemand.Default, GH_LoadingDemand.ForceDirect, GH_LoadingDemand.ForceCOFF}
        ' Each item's Click handler keeps its own copy of the demand it stands for.
        Dim d As GH_LoadingDemand = demand
        Dim item As New ToolStripMenuItem(DemandName(d)) With {.Checked = (d = current)}
        AddHandler item.Click, Sub()
                                 ' Picking an item stores the setting at once and updates only
                                 ' this row's Loading cell, without rebuilding the list.
                                 CentralSettings.SetLoadMechanism(name, d)
                                 hit.SubItems(1).Text = DemandName(d)
                               End Sub
        menu.Items.Add(item)
      Next
      menu.Show(m_list, e.Location)
    End Sub
  End Class
End Namespace
