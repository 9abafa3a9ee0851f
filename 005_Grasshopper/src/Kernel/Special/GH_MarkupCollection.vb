' Holds a list of Rhino polylines with a lazily computed bounding box, and turns them into a GDI+
' GraphicsPath. Add, Clear, Transform and the indexer setter each reset the cached box to Empty.
' The BoundingBox getter then rebuilds it from all polylines when the cache is not valid.
' ToGraphicsPath flattens each polyline to X and Y, drops near-duplicate points, and adds one
' figure per polyline.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
    '''<summary>
    ''' GH_MarkupCollection is a collection of Polyline instances. 
    ''' Additionally there is a function to convert a set of polylines 
    ''' to a GraphicsPath instance.
    '''</summary>
    Public Class GH_MarkupCollection
        Implements IEnumerable(Of Polyline)

        Friend m_list As List(Of Polyline)
        ''' <summary>
        ''' Cached union of all polyline boxes. BoundingBox.Empty marks it stale, because an empty
        ''' box is not valid and so forces a rebuild.
        ''' </summary>
        Friend m_box As BoundingBox


        Public Sub New()
            m_list = New List(Of Polyline)
        End Sub

        Public Sub Add(ByVal mark As Polyline)

            ' Nothing is silently ignored rather than stored.
            If mark Is Nothing Then Return
            m_list.Add(mark)
            m_box = BoundingBox.Empty

        End Sub

        Public Sub Clear()
            m_list.Clear()
            m_box = BoundingBox.Empty
        End Sub

        Public Sub Transform(ByVal X As Transform)

            For Each itm As Polyline In m_list

                ' Each polyline is transformed where it sits in the list. The box is reset
                ' afterwards because the extents change.
                itm.Transform(X)

            Next

            m_box = BoundingBox.Empty

        End Sub
        Default Public Property Item(ByVal index As Integer) As Polyline

            Get
                Return m_list(index)
            End Get

            Set(ByVal value As Polyline)
                m_list(index) = value
                m_box = BoundingBox.Empty
            End Set

        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return m_list.Count
            End Get
        End Property
        Public ReadOnly Property BoundingBox() As BoundingBox

            Get
                ' An empty collection returns Empty without touching the cache.
                If m_list.Count = 0 Then
                    Return BoundingBox.Empty
                End If

                ' Recomputes only when stale. The union starts from Empty, so the first polyline
                ' box sets the extents.
                If (Not m_box.IsValid) Then

                    m_box = BoundingBox.Empty

                    For Each itm As Polyline In m_list
                        m_box.Union(itm.BoundingBox)
                    Next

                End If

                Return m_box
            End Get

        End Property

        Public Function ToGraphicsPath() As GraphicsPath

            If (m_list.Count = 0) Then Return Nothing

            Dim path As New GraphicsPath()
            Dim apoints As PointF()

            For Each plin As Polyline In m_list

                ' Polylines with fewer than two vertices cannot form a line and are skipped.
                If (plin.Count < 2) Then Continue For
                ReDim apoints(plin.Count - 1)
                Dim last As Integer = 0
                Dim kept As Integer = 0
                Dim x As Single = Convert.ToSingle(plin(0).X)
                Dim y As Single = Convert.ToSingle(plin(0).Y)
                apoints(last) = New PointF(x, y)

                For i As Integer = 1 To plin.Count - 1

                    ' A point closer than 0.5 to the last kept point is dropped. Distance is
                    ' measured in 3D, but only X and Y are drawn. For (0,0),(0.2,0),(1,0) the
                    ' middle point is dropped and (1,0) becomes the second point.
                    If plin(i).DistanceTo(plin(kept)) < 0.5 Then Continue For

                    x = Convert.ToSingle(plin(i).X)
                    y = Convert.ToSingle(plin(i).Y)
                    last += 1
                    kept = i
                    apoints(last) = New PointF(x, y)

                Next

                ' If every later point was dropped, only the start survives and no figure is
                ' added.
                If last = 0 Then Continue For
                ' Trims the array to last+1 points so that AddLines gets no unused trailing (0,0)
                ' entries.
                If last < (plin.Count - 1) Then ReDim Preserve apoints(last)

                ' StartFigure keeps each polyline as a separate figure, not joined to the previous
                ' one.
                path.StartFigure()
                path.AddLines(apoints)

            Next

            ' Every polyline was skipped, so the empty path is disposed and Nothing is returned,
            ' the same as for an empty collection.
            If (path.PointCount = 0) Then

                path.Dispose()
                Return Nothing

            End If

            Return path

        End Function
#Region "IEnumerator, IEnumerable"

        Public Function GetEnumerator() As IEnumerator(Of Polyline) Implements System.Collections.Generic.IEnumerable(Of Polyline).GetEnumerator

            Return m_list.GetEnumerator

        End Function
        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator

            Return m_list.GetEnumerator

        End Function

#End Region

    End Class

End Namespace
