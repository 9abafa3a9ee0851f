Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Lists the items of a data tree, each through the proxy its goo emits, so a property grid
  ''' can edit the selected items.
  ''' </summary>
  Public Class GH_GooProxyList
    Inherits UserControl

    Private ReadOnly m_list As ListBox
    Private ReadOnly m_paths As New List(Of GH_Path)
    Private ReadOnly m_items As New List(Of IGH_Goo)
    Private ReadOnly m_proxies As New List(Of IGH_GooProxy)

    Public Event SelectionChanged As EventHandler
    Public Event DataChanged As EventHandler

    Public Sub New()
      m_list = New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = SelectionMode.MultiExtended, .IntegralHeight = False}
      AddHandler m_list.SelectedIndexChanged, Sub(s, e) RaiseEvent SelectionChanged(Me, EventArgs.Empty)
      Controls.Add(m_list)
    End Sub

    ''' <summary>
    ''' Shows the items of a tree; items without a proxy are shown by their text.
    ''' </summary>
    Public Sub SetData(Of T As IGH_Goo)(ByVal data As GH_Structure(Of T), ByVal typeInstance As IGH_Goo)
      m_paths.Clear()
      m_items.Clear()
      m_proxies.Clear()
      m_list.Items.Clear()
      If data IsNot Nothing Then
        For p As Integer = 0 To data.PathCount - 1
          For Each item As T In data.Branch(p)
            m_paths.Add(data.Paths(p))
            m_items.Add(item)
            m_proxies.Add(If(item Is Nothing, Nothing, item.EmitProxy()))
            m_list.Items.Add(String.Format("{0} {1}", data.Paths(p), If(item Is Nothing, "<null>", item.ToString())))
          Next
        Next
      End If
      RaiseEvent DataChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The items as they are now, under their paths.
    ''' </summary>
    Public Function GetData(Of T As IGH_Goo)() As GH_Structure(Of T)
      Dim tree As New GH_Structure(Of T)
      For i As Integer = 0 To m_items.Count - 1
        tree.Append(DirectCast(m_items(i), T), m_paths(i))
      Next
      Return tree
    End Function

    ''' <summary>
    ''' The proxies of the selected items.
    ''' </summary>
    Public ReadOnly Property SelectedData As IEnumerable(Of Object)
      Get
        Dim selection As New List(Of Object)
        For Each index As Integer In m_list.SelectedIndices
          selection.Add(m_proxies(index))
        Next
        Return selection
      End Get
    End Property
  End Class
End Namespace
