Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' Position of an item in a remote control panel layout: the group index and the item index
  ''' inside that group.
  ''' </summary>
  Public NotInheritable Class RcpIndex
    Private ReadOnly _group As Int32
    Private ReadOnly _item As Int32

    Public Sub New(group As Int32, item As Int32)
      _group = group
      _item = item
    End Sub

    Public ReadOnly Property Group As Int32
      Get
        Return _group
      End Get
    End Property
    Public ReadOnly Property Item As Int32
      Get
        Return _item
      End Get
    End Property
  End Class
End Namespace
