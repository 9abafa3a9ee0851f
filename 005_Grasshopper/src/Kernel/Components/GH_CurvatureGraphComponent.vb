Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports System.Drawing
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
Public Class GH_CurvatureGraphComponent
    Inherits GH_Component

    ''' <summary>
    ''' Holds one solved curve with the density and scale it is drawn with; one instance is added
    ''' per valid input item.
    ''' </summary>
    Friend Class GH_CurvatureGraph
        Friend m_curve As Curve
        Friend m_density As Integer
        Friend m_scale As Integer

        Friend Sub New(ByVal curve As Curve, ByVal density As Integer, ByVal scale As Integer)
            ' A copy is stored, so later changes to the incoming curve do not alter a graph that
            ' is already drawn.
            m_curve = curve.DuplicateCurve()
            m_density = density
            m_scale = scale
        End Sub
    End Class

    ''' <summary>
    ''' Graphs pile up across all iterations of a solution and are only emptied in ClearData.
    ''' </summary>
    Private m_graphs As List(Of GH_CurvatureGraph)

#Region "Component Interface"
    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{7376FE41-74EC-497e-B367-1FFE5072608B}")
        End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of GH_CurvatureGraphComponent
    ''' </summary>
    Public Sub New()
        MyBase.New("Curvature Graph", "CrvGraph", "Draws Rhino Curvature Graphs.", "Curve", "Analysis")
        m_graphs = New List(Of GH_CurvatureGraph)
    End Sub

    ''' <summary>
    ''' Registers all the input parameters.
    ''' </summary>
    ''' <param name="pManager">Parameter Manager</param>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddCurveParameter("Curve", "C", "Curve for Curvature graph display", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Density", "D", "Sampling density of the Graph", GH_ParamAccess.item, 5)
        pManager.AddIntegerParameter("Scale", "S", "Scale of graph", GH_ParamAccess.item, 105)
        ' Hides the curve parameter's own preview, so only the graph is shown.
        pManager.HideParameter(0)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters.
    ''' </summary>
    ''' <param name="pManager">Parameter Manager</param>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    End Sub

    ''' <summary>Remove all graphs from this analysis component.</summary>
    Public Overrides Sub ClearData()
        MyBase.ClearData()
        ' Without this, graphs from earlier solutions would keep drawing next to the new ones.
        m_graphs.Clear()
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        Dim graph As GH_Curve = Nothing
        Dim density = 0, scale = 0

        ' A missing input skips this item entirely, with no graph and no message.
        If Not DA.GetData(0, graph) Then Return
        If Not DA.GetData(1, density) Then Return
        If Not DA.GetData(2, scale) Then Return

        ' Invalid curves are dropped silently.
        If graph.IsValid Then
            ' Non-positive densities are raised to 1 rather than rejected, so -3 draws at density
            ' 1.
            If density <= 0 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The Density of a curvature graph must be larger than zero.")
                density = 1
            End If
            ' Scales under 20 are raised to 20, so a scale of 5 draws as 20.
            If scale < 20 Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The Scale of a curvature graph must be larger than or equal to 20.")
                scale = 20
            End If
            m_graphs.Add(New GH_CurvatureGraph(graph.Value, density, scale))
        End If
    End Sub


    Protected Friend Overrides Function HtmlHelp_Source() As String
        Dim formatter As New Grasshopper.GUI.HTML.GH_HtmlFormatter(Me)
        formatter.Title = "Curvature Graph"
        formatter.Description = "Renders a standard Rhino Curvature Graph. See the Rhino helpfile for details on settings."
        formatter.ContactURI = "https://forum.example/"
        Return formatter.HtmlFormat()
    End Function

    ''' <summary>
    ''' This function gets called whenever a wire needs to be highlighted in 
    ''' the viewport. We take this opportunity to draw all the curvature graphs.
    ''' </summary>
    Public Overrides Sub DrawViewportWires(args As IGH_PreviewArgs)
        If (m_graphs Is Nothing OrElse m_graphs.Count = 0) Then Return
        Dim wc As Color = args.WireColour
        If Attributes.Selected Then wc = args.WireColour_Selected

        For i As Integer = 0 To m_graphs.Count - 1
            ' The call takes scale before density, which is the reverse of the input order.
            args.Display.DrawCurvatureGraph(m_graphs(i).m_curve, wc, m_graphs(i).m_scale, m_graphs(i).m_density, 2)
        Next
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary Or GH_Exposure.dropdown
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Res_ObjectIcons.Obj_CurvatureGraph_24x24
        End Get
    End Property
#End Region
End Class
End Namespace
