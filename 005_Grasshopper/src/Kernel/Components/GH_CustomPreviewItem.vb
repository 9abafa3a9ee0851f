' Pairs preview geometry with an optional material and sends it either to the render pipeline or
' into a Rhino document. PushToRenderPipeline derives a RenderMaterial on first use and caches it.
' Because this is a Structure, that cache lives only in the copy the call was made on.
' PushToRhinoDocument bakes the geometry, then assigns a document material that AddOrUseMaterial
' either finds or adds.
Option Explicit On
Option Strict On

Imports Rhino.Render
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports System

Namespace Grasshopper.Kernel.Components

  Public Structure GH_CustomPreviewItem

    'Drawing information
    Public Geometry As IGH_PreviewData
    Public Material As GH_Material
    Public Colour As Color
    Public Shader As DisplayMaterial

    'Pipeline display information
    Friend RenderMaterial As RenderMaterial

    Public Sub PushToRenderPipeline(ByVal args As GH_RenderArgs)

      Dim renderData = TryCast(Geometry, IGH_RenderAwareData)
      ' Geometry that can't render, or that has no material, is skipped silently.
      If renderData Is Nothing Then Return
      If Material Is Nothing Then Return

      If RenderMaterial Is Nothing Then
        RenderMaterial = Material.MaterialBestGuess()
      End If

      renderData.AppendRenderGeometry(args, RenderMaterial)

    End Sub

    Public Function PushToRhinoDocument(doc As RhinoDoc, att As ObjectAttributes) As Guid

      Dim bakeable = TryCast(Geometry, IGH_BakeAwareData)
      If bakeable Is Nothing Then Return Guid.Empty

      'Add to Rhino document
      Dim id = Guid.Empty
      ' A failed bake forces id back to Guid.Empty before the lookup.
      If Not bakeable.BakeGeometry(doc, att, id) Then
        id = Guid.Empty
      End If

      Dim ro = doc.Objects.FindId(id)
      If ro Is Nothing Then Return Guid.Empty

      'Add to document materials
      If Material IsNot Nothing Then
        ro.RenderMaterial = AddOrUseMaterial(doc, Material)
        ro.CommitChanges()
      End If

      Return id

    End Function

    ''' <summary>
    ''' Reuses an existing document material where possible. It adds a new one only when nothing
    ''' matches.
    ''' </summary>
    Private Shared Function AddOrUseMaterial(doc As RhinoDoc, material As GH_Material) As RenderMaterial

      ' Rhino-type materials are matched by RDK id first. With no match, they fall through to hash
      ' matching.
      If material.Type = GH_Material.MaterialType.RhinoMaterial Then
        For Each rdat In doc.RenderMaterials
          If rdat.Id <> material.RdkMaterialId Then Continue For
          Return rdat
        Next
      End If

      Dim rm = material.MaterialBestGuess()
      rm.DocumentAssoc = doc
      Dim ha = rm.RenderHash

      ' Any document material with an equal RenderHash is returned, which avoids adding a
      ' duplicate.
      For Each rdat In doc.RenderMaterials
        If ha <> rdat.RenderHash Then Continue For
        Return rdat
      Next

      ' Reached only when neither the id nor the hash matched.
      doc.RenderMaterials.Add(rm)

      Return rm

    End Function

  End Structure

End Namespace
