' Yields the custom preview components that belong in a render, first from this document and then
' from the internal documents of its clusters, at every nesting level. Being an iterator, nothing
' is evaluated until the sequence is enumerated, and the lock, render and preview flags are read
' at that moment.
#Region "Using Statements"

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes

Imports GH_IO
Imports GH_IO.Serialization

Imports System.Runtime.Caching
Imports System.Windows.Forms
Imports Grasshopper.GUI.Canvas
Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection.Metadata
Imports Rhino.DocObjects

Imports Rhino
Imports Rhino.Geometry
Imports System.Runtime.CompilerServices
#End Region

Namespace Grasshopper.Kernel

<DebuggerDisplay("{DisplayName}")>
Partial Public NotInheritable Class GH_Document
  Implements IGH_DebugDescription
  Implements GH_ISerializable, IDisposable, IComparable(Of GH_Document)

#Region "Enumerators"

  Public ReadOnly Iterator Property CustomRenderObjects As IEnumerable(Of GH_CustomPreviewComponent)
    Get
      For Each current As GH_CustomPreviewComponent In m_previewObjects.OfType(Of GH_CustomPreviewComponent)()
        ' A component is yielded only if it is unlocked, flagged for rendering and has a valid
        ' clipping box.
        If Not CType(current, GH_Component).Locked AndAlso current.IncludeInRender AndAlso current.ClippingBox.IsValid Then
          Yield current
        End If
      Next

      For Each item In Objects
        Dim obj As GH_Cluster = TryCast(item, GH_Cluster)
        ' A locked, hidden or non-previewing cluster contributes nothing, and neither do clusters
        ' nested inside it, because the recursion stops at that cluster.
        If obj IsNot Nothing AndAlso Not obj.Locked AndAlso Not obj.Hidden AndAlso obj.PreviewContent Then
          Dim internalDocument As GH_Document = obj.m_internalDocument
          If internalDocument IsNot Nothing Then
            ' Recursing through the child document's own property applies the same filters at each
            ' nesting level.
            For Each child As GH_CustomPreviewComponent In internalDocument.CustomRenderObjects
              Yield child
            Next
          End If
        End If
      Next
    End Get
  End Property

#End Region
End Class
End Namespace
