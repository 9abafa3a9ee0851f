Imports Grasshopper.Kernel.Expressions

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Lists the functions an expression parser knows, one row per function.
  ''' </summary>
  Public Class GH_ParserFunctionViewer
    Inherits Form

    ''' <summary>
    ''' Stays bound to the one list built in the constructor; RegisterFunction only ever adds rows
    ''' to it.
    ''' </summary>
    Private ReadOnly m_list As ListView

    Public Sub New()
      m_list = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
      m_list.Columns.Add("Function", 160)
      m_list.Columns.Add("Description", 360)
      Controls.Add(m_list)
      Text = "Expression functions"
      ClientSize = New Size(540, 400)
    End Sub

    Friend Sub RegisterFunction(ByVal func As IGH_ParserFunction)
      If func Is Nothing Then Return
      ' Null functions are skipped. Every other call adds one row, name then description, in call
      ' order, and duplicates are not filtered out.
      m_list.Items.Add(New ListViewItem(New String() {func.Name, func.Description}))
    End Sub
  End Class
End Namespace
