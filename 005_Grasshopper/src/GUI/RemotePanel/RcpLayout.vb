Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' Layout of the remote control panel of one document: its groups, in the order they were added.
  ''' </summary>
  Public Class RcpLayout
    Inherits List(Of RcpGroup)

    Private ReadOnly m_document As Kernel.GH_Document

    Public Event LayoutChanged(sender As Object, e As RcpLayoutEventArgs)

    Public Sub New(ByVal document As Kernel.GH_Document)
      m_document = document
    End Sub

    Public ReadOnly Property Document As Kernel.GH_Document
      Get
        Return m_document
      End Get
    End Property

    ''' <summary>
    ''' Tells the panels that show this layout that it changed.
    ''' </summary>
    Public Sub OnLayoutChanged(Optional kind As RcpLayoutKind = RcpLayoutKind.Generic)
      RaiseEvent LayoutChanged(Me, New RcpLayoutEventArgs(Me, kind))
    End Sub

    ''' <summary>
    ''' Writes the groups with their items: labels keep their text, separators their place, and
    ''' object items the id of the object that publishes them.
    ''' </summary>
    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim chunk As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("RemotePanel")
      chunk.SetInt32("GroupCount", Count)
      For i As Integer = 0 To Count - 1
        Dim group As GH_IO.Serialization.GH_IWriter = chunk.CreateChunk("Group", i)
        group.SetString("Name", Me(i).Name)
        group.SetDrawingColor("Colour", Me(i).Colour)
        group.SetBoolean("Expanded", Me(i).Expanded)
        Dim items As IRcpItem() = Me(i).Items.Where(Function(item) Not TypeOf item Is RcpPlaceHolder).ToArray()
        group.SetInt32("ItemCount", items.Length)
        For j As Integer = 0 To items.Length - 1
          If TypeOf items(j) Is RcpLabelItem Then
            group.SetString("Label", j, DirectCast(items(j), RcpLabelItem).Text)
          ElseIf TypeOf items(j) Is RcpSeparatorItem Then
            group.SetBoolean("Separator", j, True)
          ElseIf TypeOf items(j) Is RcpItem Then
            group.SetGuid("Object", j, DirectCast(items(j), RcpItem).OwnerInstanceId)
          End If
        Next
      Next
      Return True
    End Function

    ''' <summary>
    ''' Reads the groups back. Object items are published again by their objects; an object that
    ''' is gone or publishes nothing leaves a dead item.
    ''' </summary>
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Clear()
      Dim chunk As GH_IO.Serialization.GH_IReader = reader.FindChunk("RemotePanel")
      If chunk Is Nothing Then Return True
      For i As Integer = 0 To chunk.GetInt32("GroupCount") - 1
        Dim data As GH_IO.Serialization.GH_IReader = chunk.FindChunk("Group", i)
        Dim group As New RcpGroup()
        group.Name = data.GetString("Name")
        group.Colour = data.GetDrawingColor("Colour")
        If Not data.GetBoolean("Expanded") Then group.Collapse()
        For j As Integer = 0 To data.GetInt32("ItemCount") - 1
          If data.ItemExists("Label", j) Then
            group.AddItem(New RcpLabelItem(data.GetString("Label", j)))
          ElseIf data.ItemExists("Separator", j) Then
            group.AddItem(New RcpSeparatorItem())
          ElseIf data.ItemExists("Object", j) Then
            Dim id As Guid = data.GetGuid("Object", j)
            Dim owner As Kernel.IRcpAwareObject = TryCast(m_document.FindObject(id, False), Kernel.IRcpAwareObject)
            Dim item As IRcpItem = Nothing
            If owner IsNot Nothing Then item = owner.PublishRcpItem()
            If item Is Nothing Then item = New RcpDeadItem(id)
            group.AddItem(item)
          End If
        Next
        Add(group)
      Next
      Return True
    End Function
  End Class
End Namespace
