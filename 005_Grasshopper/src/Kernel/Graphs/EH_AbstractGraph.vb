' Abstract base for graphs that map a parameter t in the unit range to a value. It owns a grip
' list that is rebuilt on construction, duplication and PrepareForUse. A change on a grip flows
' through its GripChanged event to Internal_GripChanged, which clamps the grip to the unit domain
' and calls UpdateEquation. The drawing helpers sample ValueAt, a delegate or a curve across the
' display width and return PointF arrays. All draw hooks default to doing nothing.
#Region "Imports"
Imports rl = RMA.OpenNURBS
Imports System.Drawing
#End Region

Namespace Grasshopper.Kernel.Graphs

    Public MustInherit Class EH_AbstractGraph
        Implements IEH_Graph

#Region "Members"
        Private m_name As String = String.Empty
        Private m_desc As String = String.Empty
        ''' <summary>
        ''' Each grip stored here has its GripChanged event wired to this graph; AddGrip and
        ''' ClearGrips keep list membership and subscriptions in step.
        ''' </summary>
        Private m_grips As New List(Of EH_GraphGrip)
#End Region

#Region "Constructors"
        ''' <summary>
        ''' CreateGrips runs from the base constructor, before the derived constructor body and its
        ''' field initialisers, so overrides must not depend on derived state set there.
        ''' </summary>
        Protected Sub New(ByVal nName As String, ByVal nDescription As String)
            m_name = nName
            m_desc = nDescription
            CreateGrips()
        End Sub
#End Region

#Region "Operators"

#End Region

#Region "Functions"

        ''' <summary>
        ''' Must return a new instance of the derived type holding its graph-specific state;
        ''' returning Nothing makes Duplicate throw.
        ''' </summary>
        Protected MustOverride Function CreateDerivedDuplicate() As EH_AbstractGraph
        ''' <summary>
        ''' Grips are cleared and rebuilt on the copy, so it holds its own set attached to its own
        ''' handler whatever CreateDerivedDuplicate produced. Name and description are then copied
        ''' across.
        ''' </summary>
        Public Overridable Function Duplicate() As IEH_Graph Implements IEH_Graph.Duplicate
            Dim dup As EH_AbstractGraph = CreateDerivedDuplicate()
            If dup Is Nothing Then Throw New Exception("Graph duplication failed")
            dup.ClearGrips()
            dup.CreateGrips()

            dup.m_name = m_name
            dup.m_desc = m_desc
            Return dup
        End Function

        ''' <summary>
        ''' Rebuilds the grips and only then recomputes the equation, so UpdateEquation sees the
        ''' fresh grip set.
        ''' </summary>
        Public Overridable Sub PrepareForUse() Implements IEH_Graph.PrepareForUse
            ClearGrips()
            CreateGrips()
            UpdateEquation()
        End Sub

        Public Overridable Function EmitProxyObject() As IEH_GraphProxyObject Implements IEH_Graph.EmitProxyObject
            Return New EH_GraphProxyObject(Me)
        End Function

#Region "eventing"
        ''' <summary>
        ''' bIntermediate is passed through unchanged, letting listeners tell in-progress edits from
        ''' final ones.
        ''' </summary>
        Public Event GraphChanged(ByVal sender As IEH_Graph, ByVal bIntermediate As Boolean) Implements IEH_Graph.GraphChanged
        ''' <summary>
        ''' Raises GraphChanged with this graph as sender; callers decide when a change warrants
        ''' notification.
        ''' </summary>
        Public Sub OnGraphChanged(ByVal bIntermediate As Boolean) Implements IEH_Graph.OnGraphChanged
            RaiseEvent GraphChanged(Me, bIntermediate)
        End Sub
#End Region

#Region "serialisation"
        Public MustOverride Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements IEH_Graph.Write
        Public MustOverride Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements IEH_Graph.Read
#End Region

#Region "evaluating"
        ''' <summary>
        ''' Signature for the shared EhGraphToPointArray overload, so functions other than ValueAt
        ''' can be sampled.
        ''' </summary>
        Protected Delegate Function EH_Evaluator(ByVal t As Double) As Double
        ''' <summary>
        ''' The sampling helpers map a NaN result to -1 instead of passing it on.
        ''' </summary>
        Public MustOverride Function ValueAt(ByVal t As Double) As Double Implements IEH_Graph.ValueAt
#End Region

#Region "intersector"
        ''' <summary>
        ''' Reads the curve as y over x. An offset at or below 0 gives the start point's y and one
        ''' at or above 1 gives the end point's y. Otherwise a vertical segment at x = offset,
        ''' spanning y from -100 to 100, is intersected with the curve and the first hit's y is
        ''' returned. No hit gives NaN. For example, offset 0.25 gives the segment
        ''' (0.25,-100,0)-(0.25,100,0).
        ''' </summary>
        Protected Shared Function IntersectionEvaluate(ByVal C As rl.IOnCurve, ByVal offset As Double) As Double

            If offset <= 0 Then
                Return C.PointAtStart.y
            ElseIf offset >= 1 Then
                Return C.PointAtEnd.y
            End If

            ' Static locals are shared by every call, so the line and event buffer are reset
            ' before use rather than reallocated.
            Static xline As New rl.OnLine
            Static ints As New rl.ArrayOnX_EVENT

            xline.from.Set(offset, -100, 0)
            xline.to.Set(offset, 100, 0)
            ' Empties events left over from a previous call before intersecting.
            ints.Destroy()
            C.IntersectCurve(New rl.OnLineCurve(xline), ints)

            If ints.Count = 0 Then
                Return Double.NaN
            Else
                ' Only the first event's first curve point is used, even when the curve crosses
                ' the line several times.
                Dim val As Double = ints.First.m_pointA(0).y
                ints.Destroy()
                Return val
            End If

        End Function
#End Region

#Region "grips"
        ''' <summary>
        ''' Returns the live list, not a copy, so outside edits bypass AddGrip's indexing and event
        ''' wiring.
        ''' </summary>
        Public ReadOnly Property Grips() As List(Of EH_GraphGrip) Implements IEH_Graph.Grips
            Get
                Return m_grips
            End Get
        End Property

        ''' <summary>
        ''' The index is the list count before adding, so grips are numbered 0, 1, 2… in the order
        ''' they are added.
        ''' </summary>
        Protected Sub AddGrip(ByVal Grip As EH_GraphGrip)
            Grip.SetIndex(m_grips.Count)
            m_grips.Add(Grip)
            AddHandler Grip.GripChanged, AddressOf GripChanged
        End Sub
        ''' <summary>
        ''' Unsubscribes every grip before emptying the list, so discarded grips can no longer
        ''' trigger UpdateEquation on this graph.
        ''' </summary>
        Protected Sub ClearGrips()
            For Each grip As EH_GraphGrip In m_grips
                RemoveHandler grip.GripChanged, AddressOf GripChanged
            Next
            m_grips.Clear()
        End Sub
        ''' <summary>
        ''' Default creates no grips; derived graphs override this and call AddGrip.
        ''' </summary>
        Protected Overridable Sub CreateGrips()
        End Sub
        Private Sub GripChanged(ByVal sender As EH_GraphGrip, ByVal bIntermediate As Boolean)
            Internal_GripChanged(sender, bIntermediate)
        End Sub
        ''' <summary>
        ''' Clamps the moved grip in both directions to the unit domain, then recomputes the
        ''' equation. This default does not raise GraphChanged.
        ''' </summary>
        Protected Overridable Sub Internal_GripChanged(ByVal grip As EH_GraphGrip, ByVal bIntermediate As Boolean)
            grip.LimitToUnitDomain(True, True)
            UpdateEquation()
        End Sub

        Protected Overridable Sub UpdateEquation()
        End Sub
#End Region

#Region "draw methods"
        Public Overridable Sub ClearCaches() Implements IEH_Graph.ClearCaches
        End Sub

        ''' <summary>
        ''' Samples the graph every 2 pixels of the region's width.
        ''' </summary>
        Public Overridable Function GDI_GraphPath(ByVal reg As RectangleF) As PointF() Implements IEH_Graph.GDI_GraphPath
            Return EhGraphToPointArray(reg, 2)
        End Function
        ''' <summary>
        ''' Returns points in graph space (t, value), not pixel space; reg supplies only its width.
        ''' For example, width 200 at accuracy 2 gives 100 steps with t_delta 0.01, and the loop
        ''' bound 1.005 absorbs rounding. If the last sampled t still lies more than 0.001 from 1,
        ''' an exact sample at t = 1 is appended so the path always ends at 1.
        ''' </summary>
        Protected Function EhGraphToPointArray(ByVal reg As RectangleF, ByVal pix_accuracy As Double) As PointF()

            Dim lst As New List(Of PointF)
            Dim pix_count As Double = reg.Width / pix_accuracy
            Dim t_delta As Double = 1.0 / pix_count
            For t As Double = 0 To 1 + (0.5 * (t_delta)) Step (t_delta)
                Dim val As Double = ValueAt(t)
                If (Double.IsNaN(val)) Then val = -1.0
                lst.Add(New PointF(Convert.ToSingle(t), Convert.ToSingle(val)))
            Next
            Dim last As PointF = lst.Item(lst.Count - 1)
            If Math.Abs(last.X - 1) > 0.001 Then
                Dim fin As Double = ValueAt(1)
                If (Double.IsNaN(fin)) Then fin = -1.0
                lst.Add(New PointF(1.0F, Convert.ToSingle(fin)))
            End If
            Return lst.ToArray

        End Function
        ''' <summary>
        ''' Same sampling as the instance overload, but evaluates the supplied delegate instead of
        ''' ValueAt, so shared code can plot any function.
        ''' </summary>
        Protected Shared Function EhGraphToPointArray(ByVal reg As RectangleF, ByVal pix_accuracy As Double, ByVal eval As EH_Evaluator) As PointF()

            Dim lst As New List(Of PointF)
            Dim pix_count As Double = reg.Width / pix_accuracy
            Dim t_delta As Double = 1.0 / pix_count
            For t As Double = 0 To 1 + (0.5 * (t_delta)) Step (t_delta)
                Dim val As Double = eval(t)
                If (Double.IsNaN(val)) Then val = -1.0
                lst.Add(New PointF(Convert.ToSingle(t), Convert.ToSingle(val)))
            Next
            Dim last As PointF = lst.Item(lst.Count - 1)
            If Math.Abs(last.X - 1) > 0.001 Then
                Dim fin As Double = eval(1)
                If (Double.IsNaN(fin)) Then fin = -1.0
                lst.Add(New PointF(1.0F, Convert.ToSingle(fin)))
            End If
            Return lst.ToArray

        End Function
        ''' <summary>
        ''' Returns Nothing for a null curve. The step is the smaller of 0.01 per span and one pixel
        ''' of width. For example, 4 spans and width 200 give min(0.0025, 0.005) = 0.0025, about 401
        ''' points. Each normalised step is mapped into the curve domain; x and y are kept and z is
        ''' dropped.
        ''' </summary>
        Protected Shared Function OnCurveToPointFArray(ByVal Crv As rl.IOnCurve, ByVal dest As RectangleF) As PointF()

            If (Crv Is Nothing) Then Return Nothing

            Dim lst As New List(Of PointF)

            Dim pix_accuracy As Double = System.Math.Min(Convert.ToDouble(0.01 / Convert.ToDouble(Crv.SpanCount)), (1 / dest.Width))

            ' Unlike EhGraphToPointArray, no exact end sample is appended, so the last point may
            ' fall slightly short of the curve end.
            For lNETp As Double = 0 To 1.0 + (0.5 * pix_accuracy) Step pix_accuracy
                Dim oNv As Double = Crv.Domain.ParameterAt(lNETp)
                Dim lPt As rl.On3dPoint = Crv.PointAt(oNv)
                lst.Add(New PointF(Convert.ToSingle(lPt.x), Convert.ToSingle(lPt.y)))
            Next lNETp

            Return lst.ToArray

        End Function

        ''' <summary>
        ''' Post-render hooks do nothing and pre-render hooks return EH_GraphDrawInstruction.none;
        ''' derived graphs override only the stages they customise.
        ''' </summary>
        Public Overridable Sub Draw_PostRenderGraph(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer) Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PostRenderGraph
        End Sub
        Public Overridable Sub Draw_PostRenderGrid(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer) Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PostRenderGrid
        End Sub
        Public Overridable Sub Draw_PostRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer, ByVal index As Integer) Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PostRenderGrip
        End Sub
        Public Overridable Sub Draw_PostRenderTags(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer) Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PostRenderTags
        End Sub

        Public Overridable Function Draw_PreRenderGraph(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer) As Grasshopper.Kernel.Graphs.EH_GraphDrawInstruction Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PreRenderGraph
            Return EH_GraphDrawInstruction.none
        End Function
        Public Overridable Function Draw_PreRenderGrid(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer) As Grasshopper.Kernel.Graphs.EH_GraphDrawInstruction Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PreRenderGrid
            Return EH_GraphDrawInstruction.none
        End Function
        Public Overridable Function Draw_PreRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer, ByVal index As Integer) As Grasshopper.Kernel.Graphs.EH_GraphDrawInstruction Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PreRenderGrip
            Return EH_GraphDrawInstruction.none
        End Function
        Public Overridable Function Draw_PreRenderTags(ByVal g As System.Drawing.Graphics, ByVal cnt As Grasshopper.Kernel.Graphs.EH_GraphContainer) As Grasshopper.Kernel.Graphs.EH_GraphDrawInstruction Implements Grasshopper.Kernel.Graphs.IEH_Graph.Draw_PreRenderTags
            Return EH_GraphDrawInstruction.none
        End Function
#End Region

#End Region

#Region "Properties"
        Public ReadOnly Property Name() As String Implements IEH_Graph.Name
            Get
                Return m_name
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements IEH_Graph.Description
            Get
                Return m_desc
            End Get
        End Property
#End Region

    End Class

End Namespace
