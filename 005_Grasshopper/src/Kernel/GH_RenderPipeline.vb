' Collects the meshes submitted during a render pass into a GH_RenderCache. Each mesh is tagged
' with the current model transform and with view and engine dependence taken from the flags.
' Callers bracket submissions with PushModelTransform and PopModelTransform.
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Extends the GH_RenderContext, and accumulates geometry for caching into the render engine.
  ''' </summary>
  Friend NotInheritable Class GH_RenderPipeline

    Private ReadOnly Flags As GH_RenderFlags
    Friend ReadOnly Cache As GH_RenderCache
    Private _Context As GH_RenderContext

    Public Sub New(context As GH_RenderContext, flags As GH_RenderFlags, hash As Integer)
      _Context = context
      Me.Flags = flags
      ' The cache reports this hash as its render hash, or 0 once any cached mesh has been
      ' disposed.
      Me.Cache = New GH_RenderCache(hash)
    End Sub

    Public ReadOnly Property Context As GH_RenderContext
      Get
        Return _Context
      End Get
    End Property

    Private ReadOnly ModelTransformStack As New Stack(Of Transform)
    ''' <summary>
    ''' Starts as identity, so meshes rendered before any push are left untransformed.
    ''' </summary>
    Private CurrentModelTransform As Transform = Transform.Identity

    Public ReadOnly Property ModelTransform As Transform
      Get
        Return CurrentModelTransform
      End Get
    End Property

    ''' <summary>
    ''' Replaces the current transform rather than multiplying into it, so a nested transform is not
    ''' combined with the outer one. Each push needs a matching pop.
    ''' </summary>
    Public Sub PushModelTransform(modelTransform As Transform)
      ModelTransformStack.Push(CurrentModelTransform)
      CurrentModelTransform = modelTransform
    End Sub

    ''' <summary>
    ''' Stack.Pop throws InvalidOperationException when the stack is empty, so an unmatched pop
    ''' fails.
    ''' </summary>
    Public Sub PopModelTransform()
      CurrentModelTransform = ModelTransformStack.Pop()
    End Sub

    Public Sub RenderMesh(mesh As Mesh, material As RenderMaterial)
      ' A null mesh or material is skipped silently.
      If mesh Is Nothing OrElse material Is Nothing Then Return

      Dim instance As New Rhino.Render.CustomRenderMeshes.Instance With {
        .Mesh = mesh,
        .Material = material,
        .Transform = ModelTransform,
        .IsViewDependent = Flags.HasFlag(GH_RenderFlags.ViewDependent) OrElse Flags.HasFlag(GH_RenderFlags.ViewportDependent),
        .IsRequestingPlugInDependent = Flags.HasFlag(GH_RenderFlags.EngineDependent),
        .IsForcedMaterial = True
      }

      ' NaN is a placeholder. GH_RenderCache.Compile replaces it with the material's
      ' "transparency" field when that field holds a Double, and with 0 otherwise.
      Cache.Primitives.Add((instance, Double.NaN))

    End Sub
  End Class
End Namespace
