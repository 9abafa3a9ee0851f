Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Static class containing methods allowing the extraction of data from GH_DocIO.
  ''' </summary>
  Public NotInheritable Class GH_GHXHarvester
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Harvests the pivots for all objects in an archive file. 
    ''' Does not instanitate any Grasshopper primitives in the process.
    ''' </summary>
    ''' <param name="file"></param>
    ''' <returns></returns>
    Public Shared Function HarvestPivots(ByVal file As String) As List(Of PointF)
      If file Is Nothing Then Throw New ArgumentNullException("file")
      ' A missing file gives Nothing; only a null path throws.
      If Not System.IO.File.Exists(file) Then Return Nothing

      ' Any read or parse failure is reported as Nothing. Callers must tell Nothing (failure)
      ' apart from an empty list (no pivots found).
      Try
        Dim archive = New GH_Archive()
        If Not archive.ReadFromFile(file) Then Return Nothing
        Return GH_GHXHarvester.HarvestPivots(archive)
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Harvests the pivots for all objects included in the archive.
    ''' Does not instanitate any Grasshopper primitives in the process.
    ''' </summary>
    ''' <param name="archive"></param>
    ''' <returns></returns>
    Public Shared Function HarvestPivots(ByVal archive As GH_Archive) As List(Of PointF)
      If archive Is Nothing Then Throw New ArgumentNullException("archive")
      Return GH_GHXHarvester.HarvestPivots(archive.GetRootNode)
    End Function

    ''' <summary>
    ''' Harvests the pivots for all objects included in the root chunk.
    ''' Does not instanitate any Grasshopper primitives in the process.
    ''' </summary>
    ''' <param name="node"></param>
    ''' <returns></returns>
    Public Shared Function HarvestPivots(ByVal node As GH_IReader) As List(Of PointF)
      If node Is Nothing Then Throw New ArgumentNullException("archive")

      ' An exception part way through discards the partial list and returns Nothing.
      Try
        Dim pivots = New List(Of PointF)()
        GH_GHXHarvester.HarvestPivots_Recursive(node, pivots)
        Return pivots
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Pre-order, depth first: a node's own pivot comes before the pivots of its child chunks, so
    ''' list order follows the archive nesting. Recursion depth equals chunk nesting depth.
    ''' </summary>
    Private Shared Sub HarvestPivots_Recursive(ByVal node As GH_IReader, ByVal pivots As List(Of PointF))
      Dim pivot As PointF
      ' Nodes without a Pivot item, or whose Pivot cannot be read as a PointF, are skipped
      ' silently.
      If node.ItemExists("Pivot") AndAlso node.TryGetDrawingPointF("Pivot", pivot) Then
        pivots.Add(pivot)
      End If

      ' Leaf chunks end the recursion here.
      If node.ChunkCount > 0 Then
        For Each chunk As GH_IReader In node.Chunks
          GH_GHXHarvester.HarvestPivots_Recursive(chunk, pivots)
        Next chunk
      End If
    End Sub

    ''' <summary>
    ''' Harvests the bounding boxes for all objects in a GHX file. 
    ''' Does not instantiate any Grasshopper primitives in the process.
    ''' </summary>
    ''' <param name="file"></param>
    ''' <returns></returns>
    Public Shared Function HarvestBoundingBoxes(ByVal file As String) As List(Of System.Drawing.RectangleF)
      If file Is Nothing Then Throw New ArgumentNullException("file")
      If Not System.IO.File.Exists(file) Then Return Nothing

      ' Same contract as HarvestPivots: Nothing for a missing or unreadable file, and for any
      ' failure.
      Try
        Dim archive = New GH_Archive()
        If Not archive.ReadFromFile(file) Then Return Nothing
        Return GH_GHXHarvester.HarvestBoundingBoxes(archive)
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Harvests the bounding boxes for all objects in a GHX file. 
    ''' Does not instantiate any Grasshopper primitives in the process.
    ''' </summary>
    ''' <param name="archive"></param>
    ''' <returns></returns>
    Public Shared Function HarvestBoundingBoxes(ByVal archive As GH_Archive) As List(Of System.Drawing.RectangleF)
      If archive Is Nothing Then Throw New ArgumentNullException("archive")
      Return GH_GHXHarvester.HarvestBoundingBoxes(archive.GetRootNode)
    End Function

    ''' <summary>
    ''' Harvests the bounding boxes for all objects in a GHX file. 
    ''' Does not instantiate any Grasshopper primitives in the process.
    ''' </summary>
    ''' <param name="node"></param>
    ''' <returns></returns>
    Public Shared Function HarvestBoundingBoxes(ByVal node As GH_IReader) As List(Of System.Drawing.RectangleF)
      If node Is Nothing Then Throw New ArgumentNullException("archive")

      Try
        Dim pivots = New List(Of RectangleF)()
        GH_GHXHarvester.HarvestBoundingBoxes_Recursive(node, pivots)
        Return pivots
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Same pre-order walk as HarvestPivots_Recursive. Rectangles are listed in archive nesting
    ''' order.
    ''' </summary>
    Private Shared Sub HarvestBoundingBoxes_Recursive(ByVal node As GH_IReader, ByVal pivots As List(Of RectangleF))
      Dim r As RectangleF
      ' Nodes without a BBox item, or whose BBox cannot be read as a RectangleF, are skipped
      ' silently.
      If node.ItemExists("BBox") AndAlso node.TryGetDrawingRectangleF("BBox", r) Then
        pivots.Add(r)
      End If

      If node.ChunkCount > 0 Then
        For Each chunk As GH_IReader In node.Chunks()
          GH_GHXHarvester.HarvestBoundingBoxes_Recursive(chunk, pivots)
        Next chunk
      End If
    End Sub
  End Class
End Namespace
