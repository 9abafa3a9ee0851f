' Collects each valid input curve, with its density and scale forced into range, while solving,
' and draws them as curvature graphs in the viewport wire pass. SolveInstance appends one
' GH_CurvatureGraph per solved item to m_graphs, ClearData empties that list, and
' DrawViewportWires walks it. No outputs are registered, so the viewport drawing is the
' component's only result.
Imports System.Drawing

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Imports My.Resources

Namespace Grasshopper.Kernel.Components

  Public Class GH_CurvatureGraphComponent : Inherits GH_Component

    ''' <summary>
    ''' Keeps its own duplicate of the curve, so later edits to the input curve object don't change
    ''' a stored graph.
    ''' </summary>
    Friend Class GH_CurvatureGraph

      Friend m_curve As Curve
      Friend m_density As Integer
      Friend m_scale As Integer

      Friend Sub New(ByVal curve As Curve, ByVal density As Integer, ByVal scale As Integer)

        Me.m_curve = curve.DuplicateCurve()

        Me.m_density = density
        Me.m_scale = scale

      End Sub

    End Class

    ''' <summary>
    ''' Holds one entry per successfully solved item. Only SolveInstance adds to it and only
    ''' ClearData empties it.
    ''' </summary>
    Friend m_graphs As New List(Of GH_CurvatureGraph)

    Public Sub New()
      MyBase.New("Curvature Graph", "CrvGraph", "Draws Rhino Curvature Graphs.", "Curve", "Analysis")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddCurveParameter("Curve", "C", "Curve for Curvature graph display", GH_ParamAccess.item)
      pManager.AddIntegerParameter("Density", "D", "Sampling density of the Graph", GH_ParamAccess.item, 5)
      pManager.AddIntegerParameter("Scale", "S", "Scale of graph", GH_ParamAccess.item, 105)
      ' Hides the curve input's own preview so only the graph is drawn.
      pManager.HideParameter(0)
    End Sub

    ''' <summary>
    ''' Left empty on purpose: the component produces viewport drawing only.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
    End Sub

    Public Overrides Sub ClearData()

      MyBase.ClearData()
      ' Without this, each new solution would add its graphs on top of those from the previous
      ' one, and DrawViewportWires would draw both.
      m_graphs.Clear()

    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

      Dim curve As GH_Curve = Nothing
      Dim density As Integer = Nothing
      Dim scale As Integer = Nothing

      ' If any of the three inputs can't be read, the item is skipped with no graph and no
      ' message.
      If (DA.GetData(0, curve) AndAlso DA.GetData(1, density) AndAlso DA.GetData(2, scale)) Then
        If (Not curve.IsValid) Then Return

        ' For example, a density of -3 gives a warning and is drawn as 1.
        If (density <= 0) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The Density of a curvature graph must be larger than zero.")
          density = 1
        End If

        ' A scale of 10 gives a warning and becomes 20. A scale of exactly 20 passes unchanged.
        If (scale < 20) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The Scale of a curvature graph must be larger than or equal to 20.")
          scale = 20
        End If

        m_graphs.Add(New GH_CurvatureGraph(curve.Value, density, scale))
      End If

    End Sub

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim helper As New GUI.HTML.GH_HtmlFormatter(DirectCast(Me, IGH_InstanceDescription))

      helper.Title = "Curvature Graph"
      helper.Description = "Renders a standard Rhino Curvature Graph. See the Rhino helpfile for details on settings."
      helper.ContactURI = "https://support.example/"

      Return helper.HtmlFormat()

    End Function

    Public Overrides Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)

      If (m_graphs Is Nothing OrElse m_graphs.Count = 0) Then Return

      Dim col As Color = args.WireColour
      ' Every graph uses one colour, so selecting the component recolours all of them together.
      If (Attributes.Selected) Then col = args.WireColour_Selected

      For index = 0 To m_graphs.Count - 1
        args.Display.DrawCurvatureGraph(m_graphs(index).m_curve, col, m_graphs(index).m_scale, m_graphs(index).m_density, 2)
      Next

    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Puts the component in the secondary section of its panel, inside a dropdown.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Obj_CurvatureGraph_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{7376FE41-74EC-497e-B367-1FFE5072608B}")
      End Get
    End Property

  End Class

End Namespace
