' Identity of a piece of model content: the runtime serial number of the document holding it and the content's id in it.
Imports Rhino

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Identifies model content by its container (the document runtime serial number) and its content id.
  ''' An id made from a bare Guid has no container (serial number 0).
  ''' </summary>
  Public Structure ModelContentId
    Implements IEquatable(Of ModelContentId)

    Public ReadOnly Property ContainerId As UInteger
    Public ReadOnly Property ContentId As Guid

    Public Sub New(document As RhinoDoc, contentId As Guid)
      Me.ContainerId = If(document Is Nothing, 0UI, document.RuntimeSerialNumber)
      Me.ContentId = contentId
    End Sub

    ''' <summary>An id with no container: it is looked up in whichever document is asked.</summary>
    Public Sub New(contentId As Guid)
      Me.New(0UI, contentId)
    End Sub

    Public Sub New(containerId As UInteger, contentId As Guid)
      Me.ContainerId = containerId
      Me.ContentId = contentId
    End Sub

    ''' <summary>The document this id was issued by, or Nothing when it is closed or the id has no container.</summary>
    Public ReadOnly Property Document As RhinoDoc
      Get
        If ContainerId = 0UI Then Return Nothing
        Return RhinoDoc.FromRuntimeSerialNumber(ContainerId)
      End Get
    End Property

    Public Shared Widening Operator CType(id As Guid) As ModelContentId
      Return New ModelContentId(0UI, id)
    End Operator

    Public Overloads Function Equals(other As ModelContentId) As Boolean Implements IEquatable(Of ModelContentId).Equals
      Return ContainerId = other.ContainerId AndAlso ContentId = other.ContentId
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
      Return TypeOf obj Is ModelContentId AndAlso Equals(DirectCast(obj, ModelContentId))
    End Function

    Public Shared Operator =(left As ModelContentId, right As ModelContentId) As Boolean
      Return left.Equals(right)
    End Operator

    Public Shared Operator <>(left As ModelContentId, right As ModelContentId) As Boolean
      Return Not left.Equals(right)
    End Operator

    Public Overrides Function GetHashCode() As Integer
      Return ContainerId.GetHashCode() Xor ContentId.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
      Return ContainerId.ToString() & ":" & ContentId.ToString()
    End Function
  End Structure
End Namespace
