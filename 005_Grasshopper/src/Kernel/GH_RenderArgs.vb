' Wraps a GH_RenderPipeline for code that emits render meshes. Document, viewport, display
' attributes, meshing parameters and plug-in all come from the pipeline's GH_RenderContext. Model
' transforms are pushed and popped on the pipeline, and AddGeometry hands each mesh and its
' material straight to RenderMesh. The obsolete public constructors build a context and a pipeline
' themselves, and keep the legacy primitive list, plug-in id and material cache only for the
' obsolete properties. GH_RenderContext never changes after construction, except that its viewport
' name is resolved lazily.
Imports System.ComponentModel
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Kernel
  Public Class GH_RenderArgs
    ReadOnly Pipeline As GH_RenderPipeline
    Private ReadOnly _pluginId As Guid
    Private ReadOnly _list As RenderPrimitiveList

    ''' <summary>
    ''' Starts empty for the internal constructor; the cache overload replaces it with the caller's
    ''' dictionary.
    ''' </summary>
    ReadOnly _materialCache As New Dictionary(Of Integer, RenderMaterial)
    ReadOnly _materialNormal As RenderMaterial
    ReadOnly _materialSelected As RenderMaterial

    ''' <summary>
    ''' Only the pipeline is set here. Geomety therefore stays Nothing, and PluginId falls back to
    ''' Guid.Empty when the context has no render plug-in.
    ''' </summary>
    Friend Sub New(renderPipeline As GH_RenderPipeline)
      Me.Pipeline = renderPipeline

    End Sub

    <Obsolete()>
    Public Sub New(doc As RhinoDoc, vp As ViewportInfo, geometry As RenderPrimitiveList, id As Guid, matNormal As RenderMaterial, matSelected As RenderMaterial)
      Me.New(doc, vp, geometry, id, New Dictionary(Of Integer, RenderMaterial))
    End Sub

    <Obsolete()>
    Public Sub New(doc As RhinoDoc, vp As ViewportInfo, geometry As RenderPrimitiveList, id As Guid, cache As Dictionary(Of Integer, RenderMaterial))
      Dim ctx As New GH_RenderContext(doc, vp, Nothing, doc.GetCurrentMeshingParameters(), Nothing)
      Me.Pipeline = New GH_RenderPipeline(ctx, GH_RenderFlags.None, 0)
      _list = geometry
      _pluginId = id
      _materialCache = cache

    End Sub

    Public ReadOnly Property Document As RhinoDoc
      Get
        Return Pipeline.Context.Document
      End Get


    End Property

    Public ReadOnly Property Viewport As ViewportInfo
      Get
        Return Pipeline.Context.Viewport
      End Get


    End Property

    Public ReadOnly Property ViewportName As String
      Get
        Return Pipeline.Context.ViewportName
      End Get
    End Property

    Friend ReadOnly Property PipelineAttributes As DisplayPipelineAttributes
      Get
        Return Pipeline.Context.DisplayAttributes
      End Get


    End Property

    Friend ReadOnly Property MeshingParameters As MeshingParameters
      Get
        Return Pipeline.Context.MeshingParameters
      End Get


    End Property

    Public ReadOnly Property PluginId As Guid
      Get
        ' A render plug-in on the context wins; the stored id applies only when the plug-in is
        ' Nothing.
        Return If(Pipeline.Context.RenderPlugIn?.Id, _pluginId)
      End Get


    End Property

    Public ReadOnly Property ModelTransform As Transform
      Get
        Return Pipeline.ModelTransform
      End Get
    End Property

    Public Sub PushModelTransform(transform As Transform)
      Pipeline.PushModelTransform(transform)

    End Sub


    <Obsolete()>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property Geomety As RenderPrimitiveList
      Get
        Return _list

      End Get
    End Property

    <Obsolete()>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property MaterialCache As Dictionary(Of Integer, RenderMaterial)
      Get
        Return _materialCache

      End Get
    End Property

    <Obsolete("The render arguments no longer provide material hints")>
    Public ReadOnly Property MaterialNormal As RenderMaterial
      Get
        Return _materialNormal
      End Get
    End Property

    <Obsolete("The render arguments no longer provide material hints")>
    Public ReadOnly Property MaterialSelected As RenderMaterial
      Get
        Return _materialSelected

      End Get
    End Property

    ''' <summary>
    ''' Returns the transform left on top after the pop, not the one that was removed.
    ''' </summary>
    Public Function PopModelTransform() As Transform
      Pipeline.PopModelTransform()
      Return Pipeline.ModelTransform

    End Function

    Friend Sub AddGeometry(mesh As Mesh, renderMaterial As RenderMaterial)
      Pipeline.RenderMesh(mesh, renderMaterial)
    End Sub

    ''' <summary>
    ''' Every mesh gets the same material and is rendered in array order; an empty array renders
    ''' nothing.
    ''' </summary>
    Friend Sub AddGeometry(renderMaterial As RenderMaterial, ParamArray meshes As Mesh())
      For Each m In meshes
        Pipeline.RenderMesh(m, renderMaterial)
      Next
    End Sub

  End Class

  Friend NotInheritable Class GH_RenderContext
    Private _Document As RhinoDoc
    Private _Viewport As ViewportInfo
    Private _DisplayAttributes As DisplayPipelineAttributes
    Private _MeshingParameters As MeshingParameters
    Private _RenderPlugIn As PlugIns.PlugIn
    Private _ViewportName As String


    Public Sub New(doc As RhinoDoc, vp As ViewportInfo, attributes As DisplayPipelineAttributes, meshing As MeshingParameters, plugIn As PlugIns.PlugIn)
      _Document = doc
      _Viewport = vp
      _DisplayAttributes = attributes
      _MeshingParameters = meshing
      _RenderPlugIn = plugIn
    End Sub


    Public ReadOnly Property Document As RhinoDoc
      Get
        Return _Document
      End Get
    End Property

    Public ReadOnly Property Viewport As ViewportInfo
      Get
        Return _Viewport
      End Get
    End Property

    Public ReadOnly Property DisplayAttributes As DisplayPipelineAttributes
      Get
        Return _DisplayAttributes
      End Get
    End Property

    Public ReadOnly Property MeshingParameters As MeshingParameters
      Get
        Return _MeshingParameters
      End Get
    End Property

    Public ReadOnly Property RenderPlugIn As PlugIns.PlugIn
      Get
        Return _RenderPlugIn
      End Get
    End Property

    ''' <summary>
    ''' The name is resolved on first read and cached, including an empty string when nothing
    ''' matches, so the lookup runs only once. A main view with the viewport id is tried first, then
    ''' a detail object with that id; Guid.Empty skips both lookups.
    ''' </summary>
    Public ReadOnly Property ViewportName As String
      Get
        If _ViewportName Is Nothing Then
          _ViewportName = String.Empty
          If Viewport.Id <> Guid.Empty Then
            Dim view As Rhino.Display.RhinoView = Document.Views.Find(Viewport.Id)
            If view IsNot Nothing Then
              _ViewportName = view.MainViewport.Name
            Else
              Dim detail = TryCast(Document.Objects.FindId(Viewport.Id), DetailViewObject)
              If detail IsNot Nothing Then
                _ViewportName = detail.Viewport.Name
              End If
            End If
          End If
        End If
        Return _ViewportName
      End Get
    End Property
  End Class


End Namespace
