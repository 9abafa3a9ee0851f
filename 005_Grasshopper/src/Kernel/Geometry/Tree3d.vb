' Octree that buckets elements of T by position, reading each element's x, y and z through a
' caller-supplied converter. Each node is either a leaf holding an element list or an inner node
' with eight twig slots, one for each octant of its box around Mid. Insert walks down by comparing
' coordinates with each node's Mid and creates twigs only when an element first lands in that
' octant. A leaf that grows past Limit calls SubDivide to push its elements one level down.
' NearestPoint runs Search, which scans leaves using squared distances and skips twigs whose box
' lies farther away than the best match so far.
Imports System.Collections.Generic


Namespace Grasshopper.Kernel.Geometry
  ' t is a type
  Public Class Tree3d(Of T)
    ' 7 in hex is just 111 in binary.. handy for traversal
    Const max As Integer = 7
    ''' <summary>
    ''' Smallest extent a box may have on any axis; the constructor widens thinner axes so that Mid
    ''' and the octant halves stay distinct.
    ''' </summary>
    Const tol As Double = 1.0E-06

    Private ReadOnly m_box As Rhino.Geometry.BoundingBox
    Private ReadOnly m_mid As Rhino.Geometry.Point3d
    ''' <summary>
    ''' Most elements a leaf holds before it splits; new twigs inherit it, and the short constructor
    ''' sets 100.
    ''' </summary>
    Private ReadOnly m_limit As Integer
    ''' <summary>
    ''' Nothing while the node is a leaf; otherwise eight slots numbered as in TwigIndex, each
    ''' Nothing until an element lands in that octant.
    ''' </summary>
    Friend m_twigs() As Tree3d(Of T)
    ''' <summary>
    ''' Set only on a leaf that has received at least one element; SubDivide clears it, so a node
    ''' never holds twigs and elements at once.
    ''' </summary>
    Friend m_elements As List(Of T)
    Private ReadOnly m_converter As CoordinatesOfT

    Delegate Sub CoordinatesOfT(ByVal element As T, ByRef x As Double, ByRef y As Double, ByRef z As Double)

    Public Shared Sub Point3dConverter(ByVal element As Rhino.Geometry.Point3d, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = element.X
      y = element.Y
      z = element.Z
    End Sub

    ''' <summary>
    ''' Puts 2D input in the z = 0 plane, so a box fitted to such points is flat on Z and gets
    ''' widened by the constructor.
    ''' </summary>
    Public Shared Sub Point2dConverter(ByVal element As Rhino.Geometry.Point2d, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = element.X
      y = element.Y
      z = 0
    End Sub


    Public Shared Sub Node3Converter(ByVal element As Node3, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = element.x
      y = element.y
      z = element.z
    End Sub
    Public Shared Sub Node2Converter(ByVal element As Node2, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = element.x
      y = element.y
      z = 0
    End Sub

    Public Sub New(ByVal converter As CoordinatesOfT, ByVal box As Rhino.Geometry.BoundingBox)
      Me.New(converter, box, 100)
    End Sub

    ''' <summary>
    ''' Rejects a missing converter; box is a structure passed by value, so widening it here leaves
    ''' the caller's box unchanged.
    ''' </summary>
    Public Sub New(ByVal converter As CoordinatesOfT, ByVal box As Rhino.Geometry.BoundingBox, ByVal limit As Integer)
      If converter Is Nothing Then
        Throw New ArgumentNullException("converter")
      End If
      m_converter = converter
      ' Any axis shorter than tol, such as a Z extent of 0 from 2D points, is inflated by tol / 2
      ' on that axis before Mid is taken.
      If box.Diagonal.X < tol Then box.Inflate(tol / 2, 0, 0)
      If box.Diagonal.Y < tol Then box.Inflate(0, tol / 2, 0)
      If box.Diagonal.Z < tol Then box.Inflate(0, 0, tol / 2)
      m_box = box
      m_mid = box.PointAt(0.5, 0.5, 0.5)
      m_limit = limit
    End Sub

    Public ReadOnly Property Box() As Rhino.Geometry.BoundingBox
      Get
        Return m_box
      End Get
    End Property

    Public ReadOnly Property Mid() As Rhino.Geometry.Point3d
      Get
        Return m_mid
      End Get
    End Property

    Public ReadOnly Property Limit() As Integer
      Get
        Return m_limit
      End Get
    End Property

    Public ReadOnly Property IsLeafNode() As Boolean
      Get
        Return m_twigs Is Nothing
      End Get
    End Property

    ''' <summary>
    ''' Counts occupied slots, from 0 to 8; a leaf reports 0.
    ''' </summary>
    Public ReadOnly Property TwigCount() As Integer
      Get
        ' quickly return number
        If m_twigs Is Nothing Then
          Return 0
        End If
        ' fixed twigs of max trees
        Dim count As Integer = 0

        For i As Integer = 0 To max ' branch of 8
          ' visit twigs
          If m_twigs(i) IsNot Nothing Then
            count += 1
          End If
        Next
        Return count
      End Get
    End Property

    ''' <summary>
    ''' Throws for any index outside 0 to 7, even on a leaf, and returns Nothing for a leaf or for
    ''' an octant that has no twig yet.
    ''' </summary>
    Default Public ReadOnly Property Twig(ByVal index As Integer) As Tree3d(Of T)
      Get
        If index < 0 Then
          Throw New IndexOutOfRangeException("index must be larger than or equal to zero")
        End If
        If index > max Then
          Throw New IndexOutOfRangeException("index must be smaller than or equal to seven")
        End If
        If m_twigs Is Nothing Then
          Return Nothing
        End If
        Return m_twigs(index)
      End Get
    End Property

    ''' <summary>
    ''' Gathers elements from every leaf below this node in twig slot order; an empty tree yields an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Function AllElements() As List(Of T)
      Dim elements As New List(Of T)()
      RecursiveAggregate(elements)
      Return elements
    End Function

    Private Sub RecursiveAggregate(ByVal elements As List(Of T))
      If m_twigs IsNot Nothing Then
        For q As Integer = 0 To max ' branch of 8
          ' visit twigs
          If m_twigs(q) Is Nothing Then
            Continue For
          End If
          m_twigs(q).RecursiveAggregate(elements)
        Next
      ElseIf m_elements IsNot Nothing Then
        elements.AddRange(m_elements)
      End If
    End Sub

    Public ReadOnly Property Elements() As List(Of T)
      Get
        Return m_elements
      End Get
    End Property

    ''' <summary>
    ''' Octants 0 to 3 form the lower-Z half and 4 to 7 the upper half; each half goes around X and
    ''' Y as (low, low), (high, low), (high, high), (low, high), and a coordinate equal to Mid
    ''' counts as high. Example: with Mid (5, 5, 5), the point (7, 2, 8) is high X, low Y and high
    ''' Z, so it gets 5.
    ''' </summary>
    Private Function TwigIndex(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Integer
      If x < m_mid.X Then
        If y < m_mid.Y Then
          If z < m_mid.Z Then
            Return 0
          End If
          Return 4
        End If
        If z < m_mid.Z Then
          Return 3
        End If
        Return 7
      End If
      If y < m_mid.Y Then
        If z < m_mid.Z Then
          Return 1
        End If
        Return 5
      End If
      If z < m_mid.Z Then
        Return 2
      End If
      Return 6
    End Function

    ''' <summary>
    ''' Returns the eighth of m_box that matches the TwigIndex numbering; for the box (0, 0, 0) to
    ''' (10, 10, 10), index 5 gives (5, 0, 5) to (10, 5, 10).
    ''' </summary>
    Private Function TwigVolume(ByVal index As Integer) As Rhino.Geometry.BoundingBox
      Dim min, max As Rhino.Geometry.Point3d
      Select Case index
        Case 0
          min = m_box.PointAt(0, 0, 0)
          max = m_box.PointAt(0.5, 0.5, 0.5)
        Case 1
          min = m_box.PointAt(0.5, 0, 0)
          max = m_box.PointAt(1, 0.5, 0.5)
        Case 2
          min = m_box.PointAt(0.5, 0.5, 0)
          max = m_box.PointAt(1, 1, 0.5)
        Case 3
          min = m_box.PointAt(0, 0.5, 0)
          max = m_box.PointAt(0.5, 1, 0.5)
        Case 4
          min = m_box.PointAt(0, 0, 0.5)
          max = m_box.PointAt(0.5, 0.5, 1)
        Case 5
          min = m_box.PointAt(0.5, 0, 0.5)
          max = m_box.PointAt(1, 0.5, 1)
        Case 6
          min = m_box.PointAt(0.5, 0.5, 0.5)
          max = m_box.PointAt(1, 1, 1)
        Case 7
          min = m_box.PointAt(0, 0.5, 0.5)
          max = m_box.PointAt(0.5, 1, 1)
        Case Else
          'Exception!
          Throw New IndexOutOfRangeException("Trig index must be between zero and seven inclusive")
      End Select
      Return New Rhino.Geometry.BoundingBox(min, max)
    End Function

    Public Sub Insert(ByVal elements As IEnumerable(Of T))
      For Each element As T In elements
        Insert(element)
      Next
    End Sub

    ''' <summary>
    ''' Elements are routed only by comparison with Mid, so a coordinate outside Box still goes to
    ''' the octant on its side rather than being rejected.
    ''' </summary>
    Public Sub Insert(ByVal element As T)
      Dim x As Double = Nothing
      Dim y As Double = Nothing
      Dim z As Double = Nothing
      If m_twigs IsNot Nothing Then
        ' we already have twigs so calculate new index of element and insert
        m_converter(element, x, y, z)
        Dim index As Integer = TwigIndex(x, y, z)
        If m_twigs(index) Is Nothing Then
          ' twig doesn't yet exist so create it.. by creating subset volume for twig
          m_twigs(index) = New Tree3d(Of T)(m_converter, TwigVolume(index), Limit)
        End If
        m_twigs(index).Insert(element)
      Else
        ' add element to elements and subdivide if need be
        If m_elements Is Nothing Then
          m_elements = New List(Of T)()
        End If
        ' add element to list of elements
        m_elements.Add(element)
        ' determine if subdivision is required
        ' A box narrower than 2 * tol on every axis is not split, since its halves would be widened back.
        If m_elements.Count > Limit AndAlso (m_box.Diagonal.X >= 2 * tol OrElse m_box.Diagonal.Y >= 2 * tol OrElse m_box.Diagonal.Z >= 2 * tol) Then
          ' Count must exceed Limit, so with the default of 100 the 101st element triggers the
          ' split and all 101 elements are redistributed.
          SubDivide()
          ' subdivide and redistribute
        End If
      End If
    End Sub

    ''' <summary>
    ''' m_twigs must be assigned before reinserting, because Insert routes into twigs only when
    ''' m_twigs is set; otherwise each element would be appended back to m_elements while that list
    ''' is being enumerated, and List(Of T) throws on that. If every element falls in one octant,
    ''' that twig may split again in turn.
    ''' </summary>
    Private Sub SubDivide()
      ' to subdivide the volume 7 times -> 8
      m_twigs = New Tree3d(Of T)(7) {}
      If m_elements Is Nothing Then
        Return
      End If

      Insert(m_elements)
      m_elements = Nothing
      ' passing a ienumerable version to insert

    End Sub

    ''' <summary>
    ''' Gathers every element, resets this node to an empty leaf and reinserts everything from the
    ''' top, rebuilding the subdivision under the same box and limit; an empty tree stays an empty
    ''' leaf.
    ''' </summary>
    Public Sub Recreate()
      Dim elements As List(Of T) = AllElements()
      ' recreate the lookup tree
      m_twigs = Nothing
      m_elements = Nothing
      If elements.Count > 0 Then
        Insert(elements)
      End If
    End Sub
    ''' <summary>
    ''' Performs a nearest neighbor search
    ''' </summary>
    Public Function NearestPoint(ByVal locus As T, <System.Runtime.InteropServices.Out()> ByRef distance As Double, <System.Runtime.InteropServices.Out()> ByRef closestElement As T) As Tree3dIndex(Of T)
      ' These outputs stay NaN and Nothing when the tree holds no element, and the returned index
      ' is then Nothing too.
      distance = Double.NaN
      closestElement = Nothing
      Dim x As Double = Nothing
      Dim y As Double = Nothing
      Dim z As Double = Nothing
      m_converter(locus, x, y, z)
      ' MaxValue means nothing has been found yet; Search lowers it in place as a squared
      ' distance, so a best of 25 yields a distance of 5.
      Dim smallest As Double = Double.MaxValue
      Dim closest As T = Nothing
      Dim index As New Tree3dIndex(Of T)()


      Search(x, y, z, smallest, closest, index)
      If smallest = Double.MaxValue Then
        Return Nothing
      End If

      ' smallest will be sqr distance at this stage
      distance = Math.Sqrt(smallest)
      closestElement = closest
      Return index
    End Function

    ''' <summary>
    ''' distanceSquared and closestElement carry the best match so far in and out; index records the
    ''' leaf and list position of each improvement, and because only strictly closer matches are
    ''' accepted it ends on the returned element.
    ''' </summary>
    Private Sub Search(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByRef distanceSquared As Double, ByRef closestElement As T, ByVal index As Tree3dIndex(Of T))
      Dim ts As Double
      If m_elements IsNot Nothing AndAlso m_elements.Count > 0 Then
        Dim i As Integer = -1
        Dim smallest As Double = distanceSquared
        ' current smallest
        For q As Integer = 0 To m_elements.Count - 1
          Dim eX, eY, eZ As Double
          m_converter(m_elements(q), eX, eY, eZ)
          ts = (eX - x) * (eX - x) + (eY - y) * (eY - y) + (eZ - z) * (eZ - z)
          ' The strict comparison keeps the earlier element on ties and ignores elements that are
          ' only as close as the best from another leaf.
          If ts < smallest Then
            smallest = ts
            i = q
            ' only keep the new current smallest value
          End If
        Next
        ' i stays -1 when no element here beats the incoming best, and then nothing is changed.
        If i < 0 Then
          Return
        End If
        ' no closer than current smallest
        distanceSquared = smallest
        closestElement = m_elements(i)
        ' always setting the m_elements here should be ok
        index.Index = i
        index.Node = Me
      ElseIf m_twigs IsNot Nothing Then
        ' we have twigs, so compare..... based on a unique permutation for every idx one.. (ugly, but faster)
        Dim twigIdx As Integer = TwigIndex(x, y, z)
        Dim sequence() As Integer
        Select Case twigIdx
          Case 1
            sequence = New Integer(7) {1, 0, 2, 5, 3, 4, 6, 7}
          Case 2
            sequence = New Integer(7) {2, 1, 3, 6, 0, 5, 7, 4}
          Case 3
            sequence = New Integer(7) {3, 0, 2, 7, 1, 4, 6, 5}
          Case 4
            sequence = New Integer(7) {4, 0, 5, 7, 1, 3, 6, 2}
          Case 5
            sequence = New Integer(7) {5, 1, 4, 6, 0, 2, 7, 3}
          Case 6
            sequence = New Integer(7) {6, 2, 5, 7, 1, 3, 4, 0}
          Case 7
            sequence = New Integer(7) {7, 3, 4, 6, 0, 2, 5, 1}
          Case Else
            sequence = New Integer(7) {0, 1, 2, 3, 4, 5, 6, 7}
        End Select
        ' visit twigs
        For Each q As Integer In sequence
          If m_twigs(q) Is Nothing Then
            Continue For
          End If
          Dim vol As Rhino.Geometry.BoundingBox = m_twigs(q).Box
          Dim test As New Rhino.Geometry.Point3d(x, y, z)
          ' ClosestPoint clamps the query onto the twig's box, so the squared gap below is 0 when
          ' the query lies inside the box.
          Dim closest As Rhino.Geometry.Point3d = vol.ClosestPoint(test)
          Dim distSqr As Double = (x - closest.X) * (x - closest.X) + (y - closest.Y) * (y - closest.Y) + (z - closest.Z) * (z - closest.Z)
          ' Twigs farther away than the current best are skipped and equal ones are still
          ' searched; with a best of 4 and a gap of 9, the twig is pruned.
          If distSqr > distanceSquared Then
            Continue For
          End If
          'Continue if candidate
          Dim newelem As T = closestElement
          Dim newdist As Double = distanceSquared

          m_twigs(q).Search(x, y, z, newdist, newelem, index)

          If newdist < distanceSquared Then
            distanceSquared = newdist
            closestElement = newelem
            ' A zero distance cannot be beaten, so the remaining octants are not visited.
            If distanceSquared = 0 Then
              'early bail, we found something 0 away, we're done
              Return
            End If
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Draws only leaves: each one gets a new group holding its box as a Brep and, if it has
    ''' elements, a point cloud of their coordinates, while inner nodes only recurse.
    ''' </summary>
    Public Sub AddToRhinoDocument(ByVal doc As Rhino.RhinoDoc)

      If m_twigs IsNot Nothing Then
        For Each twig As Tree3d(Of T) In m_twigs
          If twig Is Nothing Then
            Continue For
          End If
          twig.AddToRhinoDocument(doc)
        Next
        Return
      End If
      Dim atts As Rhino.DocObjects.ObjectAttributes = doc.CreateDefaultAttributes()
      ' make group
      Dim group As Integer = doc.Groups.Add()
      atts.AddToGroup(group)
      ' draw volume
      doc.Objects.AddBrep(Box.ToBrep(), atts)
      If m_elements IsNot Nothing Then
        Dim list As New Rhino.Collections.Point3dList()

        For Each element As T In m_elements
          Dim x, y, z As Double
          m_converter(element, x, y, z)
          list.Add(x, y, z)
        Next
        doc.Objects.AddPointCloud(list, atts)
      End If
    End Sub
  End Class
End Namespace
