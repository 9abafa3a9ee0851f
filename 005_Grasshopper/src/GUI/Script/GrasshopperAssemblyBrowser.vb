' List items and expandable groups for an Eto-based assembly browser: each group holds a name and
' a list of items, and each item carries tooltip text and a group index.
Imports System.Collections.Generic

Namespace Grasshopper.GUI.Script
  Public Class GrasshopperAssemblyBrowserListViewItem : Inherits Eto.Forms.ImageListItem
    Public Property ToolTipText As String = String.Empty
    Public Property GroupIndex As Int32 = 0
  End Class

  Public Class GrasshopperAssemblyUiGroup : Inherits Eto.Forms.Expander
    Public Property Items As List(Of GrasshopperAssemblyBrowserListViewItem) = New List(Of GrasshopperAssemblyBrowserListViewItem)()
    Public Property Name As String = String.Empty

    Public Sub New(header As String)
      MyBase.Header = header
      Me.Enabled = True
    End Sub
  End Class

End Namespace
