' Records one wire as the instance Guids of its source and target parameters, plus the source's
' position in the target's Sources list, and serializes those three values. EnsureConnection and
' DestroyConnection look both Guids up in a document to re-create or remove the wire. An index
' below zero means the position is not specified.
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  Public Class GH_WireTopology
    Implements GH_IO.GH_ISerializable

    Public Sub New()

    End Sub

    Public Sub New(ByVal source_id As Guid, ByVal target_id As Guid)
      Me.New(source_id, target_id, -1)
    End Sub

    Public Sub New(ByVal source As IGH_Param, ByVal target As IGH_Param)
      If (source Is Nothing) Then
        Throw New ArgumentNullException("source")
      End If
      If (target Is Nothing) Then
        Throw New ArgumentNullException("target")
      End If
      ' Throws unless the wire exists; the index recorded is that of the first occurrence of
      ' source.
      If Not target.Sources.Contains(source) Then
        Throw New InvalidOperationException("Source parameter is no linked to target parameter")
      End If
      Me.m_source_id = source.InstanceGuid
      Me.m_target_id = target.InstanceGuid
      Me.m_index = target.Sources.IndexOf(source)
    End Sub

    Public Sub New(ByVal target As IGH_Param, ByVal index As Integer)
      If (target Is Nothing) Then
        Throw New ArgumentNullException("target")
      End If
      ' The index is taken as given, and the source is read from target.Sources at that position.
      Dim source As IGH_Param = target.Sources.Item(index)
      Me.m_source_id = source.InstanceGuid
      Me.m_target_id = target.InstanceGuid
      Me.m_index = index
    End Sub

    Public Sub New(ByVal source_id As Guid, ByVal target_id As Guid, ByVal source_index As Integer)
      Me.m_source_id = source_id
      Me.m_target_id = target_id
      Me.m_index = source_index
    End Sub

    ''' <summary>
    ''' Throws NullReferenceException when either parameter is not found in doc.
    ''' </summary>
    Public Sub DestroyConnection(ByVal doc As GH_Document)
      Dim sourceParam As IGH_Param = doc.FindParameter(Me.m_source_id)
      Dim targetParam As IGH_Param = doc.FindParameter(Me.m_target_id)
      If (sourceParam Is Nothing) Then
        Throw New NullReferenceException("Source parameter does not exist in document")
      End If
      If (targetParam Is Nothing) Then
        Throw New NullReferenceException("Target parameter does not exist in document")
      End If
      targetParam.RemoveSource(sourceParam)
    End Sub

    Public Sub EnsureConnection(ByVal doc As GH_Document)
      Dim sourceParam As IGH_Param = doc.FindParameter(Me.m_source_id)
      Dim targetParam As IGH_Param = doc.FindParameter(Me.m_target_id)
      If (sourceParam Is Nothing) Then
        Throw New NullReferenceException("Source parameter does not exist in document")
      End If
      If (targetParam Is Nothing) Then
        Throw New NullReferenceException("Target parameter does not exist in document")
      End If
      ' An existing wire is kept when no position was recorded or when it already sits at the
      ' recorded index. Otherwise it is removed and added back: a source found at position 2 with
      ' a recorded index of 0 is re-added with index 0.
      If targetParam.Sources.Contains(sourceParam) Then
        If Not Me.ValidIndex Then
          Return
        End If
        If (targetParam.Sources.IndexOf(sourceParam) = Me.m_index) Then
          Return
        End If
        targetParam.RemoveSource(sourceParam)
      End If
      targetParam.AddSource(sourceParam, Me.m_index)
    End Sub

    ''' <summary>
    ''' The keys match those in Write, and Read always returns True.
    ''' </summary>
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Me.m_source_id = reader.GetGuid("source_id")
      Me.m_target_id = reader.GetGuid("target_id")
      Me.m_index = reader.GetInt32("source_index")
      Return True
    End Function

    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetGuid("source_id", Me.m_source_id)
      writer.SetGuid("target_id", Me.m_target_id)
      writer.SetInt32("source_index", Me.m_index)
      Return True
    End Function

    Public ReadOnly Property SourceIndex As Integer
      Get
        Return Me.m_index
      End Get
    End Property

    Public ReadOnly Property SourceParameterID As Guid
      Get
        Return Me.m_source_id
      End Get
    End Property

    Public ReadOnly Property TargetParameterID As Guid
      Get
        Return Me.m_target_id
      End Get
    End Property

    ''' <summary>
    ''' Only non-negative indices count as a recorded position.
    ''' </summary>
    Public ReadOnly Property ValidIndex As Boolean
      Get
        Return (Me.m_index >= 0)
      End Get
    End Property

    Private m_source_id As Guid
    Private m_target_id As Guid
    Private m_index As Integer
  End Class
End Namespace
