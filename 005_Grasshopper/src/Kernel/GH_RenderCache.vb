Imports Rhino.Geometry
Imports Rhino.Render
Imports Rhino.Render.CustomRenderMeshes

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Render hash is used to detect geometry changes.
  ''' If a render hash changes between two render passes, then GH knows something changed in the input geometry and
  ''' we need to invalidate all cache.
  ''' </summary>
  Friend NotInheritable Class GH_RenderCache
    Implements IDisposable

    ''' <summary>
    ''' Zero is returned in place of this value while any mesh is disposed, so it also acts as the
    ''' "stale" marker.
    ''' </summary>
    Private _RenderHash As Integer
    Public Primitives As New List(Of (instance As Instance, transparency As Double))

    Public Sub New(hash As Integer)
      _RenderHash = hash
    End Sub

    Public ReadOnly Property RenderHash As Integer
      Get
        ' A disposed mesh forces 0, which changes the hash XOR-ed in Flush and so signals a
        ' change.
        Return If(Primitives.Any(Function(x) x.instance.Mesh.Disposed), 0, _RenderHash)
      End Get
    End Property

    Private Shared Function InstanceBoundingBox(instance As Instance, compute As Boolean) As BoundingBox
      Return If(compute, instance.Mesh.GetBoundingBox(instance.Transform), BoundingBox.Unset)
    End Function

    Private Shared Function InstanceTransparency(instance As Instance, compute As Boolean) As Double
      ' NaN here is never filtered out by Flush, because comparisons with NaN are false.
      If Not compute Then Return Double.NaN
      Dim field = instance.Material.Fields.GetField("transparency")
      If field IsNot Nothing Then
        Dim value = field.ValueAsObject()
        If TypeOf value Is Double Then Return CDbl(value)
      End If
      Return 0
    End Function

    Public Sub Compile(context As GH_RenderContext, flags As GH_RenderFlags)
      Dim sortDepth = flags.HasFlag(GH_RenderFlags.SortByDepth)
      Dim sortTransparency = flags.HasFlag(GH_RenderFlags.SortByTransparency)

      If sortTransparency Or sortDepth Then
        ' Both sort branches compute transparency, so after Compile every entry carries a number,
        ' never the NaN placed by RenderMesh.
        Dim list As New List(Of (instance As Instance, boundingBox As BoundingBox, transparency As Double))(Primitives.Count)
        list.AddRange(Primitives.Select(Function(t) (t.instance, InstanceBoundingBox(t.instance, sortDepth), InstanceTransparency(t.instance, sortTransparency OrElse sortDepth))))
        Dim sorted As IEnumerable(Of (instance As Instance, boundingBox As BoundingBox, transparency As Double)) = list
        If sortDepth Then
          ' Farthest first along the camera direction, so nearer items are drawn over farther ones.
          Dim vp = context.Viewport
          sorted = sorted.OrderByDescending(Function(x) (x.boundingBox.Center - vp.CameraLocation) * vp.CameraDirection)
        End If
        If sortTransparency Then
          ' OrderBy is stable, so entries with equal transparency keep their depth or insertion
          ' order. Opaque items (0) come first.
          sorted = sorted.OrderBy(Function(x) x.transparency)
        End If
        Dim resorted As New List(Of (instance As Instance, transparency As Double))(Primitives.Count)
        For Each t In sorted
          resorted.Add((t.instance, t.transparency))
        Next
        Primitives = resorted
      Else
        ' Without sorting, the order stays as added, but transparency must still be filled in for
        ' Flush to filter on.
        For i = 0 To Primitives.Count - 1
          Dim prim = Primitives(i)
          Primitives(i) = (prim.instance, InstanceTransparency(prim.instance, True))
        Next
      End If
    End Sub

    Public Sub Flush(renderContext As GH_RenderContext, renderFlags As GH_RenderFlags, result As RenderMeshes)
      Dim maxTransparency = Double.PositiveInfinity
      If renderFlags.HasFlag(GH_RenderFlags.SkipTransparent) AndAlso renderContext.DisplayAttributes IsNot Nothing AndAlso renderContext.DisplayAttributes.RealtimeDisplayId = Guid.Empty Then
        ' The tolerance is a percentage. For example, 50 gives 0.5, and items above 0.5 are left
        ' out.
        maxTransparency = renderContext.DisplayAttributes.ShadowTransparencyTolerance / 100.0
      End If

      For Each t In Primitives
        If t.transparency > maxTransparency Then
          Continue For
        End If
        result.AddInstance(t.instance)
      Next

      ' Reinterprets the signed bits instead of converting, so -1 becomes 4294967295 rather than
      ' overflowing.
      result.Hash = result.Hash Xor BitConverter.ToUInt32(BitConverter.GetBytes(RenderHash), 0)
    End Sub

    ''' <summary>
    ''' Release cache data, this will also dispose all reference meshes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      For Each t In Primitives
        t.instance.Dispose()
      Next
      ' Clearing prevents a second Dispose from disposing the same instances again.
      Primitives.Clear()
    End Sub
  End Class
End Namespace
