' Holds a list of wire records captured from document objects so that the wiring can be saved,
' restored and reapplied later. AppendDiagram flattens each object's attribute tree and records,
' for every parameter found, both its incoming sources and its outgoing recipients. Filtered adds
' drop a wire whose source and target parameter IDs are already listed. EnsureConnections and
' DestroyConnections then replay the list against a document. Write and Read store the count plus
' one indexed "wire" chunk per record, so the list must be filled by AppendDiagram or Read before
' it is replayed.
Imports System.Collections.Generic
Imports System.Linq
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino.Collections

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Used to store the object guids and parameter indices of a wire in a generic way.
  ''' Some objects may not exist or not have yet been created in the document, so an "ensure" method
  ''' has to be called first.
  ''' </summary>
  Public Class GH_WireTopologyDiagram
    Inherits List(Of GH_WireTopology)
    Implements GH_ISerializable

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Filtering is a linear scan over the whole list, so filling a diagram of n wires with
    ''' filtering costs on the order of n² ID comparisons.
    ''' </summary>
    Public Overloads Sub Add(wire As GH_WireTopology, filter_duplicates As Boolean)

      If (Not filter_duplicates) Then
        MyBase.Add(wire)
        Exit Sub
      End If

      If (wire Is Nothing) Then Throw New ArgumentNullException("wire")

      For Each item As GH_WireTopology In Me
        If item.TargetParameterID = wire.TargetParameterID AndAlso
           item.SourceParameterID = wire.SourceParameterID Then
          Return
        End If
      Next

      MyBase.Add(wire)
    End Sub

    ''' <summary>
    ''' Every object in the document passes through the single-object overload, so one object
    ''' without attributes aborts the whole capture with an exception.
    ''' </summary>
    Public Sub AppendDiagram(doc As GH_Document)
      AppendDiagram(doc.Objects)
    End Sub

    Public Sub AppendDiagram(objs As IEnumerable(Of IGH_DocumentObject))
      For Each obj As IGH_DocumentObject In objs
        AppendDiagram(obj)
      Next
    End Sub

    Public Sub AppendDiagram(obj As IGH_DocumentObject)

      If (obj Is Nothing) Then Throw New ArgumentNullException("obj")
      If (obj.Attributes Is Nothing) Then Throw New ArgumentNullException("obj.Attributes")

      ' Each entry of the flattened tree whose DocObject is a parameter contributes wires; all
      ' other entries are ignored.
      Dim tree As New List(Of IGH_Attributes)()
      obj.Attributes.AppendToAttributeTree(tree)

      For Each prime As IGH_Attributes In tree
        Dim prime_param As IGH_Param = TryCast(prime.DocObject, IGH_Param)
        If (prime_param IsNot Nothing) Then
          ' Each index s names one incoming source of the parameter, so one wire is recorded per
          ' source.
          For s As Integer = 0 To prime_param.SourceCount - 1
            Add(New GH_WireTopology(prime_param, s), True)
          Next s
        End If
      Next prime

      ' A wire whose two ends both lie in the tree is met twice, once as a source of its target
      ' above and again as a recipient of its source here; the ID-pair filter keeps one copy,
      ' while wires reaching outside the tree are caught by whichever pass sees them.
      For Each prime As IGH_Attributes In tree
        If (TypeOf prime.DocObject Is IGH_Param) Then
          Dim prime_param As IGH_Param = DirectCast(prime.DocObject, IGH_Param)
          For s As Integer = 0 To prime_param.Recipients.Count - 1
            Add(New GH_WireTopology(prime_param, prime_param.Recipients.Item(s)), True)
          Next s
        End If
      Next prime

    End Sub

    ''' <summary>
    ''' With throw_exceptions True, the first failing wire stops the loop and later wires are left
    ''' unconnected; with False, each failure is swallowed and the rest still run.
    ''' </summary>
    Public Sub EnsureConnections(doc As GH_Document, throw_exceptions As Boolean)
      If (throw_exceptions) Then
        For Each conduit As GH_WireTopology In Me
          conduit.EnsureConnection(doc)
        Next
      Else
        For Each conduit As GH_WireTopology In Me
          Try
            conduit.EnsureConnection(doc)
          Catch ex As Exception
            'Do nothing.
          End Try
        Next
      End If

    End Sub

    ''' <summary>
    ''' Error handling matches EnsureConnections, calling DestroyConnection on each wire instead.
    ''' </summary>
    Public Sub DestroyConnections(doc As GH_Document, throw_exceptions As Boolean)
      If (throw_exceptions) Then
        For Each conduit As GH_WireTopology In Me
          conduit.DestroyConnection(doc)
        Next
      Else
        For Each conduit As GH_WireTopology In Me
          Try
            conduit.DestroyConnection(doc)
          Catch ex As Exception
            'Do nothing.
          End Try
        Next
      End If

    End Sub


#Region "I/O"
    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write

      ' The count is written first so that Read knows how many indexed chunks to look for.
      writer.SetInt32("wire_count", Me.Count)
      For i As Integer = 0 To Me.Count - 1
        Dim chunk As GH_IWriter = writer.CreateChunk("wire", i)
        Me.Item(i).Write(chunk)
      Next i

      Return True
    End Function
    Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read

      ' The list is cleared first, so reading replaces the contents rather than appending to them.
      Me.Clear()
      Dim wire_count As Integer = reader.GetInt32("wire_count")
      For i As Integer = 0 To wire_count - 1
        Dim chunk As GH_IReader = reader.FindChunk("wire", i)
        ' A missing chunk is skipped, so the list can end up shorter than wire_count; the
        ' single-argument Add does no filtering, so duplicates in the stream are kept.
        If (chunk IsNot Nothing) Then
          Dim wire As New GH_WireTopology
          wire.Read(chunk)
          Me.Add(wire)
        End If
      Next i
      Return True
    End Function
#End Region

  End Class
End Namespace
