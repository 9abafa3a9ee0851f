' Keeps an input list of polylines and lazily builds smoothed variants of it, cached by index.
' Slot 0 is the input itself. Any other index up to 99 is computed on first request, by breaking
' each input polyline at corners and smoothing the pieces, and is stored for later requests. The
' indexer only reports whether a slot is filled; Reduction fills it.
Imports System.Drawing

Imports Table = Grasshopper.Kernel.Special.GH_PolylineReductionSetManager

Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
    '''<summary>
    ''' GH_PolylineReductionSetManager instances are used to create different levels of 
    ''' polyline smoothness. It is used to store reduction sets, which are simplified polylines 
    ''' containing fewer details of the original geometry.
    '''</summary>
    Public Class GH_PolylineReductionSetManager

        'list of reduction sets, each being a polyline list
        Private m_red As List(Of Polyline)()

        '''<param name="input">input polyline list</param>
        Public Sub New(ByVal input As List(Of Polyline))

            ' Null input is rejected, so slot 0 always holds a list.
            If input Is Nothing Then Throw New ArgumentNullException("input")

            ReDim m_red(0)
            m_red(0) = input

        End Sub

        Default Public ReadOnly Property ReductionExists(ByVal index As Integer) As Boolean
            Get
                ' Indices above 99 map to slot 99, as in Reduction.
                If index > 99 Then index = 99

                ' Negative or not yet allocated slots report False rather than throwing.
                If (index < 0) Or (index >= m_red.Length) Then Return False
                Return (Not m_red(index) Is Nothing)
            End Get
        End Property

        Public ReadOnly Property Reduction(ByVal index As Integer) As List(Of Polyline)
            Get

                If index < 0 Then Throw New IndexOutOfRangeException("index must be larger than or equal to zero.")
                ' Because of the clamp, every index from 99 up shares one cached result.
                If index > 99 Then index = 99

                If ReductionExists(index) Then Return m_red(index)

                If index >= m_red.Length Then
                    ' Grows the array to index+1 slots; skipped slots stay Nothing until they are
                    ' requested.
                    ReDim Preserve m_red(index)
                End If

                m_red(index) = CreateReduction(index)
                Return m_red(index)

            End Get

        End Property

#Region "Private helper methods"

        ''' <summary>
        ''' Concatenates the pieces of every input polyline into one flat list, so the result can
        ''' hold more polylines than the input.
        ''' </summary>
        Private Function CreateReduction(ByVal index As Integer) As List(Of Polyline)

            Dim ret As New List(Of Polyline)

            For Each plin As Polyline In m_red(0)

                Dim red As Polyline() = CreateReduction(plin, index)
                If (red Is Nothing) Then Continue For

                ret.AddRange(red)

            Next

            Return ret

        End Function

        Private Function CreateReduction(ByVal pline As Polyline, ByVal index As Integer) As Polyline()

            Const pi As Double = Math.PI

            ' The tolerance grows with the square root of index. Index 3 gives 0.1*sqrt(9)=0.3, so
            ' the tolerance is 45° + 0.3*90° = 72°.
            Dim angle_mag As Double = 0.1 * Math.Sqrt(3 * index)

            Dim angle_tlr_min As Double = pi * 0.25   '45 degree min
            Dim angle_tlr_max As Double = pi * 0.75   '135 degree max

            'my magic function
            Dim angle_tlr As Double = angle_tlr_min + angle_mag * (angle_tlr_max - angle_tlr_min)

            Dim reduction_set As Polyline() = pline.BreakAtAngles(angle_tlr)

            ' Polylines that BreakAtAngles can't split yield Nothing and are left out by the
            ' caller.
            If (reduction_set Is Nothing) Then Return Nothing

            Dim last_pass As Integer = index
            Dim smooth_factor As Double = 0.5

            For Each plin As Polyline In reduction_set 'reduction_set is an array
                ' 0 To last_pass runs index+1 smoothing passes at factor 0.5 on every piece.
                For i As Integer = 0 To last_pass 'last_pass is the index
                    plin.Smooth(smooth_factor)
                Next
            Next

            Return reduction_set

        End Function

#End Region

    End Class

End Namespace
