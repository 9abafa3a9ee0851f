' Lets the user edit a MeshingParameters object through check boxes and digit scrollers. The
' Parameters setter copies each setting into its control, and each control's change handler writes
' the new value back into the same stored object, then raises MeshingParametersChanged. The stored
' field also acts as a gate: while it is Nothing, every handler does nothing, so the setter's own
' control updates are not echoed back as edits. Angles are stored in radians on the object but
' shown in degrees.
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas


Namespace Grasshopper.GUI
  Partial Public Class GH_MeshingParametersFrontEnd

    Public Sub New()
      InitializeComponent()
    End Sub

    ''' <summary>
    ''' Falls back to the FastRenderMesh preset only at run time and only if no caller set
    ''' Parameters before the control loaded, so an earlier assignment is kept.
    ''' </summary>
    Private Sub GH_MeshingParametersFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load
      If Not DesignMode AndAlso m_parameters Is Nothing Then
        Parameters = MeshingParameters.FastRenderMesh
      End If
    End Sub


    Public Delegate Sub MeshingParametersChangedEventHandler(sender As Object, e As GH_MeshingParametersEventArgs)
    Public Event MeshingParametersChanged As MeshingParametersChangedEventHandler
    ''' <summary>
    ''' Does nothing while no parameters are bound. Listeners receive the stored object itself,
    ''' which the handlers have already changed in place.
    ''' </summary>
    Private Sub OnMeshingParametersChanged()
      If Not m_parameters Is Nothing Then
        RaiseEvent MeshingParametersChanged(Me, New GH_MeshingParametersEventArgs(m_parameters))
      End If
    End Sub

    ''' <summary>
    ''' Stays Nothing while the setter fills the controls, which disables every change handler
    ''' below. The bound object is edited directly rather than through a copy.
    ''' </summary>
    Private m_parameters As MeshingParameters
    Public Property Parameters As MeshingParameters
      Get
        Return m_parameters
      End Get
      Set(value As MeshingParameters)
        ' Clearing the field first means each control assignment below reaches a handler that sees
        ' Nothing and skips writing or raising. Assigning the field last means setting Parameters
        ' raises no MeshingParametersChanged.
        m_parameters = Nothing
        ' A Nothing argument is treated as a request for the FastRenderMesh preset, so the getter
        ' returns Nothing only before any assignment.
        If value Is Nothing Then value = MeshingParameters.FastRenderMesh

        SimplePlanes.Checked = value.SimplePlanes
        JaggedSeams.Checked = value.JaggedSeams
        RefineGrid.Checked = value.RefineGrid
        MinimumGridCount.Value = CDec(value.GridMinCount)
        MaximumGridCount.Value = CDec(value.GridMaxCount)
        GridAmplification.Value = CDec(value.GridAmplification)
        ' GridAngle is held in radians, and the scroller shows degrees; for example, π/6 radians
        ' appears as 30.
        GridAngle.Value = CDec(RhinoMath.ToDegrees(value.GridAngle))
        GridAspectRatio.Value = CDec(value.GridAspectRatio)
        MinimumEdgeLength.Value = CDec(value.MinimumEdgeLength)
        MaximumEdgeLength.Value = CDec(value.MaximumEdgeLength)
        RefineAngle.Value = CDec(RhinoMath.ToDegrees(value.RefineAngle))
        RelativeTolerance.Value = CDec(value.RelativeTolerance)
        Tolerance.Value = CDec(value.Tolerance)
        ' Setting the field here re-enables the handlers, so only later user edits update the
        ' object.
        m_parameters = value


      End Set
    End Property

#Region "Event Handlers"
    ''' <summary>
    ''' Each handler below follows the same pattern. It writes its one control's value into the
    ''' bound object and then notifies listeners, and it is skipped while nothing is bound.
    ''' </summary>
    Private Sub RefineGrid_CheckedChanged(sender As Object, e As EventArgs) Handles RefineGrid.CheckedChanged
      If Not m_parameters Is Nothing Then
        m_parameters.RefineGrid = RefineGrid.Checked
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub SimplePlanes_CheckedChanged(sender As Object, e As EventArgs) Handles SimplePlanes.CheckedChanged
      If Not m_parameters Is Nothing Then
        m_parameters.SimplePlanes = SimplePlanes.Checked
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub JaggedSeams_CheckedChanged(sender As Object, e As EventArgs) Handles JaggedSeams.CheckedChanged
      If Not m_parameters Is Nothing Then
        m_parameters.JaggedSeams = JaggedSeams.Checked
        OnMeshingParametersChanged()
      End If
    End Sub
    ''' <summary>
    ''' CInt rounds the Decimal to the nearest integer, and a value exactly halfway rounds to the
    ''' even integer, so 2.5 becomes 2.
    ''' </summary>
    Private Sub MinimumGridCount_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles MinimumGridCount.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.GridMinCount = CInt(MinimumGridCount.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub MaximumGridCount_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles MaximumGridCount.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.GridMaxCount = CInt(MaximumGridCount.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub GridAmplification_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GridAmplification.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.GridAmplification = CDbl(GridAmplification.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    ''' <summary>
    ''' Converts the displayed degrees back to radians, the reverse of the setter's conversion; for
    ''' example, 30 becomes about 0.5236.
    ''' </summary>
    Private Sub GridAngle_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GridAngle.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.GridAngle = RhinoMath.ToRadians(CDbl(GridAngle.Value))
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub GridAspectRatio_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles GridAspectRatio.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.GridAspectRatio = CDbl(GridAspectRatio.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub MinimumEdgeLength_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles MinimumEdgeLength.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.MinimumEdgeLength = CDbl(MinimumEdgeLength.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub MaximumEdgeLength_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles MaximumEdgeLength.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.MaximumEdgeLength = CDbl(MaximumEdgeLength.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub Tolerance_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles Tolerance.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.Tolerance = CDbl(Tolerance.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    Private Sub RelativeTolerance_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles RelativeTolerance.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.RelativeTolerance = CDbl(RelativeTolerance.Value)
        OnMeshingParametersChanged()
      End If
    End Sub
    ''' <summary>
    ''' RefineAngle also goes from degrees on screen to radians on the object, matching how the
    ''' setter displays it.
    ''' </summary>
    Private Sub RefineAngle_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles RefineAngle.ValueChanged
      If Not m_parameters Is Nothing Then
        m_parameters.RefineAngle = RhinoMath.ToRadians(CDbl(RefineAngle.Value))
        OnMeshingParametersChanged()
      End If
    End Sub
#End Region

  End Class
End Namespace
