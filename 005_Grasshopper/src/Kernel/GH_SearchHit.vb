' Pairs a document object with an integer weight so that search results can be sorted by that
' weight.
Namespace Grasshopper.Kernel
  Public Class GH_SearchHit
    Implements IComparable(Of GH_SearchHit)

    Private m_object As IGH_DocumentObject
    Private m_weight As Integer

    Public Sub New(obj As IGH_DocumentObject, weight As Integer)
      Me.m_object = obj
      Me.m_weight = weight
    End Sub

    Public ReadOnly Property [Object] As IGH_DocumentObject
      Get
        Return Me.m_object
      End Get
    End Property

    Public ReadOnly Property Weight As Integer
      Get
        Return Me.m_weight
      End Get
    End Property

    ''' <summary>
    ''' Sorts by weight in ascending order, so 3 comes before 7. A null other returns 1, so null
    ''' hits sort first.
    ''' </summary>
    Public Function CompareTo(other As GH_SearchHit) As Integer Implements IComparable(Of GH_SearchHit).CompareTo
      If other Is Nothing Then Return 1
      Return Me.m_weight.CompareTo(other.m_weight)
    End Function
  End Class
End Namespace
