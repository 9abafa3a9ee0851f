Option Explicit On

Imports Grasshopper.Kernel.Graphs
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
  Public MustInherit Class GH_AbstractGraph
    Implements IGH_Graph
    Private m_name As String = String.Empty
    Private m_desc As String = String.Empty

    ''' <summary>
    ''' Creates a new graph with the given name and description.
    ''' </summary>
    Protected Sub New(ByVal nName As String, ByVal nDescription As String)
      m_name = nName
      m_desc = nDescription
      ' Overridable call made from the constructor. A derived CreateGrips runs before the derived
      ' constructor body, so it cannot rely on fields that the body sets.
      Call CreateGrips()
    End Sub

    ''' <summary>
    ''' Maps a unit parameter t to a graph value, for the shared GHGraphToPointArray overload.
    ''' </summary>
    Protected Delegate Function GH_Evaluator(ByVal t As Double) As Double

    ''' <summary>
    ''' User functions, duplication must be done by children.
    ''' </summary>
    Protected MustOverride Function CreateDerivedDuplicate() As GH_AbstractGraph
    ''' <summary>
    ''' Duplication is handled by children.
    ''' </summary>
    Public Overridable Function Duplicate() As IGH_Graph Implements IGH_Graph.Duplicate
      Dim Dup As GH_AbstractGraph = CreateDerivedDuplicate()
      If (Dup Is Nothing) Then Throw New Exception("Graph duplication failed")

      Call Dup.ClearGrips()
      Call Dup.CreateGrips()
      ' Name and description are copied here, so CreateDerivedDuplicate does not have to carry
      ' them over.
      Dup.m_name = m_name
      Dup.m_desc = m_desc

      Return Dup
    End Function

    Public Overridable Sub PrepareForUse() Implements IGH_Graph.PrepareForUse
      ' Clearing first unhooks the old grips so they no longer drive this graph. UpdateEquation
      ' runs last so that it sees the new grip set.
      Call ClearGrips()
      Call CreateGrips()
      Call UpdateEquation()
    End Sub

    Public MustOverride Function ValueAt(ByVal t As Double) As Double Implements IGH_Graph.ValueAt
    Public MustOverride Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
    Public MustOverride Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
    Public MustOverride ReadOnly Property GraphTypeID As Guid Implements IGH_Graph.GraphTypeID
    Public MustOverride ReadOnly Property Icon_16x16 As Image Implements IGH_Graph.Icon_16x16
    Public MustOverride ReadOnly Property IsValid As Boolean Implements IGH_Graph.IsValid

    ''' <summary>
    ''' Occurs when the graph is changed, interactively or programmatically.
    ''' </summary>
    Public Event GraphChanged(ByVal sender As IGH_Graph, ByVal bIntermediate As Boolean) Implements IGH_Graph.GraphChanged
    Public Sub OnGraphChanged(ByVal bIntermediate As Boolean) Implements IGH_Graph.OnGraphChanged
      RaiseEvent GraphChanged(Me, bIntermediate)
    End Sub

    ''' <summary>
    ''' Gets the short name of the graph.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGH_Graph.Name
      Get
        Return m_name
      End Get
    End Property
    ''' <summary>
    ''' Gets the long description of the graph.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IGH_Graph.Description
      Get
        Return m_desc
      End Get
    End Property

    ''' <summary>
    ''' Looks for the first intersection with a vertical line at 'offset' and returns Y coordinate of that intersection.
    ''' I've coded a special scenario where offset is less than or equal to 0.0 (indicates asking for start point) or larger than
    ''' or equal to 1.0 (indicates asking for end point). I'm doing this to avoid unneccessary intersection computation here.
    ''' </summary>
    Protected Shared Function IntersectionEvaluate(ByVal C As Curve, ByVal offset As Double) As Double

      ' Special situation first, this will still slow any evaluation down.
      If (offset <= 0.0) Then Return C.PointAtStart.Y
      If (offset >= 1.0) Then Return C.PointAtEnd.Y

      ' The probe line only covers Y from -100 to +100. A curve crossing outside that band gives
      ' no event, and NaN is returned.
      Dim vertical As New Line(New Point3d(offset, -100.0, 0.0), New Point3d(offset, +100.0, 0.0))
      ' The intersection tolerance is 1e-6 and the overlap tolerance is 1e-3.
      Dim events As CurveIntersections = Intersection.CurveCurve(C, New LineCurve(vertical), _
                                                                 1.0 * 10 ^ -6, _
                                                                 1.0 * 10 ^ -3)

      If events Is Nothing Then Return Double.NaN
      If events.Count = 0 Then Return Double.NaN

      ' The Y of the first reported event is taken, measured on C rather than on the probe line.
      Return events(0).PointA.Y

    End Function

#Region "Grips"

    ''' <summary>
    ''' This is empty by default. It is called after the grips are rebuilt and after any grip
    ''' changes.
    ''' </summary>
    Protected Overridable Sub UpdateEquation()

    End Sub 'UpdateEquation
    Private m_grips As New List(Of GH_GraphGrip)

    ''' <summary>
    ''' Gets a collection of all control grips, ordered as they would occur on a graph (i.e. by X coordinate).
    ''' </summary>
    Public ReadOnly Property Grips() As List(Of GH_GraphGrip) Implements IGH_Graph.Grips
      Get
        Return m_grips
      End Get
    End Property
    ''' <summary>
    ''' Registers a new grip with this graph.
    ''' </summary>
    ''' <param name="Grip">Grip to add to graph.</param>
    Protected Sub AddGrip(ByVal Grip As GH_GraphGrip)
      ' A grip's index is its position in the list, so it restarts at 0 after ClearGrips.
      Grip.SetIndex(m_grips.Count)
      m_grips.Add(Grip)
      AddHandler Grip.GripChanged, AddressOf GripChanged
    End Sub
    ''' <summary>
    ''' Clears out all grips.
    ''' </summary>
    Protected Sub ClearGrips()
      For Each grip As GH_GraphGrip In m_grips
        ' Every grip added through AddGrip is hooked, so each one is unhooked here before the list
        ' is emptied.
        RemoveHandler grip.GripChanged, AddressOf GripChanged
      Next
      m_grips.Clear()
    End Sub
    ''' <summary>
    ''' When a graph is loaded into the GUI, grips are automatically cleared and destroyed.
    ''' You must override CreateGrips() and to create the grips you want at startup.
    ''' </summary>
    Protected Overridable Sub CreateGrips()

    End Sub
    Private Sub GripChanged(ByVal sender As GH_GraphGrip, ByVal bIntermediate As Boolean)
      Call Internal_GripChanged(sender, bIntermediate)
    End Sub
    Protected Overridable Sub Internal_GripChanged(ByVal grip As GH_GraphGrip, ByVal bIntermediate As Boolean)
      ' The grip is limited to the unit domain before the equation is rebuilt from it. This base
      ' handler does not raise GraphChanged.
      grip.LimitToUnitDomain(True, True)
      Call UpdateEquation()
    End Sub

#End Region

#Region "Graph Creation"

    ''' <summary>
    ''' Override this method if you need to flush out all cached values.
    ''' </summary>
    Public Overridable Sub ClearCaches() Implements IGH_Graph.ClearCaches
    End Sub
    ''' <summary>
    ''' Generate graph path for this graph in a rectangle appropriate for drawing the graph.
    ''' Graph path is an array of points in local coordinates.
    ''' </summary>
    ''' <param name="reg">Graph region in pixels.</param>
    Public Overridable Function GDI_GraphPath(ByVal reg As RectangleF) As PointF() Implements IGH_Graph.GDI_GraphPath
      Return GHGraphToPointArray(reg, 2.0)
    End Function
    ''' <summary>
    ''' Generates a graph path array using pix_accuracy offsets along the X direction.
    ''' </summary>
    ''' <param name="reg">     Pixel Region</param>
    ''' <param name="pix_accuracy">Accuracy</param>
    ''' <returns>Array with path information.</returns>
    Protected Function GHGraphToPointArray(ByVal reg As RectangleF, ByVal pix_accuracy As Double) As PointF()

      Dim Path As New List(Of PointF)
      Dim resolution As Double = (reg.Width / pix_accuracy)
      Dim step_size As Double = (1.0 / resolution)

      ' The upper bound adds half a step so that accumulated rounding cannot drop a sample meant
      ' to land on 1.0. With a width of 200 and pix_accuracy of 2, the step is 0.01 and about 101
      ' samples are taken. X stays in the unit range and is not converted to pixels.
      For x_offset As Double = 0.0 To 1.0 + step_size * 0.5 Step step_size

        Dim val As Double = ValueAt(x_offset)
        ' A NaN value is stored as -1.0 so that every sample still yields one point in the path.
        If Double.IsNaN(val) Then val = -1.0
        Path.Add(New PointF(x_offset, val))

      Next

      ' The last loop sample can fall up to half a step short of or past 1.0. If it is more than
      ' 0.001 away, an exact sample at 1.0 is appended. For example, a step of 0.6 gives samples
      ' at 0, 0.6 and 1.2, and then 1.0 is added.
      If Math.Abs(Path(Path.Count - 1).X - 1) > 0.001 Then
        Dim val As Double = ValueAt(1.0)
        If Double.IsNaN(val) Then val = -1.0
        Path.Add(New PointF(1.0, val))
      End If

      Return Path.ToArray
    End Function
    ''' <summary>
    ''' This is an overload that takes as input a delegate instead of a graph object. This allows you
    ''' to hook into a more mature evaluation system.
    ''' </summary>
    ''' <remarks>GHGraphs are treated as delegates whose output should be used as input for this method.</remarks>
    Protected Shared Function GHGraphToPointArray(ByVal reg As RectangleF, ByVal pix_accuracy As Double, ByVal eval As GH_Evaluator) As PointF()

      Dim Path As New List(Of PointF)
      Dim resolution As Double = (reg.Width / pix_accuracy)
      Dim step_size As Double = (1.0 / resolution)

      ' The bound rule is the same as in the instance overload. The values come from the delegate
      ' instead of ValueAt.
      For x_offset As Double = 0.0 To 1.0 + step_size * 0.5 Step step_size

        Dim val As Double = eval(x_offset)
        If Double.IsNaN(val) Then val = -1.0
        Path.Add(New PointF(x_offset, val))

      Next

      ' An exact endpoint at 1.0 is appended when the last sample missed it by more than 0.001.
      If Math.Abs(Path(Path.Count - 1).X - 1) > 0.001 Then
        Dim val As Double = eval(1.0)
        If Double.IsNaN(val) Then val = -1.0
        Path.Add(New PointF(1.0, val))
      End If

      Return Path.ToArray
    End Function
    ''' <summary>
    ''' Generates a graph pathway in local coordinates from a parameterized rhino curve.
    ''' </summary>
    ''' <param name="Crv">Rhino Curve to extract information from.</param>
    ''' <param name="dest">Destination region.</param>
    ''' <returns>Array of graph path point information.</returns>
    Protected Shared Function CurveToPointFArray(ByVal Crv As Curve, ByVal dest As RectangleF) As PointF()

      If (Crv Is Nothing) Then Return Nothing

      Dim Path As New List(Of PointF)
      ' The step is the finer of 1% per span and one step per destination pixel. With 4 spans and
      ' a width of 200, this is Min(0.0025, 0.005) = 0.0025, or about 401 samples.
      Dim pixel_resolution As Double = Math.Min(0.01 / Crv.SpanCount, 1.0 / dest.Width)
      Dim parametric_resolution As Double = 1.0 + pixel_resolution * 0.5

      For x_offset As Double = 0.0 To parametric_resolution Step pixel_resolution
        ' x_offset is a normalised fraction of the curve domain, mapped here to a real curve
        ' parameter.
        Dim t As Double = Crv.Domain.ParameterAt(x_offset)
        Dim P As Point3d = Crv.PointAt(t)
        Path.Add(New PointF(P.X, P.Y))
      Next

      Return Path.ToArray
    End Function

#End Region

#Region "Graph Rendering"

    Public Overridable Sub Draw_PostRenderGraph(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer) Implements IGH_Graph.Draw_PostRenderGraph
    End Sub
    Public Overridable Sub Draw_PostRenderGrid(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer) Implements IGH_Graph.Draw_PostRenderGrid
    End Sub
    Public Overridable Sub Draw_PostRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer, ByVal index As Integer) Implements IGH_Graph.Draw_PostRenderGrip
    End Sub
    Public Overridable Sub Draw_PostRenderTags(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer) Implements IGH_Graph.Draw_PostRenderTags
    End Sub

    Public Overridable Function Draw_PreRenderGraph(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer) As GH_GraphDrawInstruction Implements IGH_Graph.Draw_PreRenderGraph
      Return GH_GraphDrawInstruction.none
    End Function
        Public Overridable Function Draw_PreRenderGrid(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer) As GH_GraphDrawInstruction Implements IGH_Graph.Draw_PreRenderGrid
            Return GH_GraphDrawInstruction.none
        End Function
        Public Overridable Function Draw_PreRenderGrip(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer, ByVal index As Integer) As GH_GraphDrawInstruction Implements IGH_Graph.Draw_PreRenderGrip
            Return GH_GraphDrawInstruction.none
        End Function
    Public Overridable Function Draw_PreRenderTags(ByVal g As System.Drawing.Graphics, ByVal cnt As GH_GraphContainer) As GH_GraphDrawInstruction Implements IGH_Graph.Draw_PreRenderTags
            Return GH_GraphDrawInstruction.none
    End Function

#End Region

    Public Overridable Function EmitProxyObject() As IGH_GraphProxyObject Implements IGH_Graph.EmitProxyObject
        Return New GH_GraphProxyObject(Me)
    End Function
  End Class
End Namespace
