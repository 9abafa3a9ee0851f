' Lets a list of IGH_Goo values be edited through txtList's proxy list. Values go in as proxies
' emitted from duplicates of each item, and come out as duplicates of each proxy's ProxyOwner. The
' Values getter returns an entry for every proxy, while GetValues skips missing and invalid
' proxies.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI
Public Class GH_GenericDataMultiLineTextBox

  Public Sub SetTargetType(ByVal inst As IGH_Goo)
    txtList.SetTargetType(inst)
  End Sub

  Public Property Values() As List(Of IGH_Goo)
    Get
      Dim proxies As List(Of IGH_GooProxy) = txtList.GetProxyList
      Dim goos As New List(Of IGH_Goo)

      For i As Integer = 0 To proxies.Count - 1
        goos.Add(proxies(i).ProxyOwner.Duplicate)
      Next

      Return goos
    End Get
    Set(ByVal value As List(Of IGH_Goo))
      Dim proxies As New List(Of IGH_GooProxy)
      For i As Integer = 0 To value.Count - 1
        ' Each item's proxy is emitted from its Duplicate, not from the caller's instance.
        proxies.Add(value.Item(i).Duplicate.EmitProxy)
      Next
      txtList.SetProxyList(proxies)
    End Set
  End Property
  Public Sub SetValues(Of T As IGH_Goo)(ByVal values As List(Of T))
    Dim proxies As New List(Of IGH_GooProxy)
    For i As Integer = 0 To values.Count - 1
      proxies.Add(values.Item(i).Duplicate.EmitProxy)
    Next
    txtList.SetProxyList(proxies)
  End Sub
  Public Function GetValues(Of T As IGH_Goo)() As List(Of T)
    Dim proxies As List(Of IGH_GooProxy) = txtList.GetProxyList
    Dim goos As New List(Of T)

    For i As Integer = 0 To proxies.Count - 1
      If proxies(i) Is Nothing Then Continue For
      If Not proxies(i).Valid Then Continue For
      ' Skipped proxies make the result shorter than the proxy list, so its indices need not line
      ' up with the text lines. Each duplicate is converted to T as it is added.
      goos.Add(proxies(i).ProxyOwner.Duplicate)
    Next

    Return goos
  End Function

End Class
End Namespace
